Option Explicit On
Option Strict On
Imports System.Text
Imports libc

Namespace FrDataBase
    ''' <summary>
    ''' Reads the IntelliInput.bin word list. The file is opened on first use of RecordCount or
    ''' ReadData. ReadIndex uses DataStream and DataReader without opening them, so one of those two
    ''' members must be called first.
    ''' </summary>
    Public Class IntellisenseDataOutput

        ''' <summary>
        ''' One file stream backs both the header parse and every lookup. Each Seek moves the one
        ''' shared position, so every read must directly follow its own seek.
        ''' </summary>
        Private DataStream As IO.Stream

        ''' <summary>
        ''' Wraps DataStream itself, so its reads and DataStream.Read consume the same bytes.
        ''' </summary>
        Private DataReader As IO.BinaryReader
        Private DicHeader As New DBHeader
        Private Sub Initialize()
            Try
                ' FileMode.Open with read access fails when the file is absent, and that exception
                ' propagates to the caller of RecordCount or ReadData.
                DataStream = New IO.FileStream(FrDBConstants.ApplicationPath & "\dic\IntelliInput.bin", IO.FileMode.Open, IO.FileAccess.Read)
                ReadHeader()
            Catch ex As Exception
                Throw ex
            End Try
        End Sub

        ''' <summary>
        ''' The outer layout is a 2-byte marker, two Int32 lengths, an Int32 encoding kind, a 2-byte
        ''' format marker and a UInt32 format version. Then come skipped bytes and the inner header
        ''' block. After the block follow the chunk count, the Int64 chunk offsets and a Boolean
        ''' flag.
        ''' </summary>
        Private Sub ReadHeader()
            DataReader = New IO.BinaryReader(DataStream)
            Try
                With DicHeader
                    Dim DicVerCode As UInt16 = DataReader.ReadUInt16

                    If DicVerCode <> &H1156 Then
                        Throw New Exception("IntelliInput词库文件读取错误")
                    End If

                    .DICT_ENC_HEADER_LENGTH = DataReader.ReadInt32
                    .DICT_HEADER_LENGTH = DataReader.ReadInt32
                    .DICT_CARA = CType(DataReader.ReadInt32, DBEnums.DIC_CARAS)
                    Dim fmtVer As UInt16 = DataReader.ReadUInt16
                    .DICT_FORMAT_VERSION = DataReader.ReadUInt32

                    ' Any marker other than &HC34 discards the version just read and forces the
                    ' version to 1.
                    If fmtVer <> &HC34 Then
                        .DICT_FORMAT_VERSION = 1
                    End If
                    ' The skip is relative, so the inner block starts at byte 2+4+4+4+2+4+1018 =
                    ' 1038 of the file.
                    DataReader.BaseStream.Seek(1018, IO.SeekOrigin.Current)
                    Dim dicHeaderEnc(.DICT_ENC_HEADER_LENGTH - 1) As Byte, dicHeaderDec() As Byte, dicHeaderMs As IO.MemoryStream
                    Dim dicHeaderReader As IO.BinaryReader

                    DataStream.Read(dicHeaderEnc, 0, dicHeaderEnc.Length)

                    ' Only this encoding kind uses the stored bytes as they are. Every other kind
                    ' parses the bytes returned by EncKey.ProcessDicHeader.
                    If .DICT_CARA = DBEnums.DIC_CARAS.NoENC_GZ_USER Then
                        dicHeaderMs = New IO.MemoryStream(dicHeaderEnc)
                    Else
                        dicHeaderDec = EncKey.ProcessDicHeader(dicHeaderEnc, {" ", GetType(IntellisenseDataOutput).Assembly.Location, IO.Path.Combine(FrDBConstants.ApplicationPath, "Eshelper.Main.exe")}, FrDBConstants.ApplicationPath & "\frsegment.bin", False)
                        dicHeaderMs = New IO.MemoryStream(dicHeaderDec)
                    End If

                    dicHeaderReader = New IO.BinaryReader(dicHeaderMs)
                    .DICT_ID = dicHeaderReader.ReadInt32
                    .DICT_DESCREPTION_LENGTH = dicHeaderReader.ReadInt32
                    ' The description is length-prefixed UTF-8, so DICT_DESCREPTION_LENGTH counts
                    ' bytes, not characters.
                    Dim dic_desc() As Byte = dicHeaderReader.ReadBytes(.DICT_DESCREPTION_LENGTH)
                    .DICT_DESCREPTION = Encoding.UTF8.GetString(dic_desc, 0, dic_desc.Length)
                    .DICT_VERSION = dicHeaderReader.ReadUInt32
                    .DICT_TYPE = CType(dicHeaderReader.ReadInt32, DBEnums.DICTYPES)
                    .PRODUCT_ID = CType(dicHeaderReader.ReadInt32, DBEnums.TalnoViaProducts)
                    .DATA_LASTCHUNK_LENGTH = dicHeaderReader.ReadInt32

                    .INDEX_MAIN_OFFSET = dicHeaderReader.ReadInt64
                    .INDEX_WORDBUF_OFFSET = dicHeaderReader.ReadInt64
                    .INDEX_WORDBUF_LENGTH = dicHeaderReader.ReadInt32
                    .RECORD_COUNT = dicHeaderReader.ReadInt32
                    .INDEX_MAIN_iLENGTH = dicHeaderReader.ReadInt32
                    .INDEX_SECOND_OFFSET = dicHeaderReader.ReadInt64

                    .DATA_CHUNK_SIZE = dicHeaderReader.ReadInt32

                    ' The chunk table comes from the outer file again, right after the inner
                    ' block, not from the inner header reader.
                    .DATA_CHUNK_COUNT = DataReader.ReadInt32
                    ReDim .DATA_CHUNK_OFFSET(.DATA_CHUNK_COUNT - 1)

                    For i As Integer = 0 To .DATA_CHUNK_COUNT - 1
                        .DATA_CHUNK_OFFSET(i) = DataReader.ReadInt64
                    Next
                    .DICT_Initialized = DataReader.ReadBoolean
                    dicHeaderEnc = Nothing
                    dicHeaderMs.Close()
                    dicHeaderMs = Nothing
                End With
            Catch ex As Exception
                ' Failures are reported and the main form is closed instead of throwing.
                ' DataStream is already set by then, so later calls never retry Initialize.
                MsgBox(FrResource.GetText("Lib.LoadErr"), MsgBoxStyle.Critical, "西班牙语助手  ")
                SystemCtrl.CloseMainForm()
            End Try
        End Sub

        ''' <summary>
        ''' Opens and parses the file on first access, then returns the record count from the parsed
        ''' header.
        ''' </summary>
        Public ReadOnly Property RecordCount() As Integer
            Get
                If DataStream Is Nothing Then
                    Initialize()
                End If
                Return DicHeader.RECORD_COUNT
            End Get
        End Property

        ''' <summary>
        ''' Record ids are 1-based and an id equal to RECORD_COUNT is accepted. Each index entry is
        ''' an Int32 word offset, an Int16 word length and an Int32 rate. For example, with an entry
        ''' length of 10, id 3 reads at INDEX_MAIN_OFFSET + 20.
        ''' </summary>
        Public Function ReadIndex(ByVal RecordId As Integer) As IntellisenseDicIndex
            If RecordId > DicHeader.RECORD_COUNT Then
                Return Nothing
            End If
            DataStream.Seek(DicHeader.INDEX_MAIN_OFFSET + DicHeader.INDEX_MAIN_iLENGTH * (RecordId - 1), IO.SeekOrigin.Begin)
            Dim idx As New IntellisenseDicIndex

            With idx
                .IdxBufStartPos = DataReader.ReadInt32
                .IdxBufLength = DataReader.ReadInt16
                .Rate = DataReader.ReadInt32
                .RecordId = RecordId
                Dim buffer(.IdxBufLength - 1) As Byte
                ' The stored start position is relative to the word buffer, not to the file.
                DataReader.BaseStream.Seek(.IdxBufStartPos + DicHeader.INDEX_WORDBUF_OFFSET, IO.SeekOrigin.Begin)
                DataReader.Read(buffer, 0, buffer.Length)
                .Word = IdxDataFilter(buffer)
            End With
            Return idx
        End Function

        Private Function IdxDataFilter(ByRef buffer() As Byte) As String
            Return Encoding.UTF8.GetString(buffer, 0, buffer.Length)
        End Function

        ''' <summary>
        ''' idx is a 0-based chunk number. A chunk's length is the gap to the next chunk's offset;
        ''' for example, offsets 100 and 350 give chunk 0 a length of 250. The last chunk has no
        ''' successor, so its length comes from the header.
        ''' </summary>
        Public Function ReadData(ByVal idx As Integer) As String
            If DataStream Is Nothing Then
                Initialize()
            End If
            Dim ChunkStartPos As Long = DicHeader.DATA_CHUNK_OFFSET(idx)
            Dim ChunkLength As Integer

            If idx = DicHeader.DATA_CHUNK_COUNT - 1 Then
                ChunkLength = DicHeader.DATA_LASTCHUNK_LENGTH
            Else

                ChunkLength = CInt(DicHeader.DATA_CHUNK_OFFSET(idx + 1) - ChunkStartPos)
            End If
            ' An empty chunk yields Nothing rather than an empty string.
            If ChunkLength = 0 Then
                Return Nothing
            Else
                ' A VB array bound is an upper index, so the buffer has ChunkLength + 1 bytes.
                ' Only the first ChunkLength bytes are read and decoded.
                Dim bufCnkData(ChunkLength) As Byte
                DataStream.Seek(ChunkStartPos, IO.SeekOrigin.Begin)
                DataStream.Read(bufCnkData, 0, ChunkLength)
                Return Encoding.UTF8.GetString(bufCnkData, 0, ChunkLength)
            End If

        End Function

    End Class

End Namespace
