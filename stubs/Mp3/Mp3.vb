' Stand-in for the WaveLib WAV reader and the Yeti LAME MP3 writer that SpeechClass uses to save
' speech as MP3. The WAV file is read as PCM and encoded into real MP3 by Debian's libmp3lame0.
Imports System.IO
Imports System.Runtime.InteropServices

Namespace WaveLib
    Public Class WaveFormat
        Public nChannels As Short
        Public nSamplesPerSec As Integer
        Public wBitsPerSample As Short
    End Class

    ''' <summary>
    ''' The PCM data of a RIFF WAV file, after its "fmt " and up to its "data" chunk.
    ''' </summary>
    Public Class WaveStream
        Public ReadOnly Format As New WaveFormat
        Private ReadOnly reader As BinaryReader
        Private ReadOnly dataStart, dataLength As Long

        Public Sub New(ByVal fileName As String)
            reader = New BinaryReader(New FileStream(fileName, FileMode.Open, FileAccess.Read))
            If New String(reader.ReadChars(4)) <> "RIFF" Then Throw New InvalidDataException("not a WAV file")
            reader.ReadInt32()
            If New String(reader.ReadChars(4)) <> "WAVE" Then Throw New InvalidDataException("not a WAV file")
            Do
                Dim id As String = New String(reader.ReadChars(4))
                Dim size As Long = reader.ReadUInt32
                If id = "fmt " Then
                    Dim fmtStart As Long = reader.BaseStream.Position
                    If reader.ReadInt16 <> 1 Then Throw New InvalidDataException("not PCM")
                    Format.nChannels = reader.ReadInt16
                    Format.nSamplesPerSec = reader.ReadInt32
                    reader.ReadInt32()
                    reader.ReadInt16()
                    Format.wBitsPerSample = reader.ReadInt16
                    reader.BaseStream.Position = fmtStart + size
                ElseIf id = "data" Then
                    dataStart = reader.BaseStream.Position
                    ' espeak-ng writing to a pipe leaves the size open (&HFFFFFFFF).
                    dataLength = Math.Min(size, reader.BaseStream.Length - dataStart)
                    Exit Do
                Else
                    reader.BaseStream.Position += size
                End If
            Loop
        End Sub

        ''' <summary>
        ''' Unlike WaveLib's WaveStream, which derives from Stream, this class is no Stream: it
        ''' offers only Format, Read and Close.
        ''' </summary>
        Public Function Read(ByVal buffer() As Byte, ByVal offset As Integer, ByVal count As Integer) As Integer
            Dim left As Long = dataStart + dataLength - reader.BaseStream.Position
            Return reader.Read(buffer, offset, CInt(Math.Min(count, left)))
        End Function

        Public Sub Close()
            reader.Close()
        End Sub
    End Class
End Namespace

Namespace Yeti.Lame
    Public Class MP3
        Public dwSampleRate As Integer
        ''' <summary>LAME channel mode: 0 stereo, 1 joint stereo, 3 mono.</summary>
        Public byMode As Byte = 1
        Public wBitrate As Short
    End Class

    Public Class Format
        Public mp3 As New MP3
    End Class

    Public Class BE_CONFIG
        Public format As New Format

        Public Sub New(ByVal wave As WaveLib.WaveFormat, ByVal bitRate As Integer)
            format.mp3.dwSampleRate = wave.nSamplesPerSec
            format.mp3.wBitrate = CShort(bitRate)
            If wave.nChannels = 1 Then format.mp3.byMode = 3
        End Sub
    End Class

    Friend Class NativeMethods
        Private Const LameLib As String = "libmp3lame.so.0"
        <DllImport(LameLib)> Friend Shared Function lame_init() As IntPtr
        End Function
        <DllImport(LameLib)> Friend Shared Function lame_set_num_channels(ByVal gfp As IntPtr, ByVal n As Integer) As Integer
        End Function
        <DllImport(LameLib)> Friend Shared Function lame_set_in_samplerate(ByVal gfp As IntPtr, ByVal rate As Integer) As Integer
        End Function
        <DllImport(LameLib)> Friend Shared Function lame_set_brate(ByVal gfp As IntPtr, ByVal kbps As Integer) As Integer
        End Function
        <DllImport(LameLib)> Friend Shared Function lame_set_mode(ByVal gfp As IntPtr, ByVal mode As Integer) As Integer
        End Function
        <DllImport(LameLib)> Friend Shared Function lame_init_params(ByVal gfp As IntPtr) As Integer
        End Function
        <DllImport(LameLib)> Friend Shared Function lame_encode_buffer(ByVal gfp As IntPtr, ByVal left() As Short, ByVal right() As Short, ByVal samples As Integer, ByVal mp3buf() As Byte, ByVal size As Integer) As Integer
        End Function
        <DllImport(LameLib)> Friend Shared Function lame_encode_buffer_interleaved(ByVal gfp As IntPtr, ByVal pcm() As Short, ByVal samples As Integer, ByVal mp3buf() As Byte, ByVal size As Integer) As Integer
        End Function
        <DllImport(LameLib)> Friend Shared Function lame_encode_flush(ByVal gfp As IntPtr, ByVal mp3buf() As Byte, ByVal size As Integer) As Integer
        End Function
        <DllImport(LameLib)> Friend Shared Function lame_close(ByVal gfp As IntPtr) As Integer
        End Function
    End Class
End Namespace

Namespace Yeti.MMedia.Mp3
    Public Class Mp3WriterConfig
        Public ReadOnly Format As WaveLib.WaveFormat
        Public ReadOnly Mp3Config As Yeti.Lame.BE_CONFIG

        Public Sub New(ByVal format As WaveLib.WaveFormat, ByVal config As Yeti.Lame.BE_CONFIG)
            Me.Format = format
            Mp3Config = config
        End Sub
    End Class

    ''' <summary>
    ''' Encodes 16-bit PCM written to it into MP3 on the output stream; Close flushes and closes it.
    ''' </summary>
    Public Class Mp3Writer
        Private ReadOnly output As Stream
        Private ReadOnly channels As Integer
        Private ReadOnly gfp As IntPtr
        Private pending As New MemoryStream

        Public Sub New(ByVal output As Stream, ByVal config As Mp3WriterConfig)
            If config.Format.wBitsPerSample <> 16 Then Throw New NotSupportedException("16-bit PCM only")
            Me.output = output
            channels = config.Format.nChannels
            gfp = Yeti.Lame.NativeMethods.lame_init()
            If gfp = IntPtr.Zero Then Throw New InvalidOperationException("lame_init failed")
            With config.Mp3Config.format.mp3
                Yeti.Lame.NativeMethods.lame_set_num_channels(gfp, channels)
                Yeti.Lame.NativeMethods.lame_set_in_samplerate(gfp, config.Format.nSamplesPerSec)
                Yeti.Lame.NativeMethods.lame_set_brate(gfp, .wBitrate)
                Yeti.Lame.NativeMethods.lame_set_mode(gfp, If(channels = 1, 3, .byMode))
            End With
            If Yeti.Lame.NativeMethods.lame_init_params(gfp) < 0 Then Throw New InvalidOperationException("lame_init_params failed")
        End Sub

        Public ReadOnly Property OptimalBufferSize() As Integer
            Get
                Return 1152 * 2 * channels * 4
            End Get
        End Property

        Public Sub Write(ByVal buffer() As Byte, ByVal index As Integer, ByVal count As Integer)
            pending.Write(buffer, index, count)
            Dim frameBytes As Integer = 2 * channels
            Dim usable As Integer = CInt(pending.Length \ frameBytes) * frameBytes
            If usable = 0 Then Exit Sub
            Dim data() As Byte = pending.ToArray
            Dim pcm(usable \ 2 - 1) As Short
            System.Buffer.BlockCopy(data, 0, pcm, 0, usable)
            pending = New MemoryStream
            pending.Write(data, usable, data.Length - usable)
            Encode(pcm, usable \ frameBytes)
        End Sub

        Private Sub Encode(ByVal pcm() As Short, ByVal samples As Integer)
            Dim mp3buf(CInt(1.25 * samples) + 7200 - 1) As Byte
            Dim n As Integer
            If channels = 1 Then
                n = Yeti.Lame.NativeMethods.lame_encode_buffer(gfp, pcm, pcm, samples, mp3buf, mp3buf.Length)
            Else
                n = Yeti.Lame.NativeMethods.lame_encode_buffer_interleaved(gfp, pcm, samples, mp3buf, mp3buf.Length)
            End If
            If n < 0 Then Throw New IOException("lame_encode_buffer failed: " & n)
            output.Write(mp3buf, 0, n)
        End Sub

        Public Sub Close()
            Dim mp3buf(7199) As Byte
            Dim n As Integer = Yeti.Lame.NativeMethods.lame_encode_flush(gfp, mp3buf, mp3buf.Length)
            If n > 0 Then output.Write(mp3buf, 0, n)
            Yeti.Lame.NativeMethods.lame_close(gfp)
            output.Close()
        End Sub
    End Class
End Namespace
