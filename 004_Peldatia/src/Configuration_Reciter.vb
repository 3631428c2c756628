' Keeps the reciter and speech-window settings as public fields of one serializable class, stored
' with BinaryFormatter in Configuration_rev.dat under the user application-data path.
' LoadConfiguration replaces the caller's reference with the stored object. When nothing usable is
' stored, it keeps the caller's object or makes a default one. SaveConfiguration deletes the file
' and writes it again. Both methods use the Simple assembly style, so the stored data is not tied
' to an exact assembly version.
Imports Peldatia.FrDataBase

<Serializable()> _
Public Class Configuration_Reciter

    '-->分割线<--
    Public Rev_Location As Point
    Public Rev_Width As Integer
    ''' <summary>
    ''' Field initializers run only for new instances; deserialization does not run them, so a
    ''' loaded object keeps its saved values.
    ''' </summary>
    Public Rev_BeginLine As String = "A"
    Public Rev_EndLine As String = "Z"
    Public Rev_CurrentDicType As Integer
    Public Rev_CurrentDicName As String
    Public Rev_CurrentDicInfo As String
    Public Rev_CuttentDicEncrypted As Boolean
    Public Rev_LastViewedline As String
    Public Rev_ScrollMethod As Integer
    Public Rev_ScrollSpeed As Integer
    Public Rev_SortType As Integer
    Public Rev_ReadWord As Boolean
    '-->分割线<--
    Public Parler_Font As Font
    Public Parler_Speed As Integer
    Public Parler_Vol As Integer
    Public Parler_TransSelectedIdx As Integer
    Public Parler_Bound As Rectangle
    Public Parler_SplitterDistance As Integer
    Public Parler_TTSModeID As String

    Shared Sub LoadConfiguration(ByRef config As Configuration_Reciter)
        '+检测配置文件并自动读取保存的字体、速度、音量
        Dim FileToRead As New System.IO.FileStream(FrDBConstants.myUserAppDataPath & "\Configuration_rev.dat", System.IO.FileMode.OpenOrCreate, IO.FileAccess.Read, IO.FileShare.Read)

        Try
            Dim bfFormatter As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter
            bfFormatter.AssemblyFormat = System.Runtime.Serialization.Formatters.FormatterAssemblyStyle.Simple
            ' A file of 300 bytes or fewer counts as no saved settings, and the empty Catch
            ' swallows any deserialize error.
            If FileToRead.Length > 300 Then config = bfFormatter.Deserialize(FileToRead)
        Catch
        Finally
            FileToRead.Close()
            ' The caller gets a non-null object: the loaded or passed-in instance if one is set,
            ' otherwise a default one.
            If config Is Nothing Then config = New Configuration_Reciter()
        End Try
    End Sub
    Shared Sub SaveConfiguration(ByVal config As Configuration_Reciter)
        Dim configPath As String = FrDBConstants.myUserAppDataPath & "\Configuration_rev.dat"
        If System.IO.File.Exists(configPath) Then
            ' Clearing the attributes first lets Delete succeed on a read-only file.
            System.IO.File.SetAttributes(configPath, System.IO.FileAttributes.Normal)
            System.IO.File.Delete(configPath)
        End If
        Dim fs As New System.IO.FileStream(configPath, IO.FileMode.Create)
        Dim bfFormatter As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter
        bfFormatter.AssemblyFormat = Runtime.Serialization.Formatters.FormatterAssemblyStyle.Simple

        Try
            bfFormatter.Serialize(fs, config)
        Catch ex As Exception
            ' Serialization errors are shown to the user and not rethrown; the Finally block still
            ' closes the stream.
            MsgBox("配置文件出错： " & ex.Message)
        Finally
            fs.Close()
        End Try
    End Sub
End Class
