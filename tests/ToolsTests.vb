Imports System.Globalization
Imports System.Threading

Public Class ToolsTests
   ''' <summary>
   ''' The two cultures order day and month differently. Both must give the same fixed
   ''' "yyyyMMdd"-style text and read it back the same way.
   ''' </summary>
   <Theory>
   <InlineData("fr-FR")>
   <InlineData("en-US")>
   Public Sub StringToDateReadsDateToStringInEveryCulture(ByVal wCulture As String)
      ' The thread culture is restored in Finally so that other tests on this thread are not
      ' affected.
      Dim wSaved As CultureInfo = Thread.CurrentThread.CurrentCulture
      Thread.CurrentThread.CurrentCulture = New CultureInfo(wCulture)
      Try
         Assert.Equal("20261215", Tools.DateToString(#12/15/2026#))
         Assert.Equal(#12/15/2026#, Tools.StringToDate("20261215"))
         Assert.Equal(#1/2/2026#, Tools.StringToDate(Tools.DateToString(#1/2/2026#)))
         ' Non-digit characters in the text make StringToDate throw InvalidCastException.
         Assert.Throws(Of InvalidCastException)(Function() Tools.StringToDate("2026x2y5"))
      Finally
         Thread.CurrentThread.CurrentCulture = wSaved
      End Try
   End Sub

   <Fact>
   Public Sub GetApplicationPathIsTheCallersFolder()
      ' BaseDirectory ends in "/", and GetApplicationPath returns the folder without it.
      Assert.Equal(AppDomain.CurrentDomain.BaseDirectory.TrimEnd("/"c), Tools.GetApplicationPath())
   End Sub

   <Fact>
   Public Sub GetResourceReadsTheCallersEmbeddedResource()
      Using wStream As IO.Stream = Tools.GetResource("NorriNor.General.Tests.ding.wav")
         Dim wHeader(3) As Byte
         ' A WAV file starts with the four ASCII bytes "RIFF". Reading them shows that the
         ' resource stream is the embedded sound.
         wStream.Read(wHeader, 0, 4)
         Assert.Equal("RIFF", Text.Encoding.ASCII.GetString(wHeader))
      End Using
   End Sub
End Class
