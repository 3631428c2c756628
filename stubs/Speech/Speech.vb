' Stand-in for the SAPI 5 automation objects (SpVoice and friends) that the speech parts use.
' There is no SAPI here: each text is spoken by Debian's espeak-ng (voices de, es and fr behind the
' tokens DETTS, ESTTS and FRTTS). Spoken to the speaker, the Word events follow the text's own
' words, paced over the length of the real speech; spoken into an SpFileStream, espeak-ng writes
' the WAV file. Events are raised on the thread that created the voice when it has a
' synchronization context (a window's thread), as SAPI does.
Imports System.Diagnostics
Imports System.Text.RegularExpressions
Imports System.Threading

Namespace Peldatia.Speech

    <Flags()> Public Enum SpeechVoiceSpeakFlags
        SVSFDefault = 0
        SVSFlagsAsync = 1
        SVSFPurgeBeforeSpeak = 2
    End Enum

    Public Enum SpeechRunState
        SRSEDone = 1
        SRSEIsSpeaking = 2
    End Enum

    Public Enum SpeechStreamFileMode
        SSFMOpenForRead = 0
        SSFMCreateForWrite = 3
    End Enum

    Public Class SpObjectToken
        Public ReadOnly Id As String
        Friend ReadOnly EspeakVoice As String
        Private ReadOnly Description As String

        Friend Sub New(ByVal id As String, ByVal description As String, ByVal espeakVoice As String)
            Me.Id = id
            Me.Description = description
            Me.EspeakVoice = espeakVoice
        End Sub

        Public Function GetDescription() As String
            Return Description
        End Function
    End Class

    Public Interface ISpeechObjectTokens
        Inherits IEnumerable
        ReadOnly Property Count As Integer
        Function Item(ByVal index As Integer) As SpObjectToken
    End Interface

    Friend Class SpObjectTokens
        Inherits List(Of SpObjectToken)
        Implements ISpeechObjectTokens

        Public ReadOnly Property Count1 As Integer Implements ISpeechObjectTokens.Count
            Get
                Return Count
            End Get
        End Property

        Public Function Item1(ByVal index As Integer) As SpObjectToken Implements ISpeechObjectTokens.Item
            Return Me(index)
        End Function
    End Class

    ''' <summary>
    ''' A WAV file that speech is written into.
    ''' </summary>
    Public Class SpFileStream
        Friend FileName As String

        ''' <summary>
        ''' FileMode and DoEvents are ignored in this stub, and no file is opened or created until
        ''' espeak-ng writes it during a later Speak; SAPI's Open opens or creates the file at once.
        ''' </summary>
        Public Sub Open(ByVal FileName As String, ByVal FileMode As SpeechStreamFileMode, ByVal DoEvents As Boolean)
            ' espeak-ng is no Mono program: the "\" of a Windows path becomes "/" here.
            Me.FileName = FileName.Replace("\"c, IO.Path.DirectorySeparatorChar)
        End Sub

        ''' <summary>
        ''' Close does nothing in this stub; SAPI's Close closes the stream.
        ''' </summary>
        Public Sub Close()
        End Sub
    End Class

    Public Class ISpeechVoiceStatus
        Public RunningState As SpeechRunState = SpeechRunState.SRSEDone
    End Class

    Public Class SpVoice
        Private Const TokenRoot As String = "HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Speech\Voices\Tokens\"
        Private Shared ReadOnly Voices As SpObjectTokens = MakeVoices()

        Public Event StartStream(ByVal StreamNumber As Integer, ByVal StreamPosition As Object)
        Public Event EndStream(ByVal StreamNumber As Integer, ByVal StreamPosition As Object)
        Public Event Word(ByVal StreamNumber As Integer, ByVal StreamPosition As Object, ByVal CharacterPosition As Integer, ByVal Length As Integer)

        ''' <summary>-10 (slowest) to 10 (fastest).</summary>
        Public Rate As Integer
        ''' <summary>0 to 100.</summary>
        Public Volume As Integer = 100
        Public Voice As SpObjectToken = Voices(0)
        Public AudioOutputStream As SpFileStream
        Public ReadOnly Status As New ISpeechVoiceStatus

        Private ReadOnly context As SynchronizationContext = SynchronizationContext.Current
        Private ReadOnly running As New ManualResetEvent(True)
        Private worker As Thread
        Private current As SpeakJob
        Private streamCount As Integer

        Private Class SpeakJob
            Public Text, VoiceName, FileName As String
            Public Speed, Amplitude, Number As Integer
            Public Cancelled As Boolean
            Public Process As Process
        End Class

        Private Shared Function MakeVoices() As SpObjectTokens
            Dim v As New SpObjectTokens
            v.Add(New SpObjectToken(TokenRoot & "DETTS", "espeak-ng Deutsch", "de"))
            v.Add(New SpObjectToken(TokenRoot & "ESTTS", "espeak-ng Español", "es"))
            v.Add(New SpObjectToken(TokenRoot & "FRTTS", "espeak-ng Français", "fr"))
            Return v
        End Function

        ''' <summary>
        ''' Both attribute filters are ignored in this stub, so all three tokens always come back;
        ''' SAPI returns only the voices that match RequiredAttributes.
        ''' </summary>
        Public Function GetVoices(Optional ByVal RequiredAttributes As String = "", Optional ByVal OptionalAttributes As String = "") As ISpeechObjectTokens
            Return Voices
        End Function

        Public Function GetAudioOutputs(Optional ByVal RequiredAttributes As String = "", Optional ByVal OptionalAttributes As String = "") As ISpeechObjectTokens
            Dim outputs As New SpObjectTokens
            outputs.Add(New SpObjectToken("AudioOutput", "Default audio output", Nothing))
            Return outputs
        End Function

        ''' <summary>Setting an audio device sends later speech back to it instead of a file.</summary>
        Public Property AudioOutput() As SpObjectToken
            Get
                Return GetAudioOutputs().Item(0)
            End Get
            Set(ByVal value As SpObjectToken)
                ' The token given is ignored in this stub; only the file stream is dropped, so
                ' speech goes to the default output. SAPI sends speech to the device the token
                ' names.
                AudioOutputStream = Nothing
            End Set
        End Property

        ''' <summary>
        ''' Queues the text (Nothing with SVSFPurgeBeforeSpeak only stops). Without SVSFlagsAsync
        ''' it returns when the text is spoken.
        ''' </summary>
        Public Function Speak(ByVal Text As String, Optional ByVal Flags As SpeechVoiceSpeakFlags = SpeechVoiceSpeakFlags.SVSFDefault) As Integer
            If (Flags And SpeechVoiceSpeakFlags.SVSFPurgeBeforeSpeak) <> 0 Then Purge()
            If Text Is Nothing Then Return streamCount
            streamCount += 1
            Dim job As New SpeakJob With {.Text = Text, .Number = streamCount, .VoiceName = Voice.EspeakVoice,
                .Speed = Math.Max(80, Math.Min(450, 175 + Rate * 15)), .Amplitude = Math.Max(0, Math.Min(200, Volume))}
            If AudioOutputStream IsNot Nothing Then job.FileName = AudioOutputStream.FileName
            Dim previous As Thread = worker
            worker = New Thread(Sub()
                                    If previous IsNot Nothing Then previous.Join()
                                    Run(job)
                                End Sub)
            worker.IsBackground = True
            worker.Start()
            If (Flags And SpeechVoiceSpeakFlags.SVSFlagsAsync) = 0 Then WaitUntilDone(-1)
            Return job.Number
        End Function

        Public Sub Pause()
            running.Reset()
        End Sub

        Public Sub [Resume]()
            running.Set()
        End Sub

        Public Function WaitUntilDone(ByVal msTimeout As Integer) As Boolean
            Dim w As Thread = worker
            If w Is Nothing Then Return True
            If msTimeout < 0 Then
                w.Join()
                Return True
            End If
            Return w.Join(msTimeout)
        End Function

        Private Sub Purge()
            Dim job As SpeakJob = current
            If job Is Nothing Then Exit Sub
            job.Cancelled = True
            Try
                If job.Process IsNot Nothing AndAlso Not job.Process.HasExited Then job.Process.Kill()
            Catch
            End Try
        End Sub

        Private Sub Raise(ByVal action As Action)
            If context Is Nothing Then
                action()
            Else
                context.Post(Sub(state) action(), Nothing)
            End If
        End Sub

        Private Sub Run(ByVal job As SpeakJob)
            current = job
            Status.RunningState = SpeechRunState.SRSEIsSpeaking
            Raise(Sub() RaiseEvent StartStream(job.Number, 0))
            Dim seconds As Double = Synthesize(job)
            Dim words As MatchCollection = Regex.Matches(job.Text, "\w+(['’-]\w+)*")
            Dim letters As Integer = 0
            For Each m As Match In words
                letters += m.Length
            Next
            For Each m As Match In words
                running.WaitOne()
                If job.Cancelled Then Exit For
                Dim position As Integer = m.Index, length As Integer = m.Length
                ' StreamPosition is always 0 in this stub, while SAPI reports the audio stream's
                ' byte position of the word.
                Raise(Sub() RaiseEvent Word(job.Number, 0, position, length))
                If job.FileName Is Nothing Then
                    Dim until As DateTime = DateTime.Now.AddSeconds(seconds * length / letters)
                    Do While DateTime.Now < until AndAlso Not job.Cancelled
                        Thread.Sleep(20)
                    Loop
                End If
            Next
            running.WaitOne()
            Status.RunningState = SpeechRunState.SRSEDone
            current = Nothing
            Raise(Sub() RaiseEvent EndStream(job.Number, 0))
        End Sub

        ''' <summary>
        ''' Speaks the text with espeak-ng, into the job's file or to a buffer; returns the length
        ''' of the speech in seconds.
        ''' </summary>
        Private Function Synthesize(ByVal job As SpeakJob) As Double
            Dim args As String = String.Format("-v {0} -s {1} -a {2} --stdin ", job.VoiceName, job.Speed, job.Amplitude)
            args &= If(job.FileName Is Nothing, "--stdout", "-w """ & job.FileName & """")
            Dim psi As New ProcessStartInfo("espeak-ng", args)
            psi.UseShellExecute = False
            psi.RedirectStandardInput = True
            psi.RedirectStandardOutput = True
            Dim bytes As Long
            Try
                job.Process = Process.Start(psi)
                If job.Cancelled Then job.Process.Kill()
                Dim utf8() As Byte = System.Text.Encoding.UTF8.GetBytes(job.Text)
                job.Process.StandardInput.BaseStream.Write(utf8, 0, utf8.Length)
                job.Process.StandardInput.Close()
                Using ms As New IO.MemoryStream
                    job.Process.StandardOutput.BaseStream.CopyTo(ms)
                    bytes = ms.Length
                End Using
                job.Process.WaitForExit()
                If job.FileName IsNot Nothing AndAlso IO.File.Exists(job.FileName) Then bytes = New IO.FileInfo(job.FileName).Length
            Catch ex As Exception When job.Cancelled
            End Try
            ' espeak-ng speaks 16-bit mono at 22050 Hz behind a 44-byte header.
            Return Math.Max(0, bytes - 44) / (22050 * 2)
        End Function
    End Class
End Namespace
