/*
 * Stand-in for Windows CE's coredll.dll, which can't be had off the device. Built with gcc into
 * libcoredll.so, which Mono finds through NorriNorGeneral.dll.config. It exports only the entry
 * points that the library calls, with the callers' parameter lists, and does their work here:
 * a registry held in memory, random bytes, a device ID from /etc/machine-id, WAV headers parsed,
 * power status from a Linux power-supply folder, and log lines for what only a device can do.
 * Declared strings arrive as UTF-8 char buffers; the window calls go to the host that the
 * program registers with SetWindowHost (stubs/WindowHost.vb).
 */
#include <dirent.h>
#include <errno.h>
#include <stdarg.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <sys/random.h>
#include <unistd.h>

#define HKEY_CURRENT_USER ((int)0x80000001)
#define HKEY_LOCAL_MACHINE ((int)0x80000002)
#define REG_SZ 1
#define REG_DWORD 4
#define ERROR_FILE_NOT_FOUND 2
#define ERROR_INVALID_HANDLE 6
#define ERROR_NOT_SUPPORTED 50
#define ERROR_INVALID_PARAMETER 87
#define ERROR_INSUFFICIENT_BUFFER 122
#define ERROR_MORE_DATA 234
#define IOCTL_HAL_GET_DEVICEID 0x1010054
#define SND_MEMORY 0x4
#define SND_FILENAME 0x20000

/* One log line: appended to the file named by COREDLL_LOG, else written to standard error. */
static void log_line(const char *format, ...)
{
    const char *path = getenv("COREDLL_LOG");
    FILE *out = path ? fopen(path, "a") : stderr;
    va_list args;
    if (!out) return;
    va_start(args, format);
    fputs("coredll: ", out);
    vfprintf(out, format, args);
    fputc('\n', out);
    va_end(args);
    if (out != stderr) fclose(out);
}

/* ---- Registry: keys and values in memory for the life of the process ---- */

typedef struct Value { char *name; int type; int size; unsigned char *data; struct Value *next; } Value;
typedef struct Key { int root; char *path; Value *values; struct Key *next; } Key;

static Key *keys;
static Key *handles[256];

static Key *find_key(int root, const char *path, int create)
{
    Key *key;
    for (key = keys; key; key = key->next)
        if (key->root == root && strcasecmp(key->path, path) == 0) return key;
    if (!create) return NULL;
    key = calloc(1, sizeof *key);
    key->root = root;
    key->path = strdup(path);
    key->next = keys;
    keys = key;
    return key;
}

static Key *handle_key(int hkey)
{
    return hkey > 0 && hkey < 256 ? handles[hkey] : NULL;
}

/* Resolves a root or an open handle and a subkey to a key, creating it and its parents on demand. */
static Key *resolve_key(int hkey, const char *subkey, int create)
{
    char path[1024], *cut;
    Key *parent = NULL;
    if (hkey != HKEY_CURRENT_USER && hkey != HKEY_LOCAL_MACHINE && !(parent = handle_key(hkey))) return NULL;
    while (subkey && *subkey == '\\') subkey++;
    snprintf(path, sizeof path, "%s%s%s", parent ? parent->path : "",
             parent && *parent->path && subkey && *subkey ? "\\" : "", subkey ? subkey : "");
    for (cut = path; create && (cut = strchr(cut, '\\')); *cut++ = '\\') {
        *cut = 0;
        find_key(parent ? parent->root : hkey, path, 1);
    }
    return find_key(parent ? parent->root : hkey, path, create);
}

static int open_handle(Key *key, int *phkResult)
{
    int slot;
    for (slot = 1; slot < 256 && handles[slot]; slot++);
    if (slot == 256) return ERROR_INVALID_HANDLE;
    handles[slot] = key;
    *phkResult = slot;
    return 0;
}

static Value *find_value(Key *key, const char *name, int create)
{
    Value *value;
    if (!name) name = "";
    for (value = key->values; value; value = value->next)
        if (strcasecmp(value->name, name) == 0) return value;
    if (!create) return NULL;
    value = calloc(1, sizeof *value);
    value->name = strdup(name);
    value->next = key->values;
    key->values = value;
    return value;
}

int RegCreateKeyExW(int hkey, const char *lpSubKey, int Reserved, int lpClass, int dwOptions,
                    int samDesired, int lpSecurityAttributes, int *phkResult, int lpdwDisposition)
{
    Key *key = resolve_key(hkey, lpSubKey, 1);
    return key ? open_handle(key, phkResult) : ERROR_INVALID_HANDLE;
}

int RegOpenKeyExW(int hkey, const char *lpSubKey, int ulOptions, int samDesired, int *phkResult)
{
    Key *key = resolve_key(hkey, lpSubKey, 0);
    return key ? open_handle(key, phkResult) : ERROR_FILE_NOT_FOUND;
}

int RegCloseKey(int hkey)
{
    if (!handle_key(hkey)) return ERROR_INVALID_HANDLE;
    handles[hkey] = NULL;
    return 0;
}

/* With no buffer, reports the type and the size in bytes; else copies the data. */
int RegQueryValueExW(int hkey, const char *lpValueName, int lpReserved, int *lpType,
                     void *lpData, int *lpcbData)
{
    Key *key = handle_key(hkey);
    Value *value;
    if (!key) return ERROR_INVALID_HANDLE;
    if (!(value = find_value(key, lpValueName, 0))) return ERROR_FILE_NOT_FOUND;
    if (lpType) *lpType = value->type;
    if (lpData && *lpcbData < value->size) {
        *lpcbData = value->size;
        return ERROR_MORE_DATA;
    }
    if (lpData) memcpy(lpData, value->data, value->size);
    *lpcbData = value->size;
    return 0;
}

/* REG_SZ is stored by the text's own length, with its terminator; REG_DWORD as 32 bits. */
int RegSetValueExW(int hkey, const char *lpValueName, int Reserved, int dwType, const void *lpValue,
                   intptr_t cbData)
{
    Key *key = handle_key(hkey);
    Value *value;
    int size;
    if (!key) return ERROR_INVALID_HANDLE;
    if (dwType == REG_SZ) size = strlen(lpValue) + 1;
    else if (dwType == REG_DWORD) size = 4;
    else return ERROR_INVALID_PARAMETER;
    value = find_value(key, lpValueName, 1);
    free(value->data);
    value->data = malloc(size);
    memcpy(value->data, lpValue, size);
    value->type = dwType;
    value->size = size;
    return 0;
}

/* ---- Random bytes ---- */

static intptr_t crypt_contexts;

int CryptAcquireContext(intptr_t *phProv, const char *pszContainer, const char *pszProvider,
                        int dwProvType, int dwFlags)
{
    *phProv = ++crypt_contexts;
    return 1;
}

int CryptGenRandom(intptr_t hProv, int dwLen, unsigned char *pbBuffer)
{
    ssize_t got;
    if (!hProv) return 0;
    for (; dwLen > 0; dwLen -= got, pbBuffer += got)
        if ((got = getrandom(pbBuffer, dwLen, 0)) <= 0) return 0;
    return 1;
}

int CryptReleaseContext(intptr_t hProv, int dwFlags)
{
    return hProv != 0;
}

/* ---- Device ID: size, preset ID offset and length, platform ID offset and length, bytes ---- */

int KernelIoControl(int dwIoControlCode, void *lpInBuf, int nInBufSize, unsigned char *lpOutBuf,
                    int nOutBufSize, int *lpBytesReturned)
{
    int header[5] = {36, 20, 10, 30, 6}, i;
    unsigned int byte;
    char hex[33] = "";
    FILE *file = fopen("/etc/machine-id", "r");
    if (file) {
        if (!fgets(hex, sizeof hex, file)) hex[0] = 0;
        fclose(file);
    }
    if (dwIoControlCode != IOCTL_HAL_GET_DEVICEID || strlen(hex) != 32) {
        errno = ERROR_NOT_SUPPORTED;
        return 0;
    }
    if (nOutBufSize < header[0]) {
        memcpy(lpOutBuf, header, 4);
        errno = ERROR_INSUFFICIENT_BUFFER;
        return 0;
    }
    memcpy(lpOutBuf, header, sizeof header);
    for (i = 0; i < 16; i++) {
        sscanf(hex + 2 * i, "%2x", &byte);
        lpOutBuf[20 + i] = (unsigned char)byte;
    }
    *lpBytesReturned = header[0];
    return 1;
}

/* ---- Memory and shell ---- */

void *LocalAlloc(int flags, int size)
{
    return flags & 0x40 ? calloc(1, size) : malloc(size);
}

void LocalFree(void *ptr)
{
    free(ptr);
}

typedef struct {
    int cbSize, fMask;
    void *hwnd, *lpVerb;
    uint16_t *lpFile;
    void *lpParameters, *lpDirectory;
    int nShow;
    void *hInstApp, *lpIDList, *lpClass, *hkeyClass;
    int dwHotKey;
    void *hIcon, *hProcess;
} SHELLEXECUTEEX;

/* Writes UTF-16 text as UTF-8. */
static void utf16_to_utf8(const uint16_t *text, char *out, size_t size)
{
    size_t n = 0;
    uint32_t c;
    for (; *text && n + 4 < size; text++) {
        c = *text;
        if (c >= 0xD800 && c < 0xDC00 && text[1] >= 0xDC00 && text[1] < 0xE000)
            c = 0x10000 + ((c - 0xD800) << 10) + (*++text - 0xDC00);
        if (c < 0x80) out[n++] = c;
        else if (c < 0x800) out[n++] = 0xC0 | c >> 6;
        else if (c < 0x10000) out[n++] = 0xE0 | c >> 12;
        else out[n++] = 0xF0 | c >> 18;
        if (c >= 0x10000) out[n++] = 0x80 | (c >> 12 & 0x3F);
        if (c >= 0x800) out[n++] = 0x80 | (c >> 6 & 0x3F);
        if (c >= 0x80) out[n++] = 0x80 | (c & 0x3F);
    }
    out[n] = 0;
}

int ShellExecuteEx(SHELLEXECUTEEX *ex)
{
    char file[4096];
    utf16_to_utf8(ex->lpFile, file, sizeof file);
    log_line("ShellExecuteEx opens %s", file);
    return access(file, F_OK) == 0;
}

/* ---- Sound ---- */

static uint32_t le32(const unsigned char *p) { return p[0] | p[1] << 8 | p[2] << 16 | (uint32_t)p[3] << 24; }
static uint16_t le16(const unsigned char *p) { return p[0] | p[1] << 8; }

/* Reads a RIFF/WAVE image and logs its format; 0 for what is no WAV. */
static int describe_wave(const unsigned char *wave, size_t size, const char *source)
{
    size_t at = 12;
    const unsigned char *format = NULL;
    uint32_t chunk, data = 0;
    int has_data = 0;
    if (size < 12 || memcmp(wave, "RIFF", 4) || memcmp(wave + 8, "WAVE", 4)) return 0;
    if (le32(wave + 4) + 8 < size) size = le32(wave + 4) + 8;
    for (; at + 8 <= size; at += 8 + chunk + (chunk & 1)) {
        chunk = le32(wave + at + 4);
        if (!memcmp(wave + at, "fmt ", 4) && chunk >= 16 && at + 24 <= size) format = wave + at + 8;
        if (!memcmp(wave + at, "data", 4)) { data = chunk; has_data = 1; }
    }
    if (!format || !has_data || !le32(format + 8)) return 0;
    log_line("PlaySound %s: %u Hz, %u channel(s), %u bits, %.3f s", source, le32(format + 4),
             le16(format + 2), le16(format + 14), (double)data / le32(format + 8));
    return 1;
}

int PlaySound(const void *szSound, void *hMod, int flags)
{
    unsigned char *wave;
    size_t size;
    int played;
    FILE *file;
    if (flags & SND_MEMORY) return szSound && describe_wave(szSound, SIZE_MAX, "memory");
    if (!(flags & SND_FILENAME) || !szSound || !(file = fopen(szSound, "rb"))) return 0;
    fseek(file, 0, SEEK_END);
    size = ftell(file);
    rewind(file);
    wave = malloc(size ? size : 1);
    played = fread(wave, 1, size, file) == size && describe_wave(wave, size, szSound);
    fclose(file);
    free(wave);
    return played;
}

static int volumes[8] = {-1, -1, -1, -1, -1, -1, -1, -1};

int waveOutGetVolume(int hwo, int *pdwVolume)
{
    if (hwo < 0 || hwo >= 8) return 2; /* MMSYSERR_BADDEVICEID */
    *pdwVolume = volumes[hwo];
    return 0;
}

int waveOutSetVolume(int hwo, int pdwVolume)
{
    if (hwo < 0 || hwo >= 8) return 2;
    volumes[hwo] = pdwVolume;
    return 0;
}

/* ---- Power ---- */

typedef struct {
    unsigned char ACLineStatus, BatteryFlag, BatteryLifePercent, Reserved1;
    int BatteryLifeTime, BatteryFullLifeTime;
    unsigned char Reserved2, BackupBatteryFlag, BackupBatteryLifePercent, Reserved3;
    int BackupBatteryLifeTime, BackupBatteryFullLifeTime;
} SYSTEM_POWER_STATUS_EX;

/* Reads the first line of folder/supply/name into text; 0 when it can't be read. */
static int read_supply(const char *folder, const char *supply, const char *name, char *text, int size)
{
    char path[4096];
    FILE *file;
    int ok;
    snprintf(path, sizeof path, "%s/%s/%s", folder, supply, name);
    if (!(file = fopen(path, "r"))) return 0;
    ok = fgets(text, size, file) != NULL;
    fclose(file);
    text[strcspn(text, "\n")] = 0;
    return ok;
}

int GetSystemPowerStatusEx(SYSTEM_POWER_STATUS_EX *pstatus, int fUpdate)
{
    const char *folder = getenv("COREDLL_POWER");
    char type[64], text[64];
    struct dirent *entry;
    DIR *dir;
    int percent;
    if (!folder) folder = "/sys/class/power_supply";
    memset(pstatus, 0, sizeof *pstatus);
    pstatus->ACLineStatus = 255;
    pstatus->BatteryFlag = 128; /* BATTERY_FLAG_NO_BATTERY */
    pstatus->BatteryLifePercent = 255;
    pstatus->BatteryLifeTime = pstatus->BatteryFullLifeTime = -1;
    pstatus->BackupBatteryFlag = pstatus->BackupBatteryLifePercent = 255;
    pstatus->BackupBatteryLifeTime = pstatus->BackupBatteryFullLifeTime = -1;
    if (!(dir = opendir(folder))) return 1;
    while ((entry = readdir(dir))) {
        if (entry->d_name[0] == '.' || !read_supply(folder, entry->d_name, "type", type, sizeof type)) continue;
        if (!strcmp(type, "Mains") && read_supply(folder, entry->d_name, "online", text, sizeof text))
            pstatus->ACLineStatus = !strcmp(text, "1") ? 1 : !strcmp(text, "0") ? 0 : 255;
        if (strcmp(type, "Battery")) continue;
        percent = read_supply(folder, entry->d_name, "capacity", text, sizeof text) ? atoi(text) : -1;
        pstatus->BatteryLifePercent = percent >= 0 && percent <= 100 ? percent : 255;
        if (!read_supply(folder, entry->d_name, "capacity_level", text, sizeof text)) strcpy(text, "");
        pstatus->BatteryFlag = !strcmp(text, "Full") || !strcmp(text, "High") || !strcmp(text, "Normal") ? 1
                             : !strcmp(text, "Low") ? 2 : !strcmp(text, "Critical") ? 4 : 255;
        if (pstatus->BatteryFlag != 255 && read_supply(folder, entry->d_name, "status", text, sizeof text)
            && !strcmp(text, "Charging"))
            pstatus->BatteryFlag |= 8;
    }
    closedir(dir);
    return 1;
}

/* ---- Notifications, idle timer, shortcuts, password ---- */

typedef struct { short wYear, wMonth, wDayOfWeek, wDay, wHour, wMinute, wSecond, wMilliseconds; } SYSTEMTIME;

int CeRunAppAtTime(const char *AppName, const SYSTEMTIME *s)
{
    if (!s->wYear && !s->wMonth && !s->wDay && !s->wHour && !s->wMinute && !s->wSecond)
        log_line("CeRunAppAtTime %s: cleared", AppName);
    else
        log_line("CeRunAppAtTime %s: %04d-%02d-%02d %02d:%02d:%02d", AppName, s->wYear, s->wMonth,
                 s->wDay, s->wHour, s->wMinute, s->wSecond);
    return 1;
}

int CeRunAppAtEvent(const char *AppName, int lWhichEvent)
{
    if (lWhichEvent == 0) log_line("CeRunAppAtEvent %s: cleared", AppName);
    else log_line("CeRunAppAtEvent %s: event %d", AppName, lWhichEvent);
    return 1;
}

void SystemIdleTimerReset(void)
{
    log_line("SystemIdleTimerReset");
}

/* Writes the shortcut as Windows CE does: the target's length in characters, '#', the target. */
int SHCreateShortcut(const char *szShortcut, const char *szTarget)
{
    const char *c;
    int length = 0, ok;
    FILE *file = fopen(szShortcut, "w");
    if (!file) return 0;
    for (c = szTarget; *c; c++) length += (*c & 0xC0) != 0x80;
    ok = fprintf(file, "%d#%s", length, szTarget) > 0;
    return fclose(file) == 0 && ok;
}

int CheckPassword(const char *wPassword)
{
    const char *password = getenv("COREDLL_PASSWORD");
    return password && wPassword && strcmp(password, wPassword) == 0;
}

/* ---- Windows: each call goes to the host that the program registered (stubs/WindowHost.vb) ---- */

typedef intptr_t (*WindowHostProc)(const char *call, intptr_t hWnd, int a, int b, intptr_t c);

static WindowHostProc window_host;

void SetWindowHost(WindowHostProc host)
{
    window_host = host;
}

static intptr_t ask_host(const char *call, intptr_t hWnd, int a, int b, intptr_t c)
{
    return window_host ? window_host(call, hWnd, a, b, c) : 0;
}

intptr_t GetCapture(void) { return ask_host("GetCapture", 0, 0, 0, 0); }
intptr_t GetWindow(intptr_t hWnd, int uCmd) { return ask_host("GetWindow", hWnd, uCmd, 0, 0); }
int GetWindowTextLength(intptr_t hWnd) { return ask_host("GetWindowTextLength", hWnd, 0, 0, 0); }
int GetWindowText(intptr_t hWnd, unsigned char *lpString, int nMaxCount)
{
    return ask_host("GetWindowText", hWnd, nMaxCount, 0, (intptr_t)lpString);
}
int IsWindowVisible(intptr_t hWnd) { return ask_host("IsWindowVisible", hWnd, 0, 0, 0); }
int SendMessageW(intptr_t hWnd, int wMsg, int wParam, int lParam)
{
    return ask_host("SendMessageW", hWnd, wMsg, wParam, lParam);
}
int GetWindowLongW(intptr_t hWnd, int nIndex) { return ask_host("GetWindowLongW", hWnd, nIndex, 0, 0); }
int SetWindowLongW(intptr_t hWnd, int nIndex, int dwNewLong)
{
    return ask_host("SetWindowLongW", hWnd, nIndex, dwNewLong, 0);
}
