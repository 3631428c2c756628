Partial Public Class FrmConverting
    Inherits System.Windows.Forms.Form

    Public Sub New(ByVal tts As SpeechClass, ByVal loc As String, ByVal s As String)
        MyBase.New()

        InitializeComponent()
        myTTS = tts
        AddHandler myTTS.OnConvertFinish, AddressOf Me.OnMp3Ok
        ' The handler is attached and the window handle made first, so that a conversion which
        ' finishes before the dialog shows still reaches OnMp3Ok and can be marshalled to it.
        CreateHandle()
        myTTS.StartSaveToMp3(loc, s)

    End Sub

    Dim myTTS As SpeechClass

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        myTTS.StopSpeak()
        Close()
    End Sub

    Dim msg As String
    Private Sub OnMp3Ok(ByVal s As String)
        msg = s
        RemoveHandler myTTS.OnConvertFinish, AddressOf Me.OnMp3Ok
        ' Invoke runs the message box and Close on the form's thread, whatever thread raised the
        ' event.
        Me.Invoke(New System.EventHandler(AddressOf DoMp3OK))
    End Sub
    Private Sub DoMp3OK(ByVal sender As Object, ByVal e As System.EventArgs)
        ' A Nothing message means success.
        If msg = Nothing Then
            MsgBox(FrResource.GetText("Config.Speech.Mp3Ok"), MsgBoxStyle.Information, "德语助手  ")
        Else
            MsgBox(FrResource.GetText("Config.Speech.Mp3Err") & vbCrLf & msg, MsgBoxStyle.Exclamation, "德语助手  ")
        End If
        Close()
    End Sub

End Class
