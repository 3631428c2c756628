Imports Peldatia.FrDataBase

''' <summary>
''' The main settings, kept like Configuration_Reciter in Configuration.dat of the user data folder.
''' </summary>
<Serializable()> _
Public Class Configuration
    Public System_Startup_HisList As String
    Public System_Startup_StudyList As String
    Public Sync_Token As String
    Public Sync_UserId As String
    Public system_Main_TipsIdx As Integer
    Public System_ProverbPos As String
    Public System_ProverbIdx As Integer
    Public NET_Proxy_UserName As String
    Public NET_Proxy_Password As String
    Public Speak_SpeechSpeed As Integer
    Public Speak_Volume As Integer
    Public System_RunMin As Boolean
    ''' <summary>
    ''' BinaryFormatter does not run field initializers when it rebuilds an object. This True
    ''' default therefore applies only to a Configuration made with New, which happens when the file
    ''' is empty or unreadable.
    ''' </summary>
    Public System_ShowToolTip As Boolean = True
    Public System_Startup_ShowNews As Boolean
    Public System_CloseIsMinimize As Boolean
    Public System_Startup_ShowCusQod As Boolean
    Public System_LanguageLCID As Integer
    Public ShortCut_IntelliInputOnOFF As Keys
    Public ShortCut_MiniMainFrm As Keys
    Public ShortCut_MouseCaptionOnOFF As Keys
    Public ShortCut_Speak As Keys
    Public ShortCut_ActiveMainFrm As Keys
    Public ShortCut_AddToStudyList As Keys
    Public ShortCut_MouseCaptionOnOFFName As String
    Public ShortCut_SpeakName As String

    ''' <summary>
    ''' Fills config in place. OpenOrCreate makes an empty file on first run, and a zero length
    ''' skips deserializing. Any read or cast error is swallowed, so config keeps what the caller
    ''' passed, and Finally turns Nothing into a fresh Configuration. Only a failure to open the
    ''' file escapes, because the stream is created before Try.
    ''' </summary>
    Shared Sub LoadConfiguration(ByRef config As Configuration)
        Dim FileToRead As New System.IO.FileStream(FrDBConstants.myUserAppDataPath & "\Configuration.dat", System.IO.FileMode.OpenOrCreate, IO.FileAccess.Read, IO.FileShare.Read)
        Try
            Dim bfFormatter As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter
            ' Simple style matches the assembly without its version, so a file saved by another
            ' build still deserializes.
            bfFormatter.AssemblyFormat = System.Runtime.Serialization.Formatters.FormatterAssemblyStyle.Simple
            If FileToRead.Length > 0 Then config = bfFormatter.Deserialize(FileToRead)
        Catch
        Finally
            FileToRead.Close()
            If config Is Nothing Then config = New Configuration()
        End Try
    End Sub

    ''' <summary>
    ''' Create empties any existing file before Serialize runs. If serializing throws, Finally still
    ''' closes the stream and the exception reaches the caller.
    ''' </summary>
    Shared Sub SaveConfiguration(ByVal config As Configuration)
        Dim fs As New System.IO.FileStream(FrDBConstants.myUserAppDataPath & "\Configuration.dat", IO.FileMode.Create)
        Dim bfFormatter As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter
        bfFormatter.AssemblyFormat = Runtime.Serialization.Formatters.FormatterAssemblyStyle.Simple
        Try
            bfFormatter.Serialize(fs, config)
        Finally
            fs.Close()
        End Try
    End Sub
End Class
