' Wraps a speech voice object so callers can speak text asynchronously, pause, resume or stop it,
' pick a voice, and render text to an MP3 file. Speech events are re-raised as this class's own
' events, with the AudioSuspended flag shared between the pause methods and the end-of-stream
' handler. StartSaveToMp3 writes a temporary WAV file through the voice, stores its path in
' tmpFileName, and then hands off to SaveToMp3 on a background thread, which encodes the file and
' reports through OnConvertFinish.
Imports System.Runtime.InteropServices
Imports Peldatia.Speech

Public Class SpeechClass
    Public WithEvents TTS As SpVoice
    Public AudioSuspended As Boolean
    Public tmpFileName As String
    Const MP3BitRate As Integer = 64  '编码比特率

#Region "speech"

    Public Sub Speak(ByVal s As String)
        Try
            TTS.Speak(s, SpeechVoiceSpeakFlags.SVSFlagsAsync)
        Catch ex As Exception
            ' Errors are only shown in a message box, so callers get no exception.
            MsgBox(FrResource.GetText("Config.Speech.InitError") & vbCrLf & ex.ToString, MsgBoxStyle.Critical, "西班牙语助手  ")
        End Try
    End Sub
    Public Sub StopSpeak()
        ' Speaking Nothing with the purge flag discards any text still queued on the voice.
        TTS.Speak(Nothing, SpeechVoiceSpeakFlags.SVSFPurgeBeforeSpeak)
        If Me.AudioSuspended = True Then
            ' Resumes a paused voice so it is not left paused for the next Speak, and clears
            ' AudioSuspended.
            ResumeSpeak()
        End If
    End Sub

    Public Sub PauseSpeak()
        ' The flag is set before pausing so the EndStream handler does not raise OnAudioStop while
        ' paused.
        Me.AudioSuspended = True
        TTS.Pause()
    End Sub

    Public Sub ResumeSpeak()
        Me.AudioSuspended = False
        TTS.Resume()
    End Sub

    Public ReadOnly Property Speaking() As Boolean
        Get
            If TTS.Status.RunningState = SpeechRunState.SRSEIsSpeaking Then Return True
            Return False
        End Get
    End Property

    Public Sub SelectVoiceByIdx(ByVal idx As Integer)
        Try
            ' An out-of-range index throws, and the exception is swallowed, leaving the current
            ' voice unchanged.
            TTS.Voice = TTS.GetVoices().Item(idx)
        Catch ex As Exception
        End Try
    End Sub
    Public Sub New()
        Try
            TTS = New SpVoice
        Catch ex As Exception
            MsgBox(FrResource.GetText("Config.Speech.InitError") & vbCrLf & ex.ToString, MsgBoxStyle.Critical, "西班牙语助手  ")
        End Try
    End Sub

    Public Sub New(ByVal Speak_SpeechEngineModeID As String, ByVal Speed As Integer, ByVal Volume As Integer)
        '"HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Speech\Voices\Tokens\TTS_1_{955AF096-DFF6-4549-BA8A-9B5F40430D00}
        Try
            TTS = New SpVoice

            '查找语音引擎
            Dim OK As Boolean = False
            Dim tokens As ISpeechObjectTokens = TTS.GetVoices()
            ' Every token is checked, so the last matching Id wins; if none matches, the fixed
            ' fallback token is tried, and otherwise the default voice stays.
            For Each t As SpObjectToken In tokens
                If t.Id = Speak_SpeechEngineModeID Then
                    TTS.Voice = t
                    OK = True
                End If
            Next
            If OK = False Then
                For Each t As SpObjectToken In tokens
                    If t.Id = "HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Speech\Voices\Tokens\ESTTS" Then
                        TTS.Voice = t
                        OK = True
                    End If
                Next
            End If

            TTS.Rate = Speed
            ' The caller's volume is shifted by 100, so an input of -100 gives 0 and an input of 0
            ' gives 100.
            TTS.Volume = (Volume + 100)

        Catch ex As Exception
            MsgBox(FrResource.GetText("Config.Speech.InitError") & vbCrLf & ex.ToString, MsgBoxStyle.Critical, "西班牙语助手  ")
        End Try
    End Sub

    ''' <summary>
    ''' 将文本朗读输出到临时 WAV 文件，再在后台线程中转换为 MP3 文件
    ''' </summary>
    ''' <param name="_OutFileName">输出 MP3 文件名称</param>
    ''' <param name="s">要朗读的文本</param>
    Public Sub StartSaveToMp3(ByVal _OutFileName As String, ByVal s As String)
        ' The tick count makes a per-call WAV name, and SaveToMp3 later reads it from this shared
        ' field.
        tmpFileName = FrDataBase.FrDBConstants.myUserAppDataPath & "\" & DateAndTime.Now.Ticks.ToString & ".wav"
        If IO.File.Exists(tmpFileName) Then IO.File.Delete(tmpFileName)
        Dim fs As SpFileStream = New SpFileStream

        fs.Open(tmpFileName, SpeechStreamFileMode.SSFMCreateForWrite, False)
        TTS.AudioOutputStream = fs
        TTS.Speak(s, Speech.SpeechVoiceSpeakFlags.SVSFDefault)
        ' An argument of -1 waits with no timeout, so the file is complete before it is closed and
        ' converted.
        TTS.WaitUntilDone(-1)
        fs.Close()

        fs = Nothing
        ' Output is switched back to the first audio device so later Speak calls are heard again.
        TTS.AudioOutput = TTS.GetAudioOutputs().Item(0)

        ' 开线程转换
        Dim d As ConvertMp3Delegate = New ConvertMp3Delegate(AddressOf SaveToMp3)
        ' BeginInvoke runs SaveToMp3 on a pool thread, so this method returns before the MP3
        ' exists.
        d.BeginInvoke(_OutFileName, Nothing, Nothing)
    End Sub

    Public Event OnConvertFinish(ByVal errmsg As String)

    Public Sub SaveToMp3(ByVal _OutFileName As String)
        Try
            Dim w As WaveLib.WaveStream = New WaveLib.WaveStream(tmpFileName)
            Dim config As New Yeti.Lame.BE_CONFIG(w.Format, MP3BitRate)
            config.format.mp3.byMode = 3

            Dim wtConfig As New Yeti.MMedia.Mp3.Mp3WriterConfig(w.Format, config)
            Dim writer As New Yeti.MMedia.Mp3.Mp3Writer( _
            New IO.FileStream(_OutFileName, IO.FileMode.Create), _
            wtConfig)

            Dim buffer As Byte()
            ' ReDim takes an upper bound, so the buffer holds OptimalBufferSize + 1 bytes.
            ReDim buffer(writer.OptimalBufferSize)
            Dim read As Integer

            While True
                read = w.Read(buffer, 0, buffer.Length)
                If read <= 0 Then Exit While
                writer.Write(buffer, 0, read)
            End While
            writer.Close()
            w.Close()

            ' The temporary WAV is deleted only on success and stays on disk if encoding fails.
            If IO.File.Exists(tmpFileName) Then IO.File.Delete(tmpFileName)
            ' Nothing signals success and exception text signals failure; either way the event is
            ' raised on the background thread.
            RaiseEvent OnConvertFinish(Nothing)
        Catch ex As Exception
            RaiseEvent OnConvertFinish(ex.ToString)
        End Try
    End Sub

    Private Delegate Sub ConvertMp3Delegate(ByVal _OutFileName As String)
#End Region

    Public Event OnAudioStart()
    Private Sub AudioStart(ByVal StreamNumber As Integer, ByVal StreamPosition As Object) Handles TTS.StartStream
        RaiseEvent OnAudioStart()
    End Sub
    Public Event OnAudioStop()
    Private Sub TTS_SpeakCompleted(ByVal StreamNumber As Integer, ByVal StreamPosition As Object) Handles TTS.EndStream
        ' Suppresses the stop notification while paused.
        If AudioSuspended = True Then Return
        RaiseEvent OnAudioStop()
    End Sub
    Public Event OnWordPosChanged(ByVal CharacterPosition As Integer, ByVal Length As Integer)
    Private Sub TTS_SpeakProgress(ByVal StreamNumber As Integer, ByVal StreamPosition As Object, ByVal CharacterPosition As Integer, ByVal Length As Integer) Handles TTS.Word
        ' Gives the character offset and length of the word being spoken within the text passed to
        ' Speak.
        RaiseEvent OnWordPosChanged(CharacterPosition, Length)
    End Sub

End Class
