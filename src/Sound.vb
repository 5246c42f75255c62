#Region "Class Sound"
''' <summary>
''' Plays a WAV from a file path or from bytes in memory. The shared volume helpers act on wave
''' device 0.
''' </summary>
Public Class Sound
#Region "Members"
   Private _SoundFile As String
   Private _SoundBytes() As Byte
   ' The bytes of the last asynchronous play from memory, pinned until the next one replaces it.
   Private Shared _PlayingBytes As Runtime.InteropServices.GCHandle
#End Region

#Region "Enums"
   Private Enum PlaySoundFlags
      SND_SYNC = &H0            ' Par défaut : joue le son de manière synchrone
      SND_ASYNC = &H1           ' Joue le son de manière asynchrone. Pour cela, il faut utiliser SND_NODEFAULT.
      SND_NODEFAULT = &H2       ' Ne joue pas le son par défaut (comportement de l’API si le fichier spécifié est introuvable ou incorrect)
      SND_MEMORY = &H4          ' Le son doit être joué depuis l’image mémoire contenue dans la mémoire virtuelle
      SND_LOOP = &H8            ' Le son se répète en boucle jusqu’à ce qu’il soit stoppé avec un appel à PlaySound(Nothing, 0, 0)
      SND_NOSTOP = &H10         ' Si un son est en cours d’exécution, cette option ignore l’appel
      SND_NOWAIT = &H2000       ' Si l’image mémoire du son est indisponible car une ressource est occupée, cette option arrête immédiatement la fonction au lieu d’attendre
      SND_ALIAS = &H10000       ' L’argument szSound spécifie un alias du registre WIN.INI. (Lisez la documentation de l’API pour obtenir des indications supplémentaires.)
      SND_ALIAS_ID = &H110000   ' szSound contient l’identificateur d’un alias prédéfini
      SND_FILENAME = &H20000    ' szSound spécifie le nom d’un fichier son
      SND_RESOURCE = &H40004    ' szSound spécifie le nom d’une ressource. (Selon MSDN, c’est la seule méthode à utiliser pour les fichiers contenus dans des bibliothèques Win32 (.dll), or il semble que cette dernière ne fonctionne pas sous Windows Mobile, seules les deux autres méthodes fonctionnent donc.)
   End Enum


   Enum SoundVolumeEnum
      Silence = 0
      Bas = 1
      MoyenBas = 2
      Moyen = 3
      MoyenHaut = 4
      Haut = 5
   End Enum
#End Region

#Region "Declaration des API externes"
   Private Declare Function WCE_PlaySound Lib "coredll.dll" Alias "PlaySound" (ByVal szSound As String, ByVal hMod As IntPtr, ByVal flags As PlaySoundFlags) As Integer
   Private Declare Function WCE_PlaySoundBytes Lib "coredll.dll" Alias "PlaySound" (ByVal szSound() As Byte, ByVal hMod As IntPtr, ByVal flags As PlaySoundFlags) As Integer

   Private Declare Function waveOutGetVolume Lib "coredll" ( _
   ByVal hwo As Int32, _
   ByRef pdwVolume As Int32) As Integer

   Private Declare Function waveOutSetVolume Lib "coredll" ( _
   ByVal hwo As Int32, _
   ByVal pdwVolume As Int32) As Integer

#End Region

#Region "Methods"
   Public Sub New(ByVal wSoundFile As String)
      _SoundFile = wSoundFile
   End Sub

   Public Sub New(ByVal wSoundStream As System.IO.Stream)
      ' ReDim takes an upper bound, so the array holds Length + 1 bytes. The stream is read from
      ' its current position.
      ReDim _SoundBytes(wSoundStream.Length)
      wSoundStream.Read(_SoundBytes, 0, wSoundStream.Length)
   End Sub

   Public Sub Play(Optional ByVal wAsync As Boolean = True)
      ' A file path takes precedence. Memory playback is used only for an instance built from a
      ' stream.
      If _SoundFile Is Nothing = False Then
         If wAsync Then
            WCE_PlaySound(_SoundFile, IntPtr.Zero, PlaySoundFlags.SND_ASYNC Or PlaySoundFlags.SND_FILENAME)
         Else
            WCE_PlaySound(_SoundFile, IntPtr.Zero, PlaySoundFlags.SND_FILENAME)
         End If
      Else
         If wAsync Then
            ' SND_MEMORY needs the array to hold a complete WAV image, header included. Playback
            ' reads it after the call returns, so it stays pinned until the next one starts.
            Dim wPinned As Runtime.InteropServices.GCHandle = Runtime.InteropServices.GCHandle.Alloc(_SoundBytes, Runtime.InteropServices.GCHandleType.Pinned)
            WCE_PlaySoundBytes(_SoundBytes, IntPtr.Zero, PlaySoundFlags.SND_ASYNC Or PlaySoundFlags.SND_MEMORY)
            If _PlayingBytes.IsAllocated Then _PlayingBytes.Free()
            _PlayingBytes = wPinned
         Else
            WCE_PlaySoundBytes(_SoundBytes, IntPtr.Zero, PlaySoundFlags.SND_MEMORY)
         End If
      End If
   End Sub

   ''' <summary>
   ''' The volume packs the left channel in the low word and the right channel in the high word,
   ''' with each level a step of &amp;H3333 per channel. Bas is &amp;H33333333 and Haut is
   ''' &amp;HFFFFFFFF (-1 as Integer). Any other value reads as Silence.
   ''' </summary>
   Public Shared Function GetVolume() As SoundVolumeEnum
      GetVolume = SoundVolumeEnum.Silence
      Dim i As Integer
      waveOutGetVolume(0, i)
      Select Case i
         Case 0 : GetVolume = SoundVolumeEnum.Silence
         Case 858993459 : GetVolume = SoundVolumeEnum.Bas
         Case 1717986918 : GetVolume = SoundVolumeEnum.MoyenBas
         Case -1717986919 : GetVolume = SoundVolumeEnum.Moyen
         Case -858993460 : GetVolume = SoundVolumeEnum.MoyenHaut
         Case -1 : GetVolume = SoundVolumeEnum.Haut
      End Select
   End Function

   ''' <summary>
   ''' A value outside the enum leaves i at 0, which mutes output.
   ''' </summary>
   Public Shared Sub SetVolume(ByVal wVolume As SoundVolumeEnum)
      Dim i As Integer
      Select Case wVolume
         Case SoundVolumeEnum.Silence : i = 0
         Case SoundVolumeEnum.Bas : i = 858993459
         Case SoundVolumeEnum.MoyenBas : i = 1717986918
         Case SoundVolumeEnum.Moyen : i = -1717986919
         Case SoundVolumeEnum.MoyenHaut : i = -858993460
         Case SoundVolumeEnum.Haut : i = -1
      End Select
      waveOutSetVolume(0, i)
   End Sub

   Public Shared Sub Beep()
      ' GetExecutingAssembly loads the resource embedded in this library, unlike
      ' Tools.GetResource.
      Using wStream As IO.Stream = System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("NorriNor.General.ding.wav")
         Dim wSound As New Sound(wStream)
         wSound.Play(True)
      End Using
   End Sub
#End Region
End Class
#End Region
