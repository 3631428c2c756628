Imports System.Text

Namespace FrDataBase
''' <summary>
''' Reads one dictionary file: the header of DBHeader, the index records of DBIndex
''' (DBIndex.iIndexLength bytes each, sorted by IndexOprt.MyCompare), the word buffer, and the
''' data stream cut into chunks of DATA_CHUNK_SIZE bytes that are stored plain or as one gzip
''' member each. Encrypted dictionaries (DICT_CARA 0 and 1) are refused.
''' </summary>
Public Class DataOutput
    Implements IDisposable

    ''' <summary>
    ''' Filled field by field by the constructor. DICT_Initialized is set only after the whole
    ''' header and chunk table are read.
    ''' </summary>
    Public DicHeader As New DBHeader
    Private DataStream As IO.Stream
    Private DataReader As IO.BinaryReader
    ''' <summary>
    ''' Holds chunks after decompression, keyed by chunk number, so that repeated reads of one chunk
    ''' skip the seek and the gunzip.
    ''' </summary>
    Private ChunkCache As New Cache(Of Byte(), Integer)(8)

    ''' <summary>
    ''' Header order: two magic UInt16s, version, DICT_CARA, id, type, description, record count,
    ''' index and word-buffer offsets, word-buffer length, chunk size, chunk count, then one Int64
    ''' offset per chunk. On any failure the stream is closed and the exception rethrown, so no
    ''' half-open DataOutput is returned.
    ''' </summary>
    Public Sub New(ByVal fileName As String, ByVal motherPath As String)
        DataStream = New IO.FileStream(fileName, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
        DataReader = New IO.BinaryReader(DataStream, Encoding.UTF8)
        Try
            With DicHeader
                ' OrElse reads the second magic value only when the first matched.
                If DataReader.ReadUInt16 <> &H1156 OrElse DataReader.ReadUInt16 <> &HC34 Then Throw New IO.InvalidDataException(fileName)
                .DICT_FORMAT_VERSION = DataReader.ReadUInt32
                .DICT_CARA = CType(DataReader.ReadInt32, DBEnums.DIC_CARAS)
                ' Refused here, before any later field is read.
                If .DICT_CARA <> DBEnums.DIC_CARAS.NoENC_GZ_USER AndAlso .DICT_CARA <> DBEnums.DIC_CARAS.NoENC_NOCompress_USER Then
                    Throw New NotSupportedException("encrypted dictionary: " & fileName)
                End If
                .DICT_ID = DataReader.ReadInt32
                .DICT_TYPE = CType(DataReader.ReadInt32, DBEnums.DICTYPES)
                ' BinaryReader reads a length-prefixed string, decoded as UTF-8 because of the
                ' reader's encoding.
                .DICT_DESCREPTION = DataReader.ReadString
                .RECORD_COUNT = DataReader.ReadInt32
                .INDEX_MAIN_OFFSET = DataReader.ReadInt64
                .INDEX_WORDBUF_OFFSET = DataReader.ReadInt64
                .INDEX_WORDBUF_LENGTH = DataReader.ReadInt32
                .DATA_CHUNK_SIZE = DataReader.ReadInt32
                .DATA_CHUNK_COUNT = DataReader.ReadInt32
                ' With a count of 0, ReDim to -1 gives an empty array and the loop below reads
                ' nothing.
                ReDim .DATA_CHUNK_OFFSET(.DATA_CHUNK_COUNT - 1)
                For i As Integer = 0 To .DATA_CHUNK_COUNT - 1
                    .DATA_CHUNK_OFFSET(i) = DataReader.ReadInt64
                Next
                ' The record length comes from DBIndex.iIndexLength, not from the file.
                .INDEX_MAIN_iLENGTH = DBIndex.iIndexLength
                .DICT_Initialized = True
            End With
        Catch
            Dispose()
            Throw
        End Try
    End Sub

    Public ReadOnly Property RecordCount() As Integer
        Get
            Return DicHeader.RECORD_COUNT
        End Get
    End Property

    ''' <summary>
    ''' Index of record 1..RecordCount; never Nothing (an id out of range gives an empty index).
    ''' </summary>
    Public Function ReadIndex(ByVal RecordId As Integer) As DBIndex
        Dim idx As New DBIndex
        idx.RecordId = RecordId
        idx.LibID = DicHeader.DICT_ID
        ' Out of range, only RecordId and LibID are set.
        If RecordId < 1 OrElse RecordId > DicHeader.RECORD_COUNT Then Return idx
        ' One lock on the shared stream keeps each seek and its reads together when several
        ' threads read.
        SyncLock DataStream
            ' Records are fixed length from INDEX_MAIN_OFFSET. For example, with an offset of 1000
            ' and 16-byte records, record 3 starts at 1000 + 16 × 2 = 1032.
            DataStream.Seek(DicHeader.INDEX_MAIN_OFFSET + CLng(DicHeader.INDEX_MAIN_iLENGTH) * (RecordId - 1), IO.SeekOrigin.Begin)
            idx.IdxBufStartPos = DataReader.ReadUInt32
            idx.DataStartPos = DataReader.ReadInt64
            idx.DataLength = DataReader.ReadInt32
            ' The word's end is the UInt32 right after this record's three fields, which is the
            ' next record's word start. The last record's word ends at the word buffer's length.
            If RecordId < DicHeader.RECORD_COUNT Then
                idx.IdxBufEndPos = DataReader.ReadUInt32
            Else
                idx.IdxBufEndPos = CUInt(DicHeader.INDEX_WORDBUF_LENGTH)
            End If
            DataStream.Seek(DicHeader.INDEX_WORDBUF_OFFSET + idx.IdxBufStartPos, IO.SeekOrigin.Begin)
            idx.Word = Encoding.UTF8.GetString(DataReader.ReadBytes(idx.IdxBufLength))
        End SyncLock
        Return idx
    End Function

    ''' <summary>
    ''' The entry at the index: its bytes may span several chunks.
    ''' </summary>
    Public Function ReadData(ByVal idx As DBIndex) As DicData
        ' Positions are in the uncompressed data, and chunk.Length is used instead of chunkSize so
        ' that a short last chunk works. For example, with a chunk size of 4096, a start of 4000
        ' and a length of 200, chunk 0 gives 96 bytes from offset 4000 and chunk 1 gives the
        ' remaining 104 from offset 0. A length of 0 gives "".
        Dim data As New DicData
        data.Word = idx.Word
        Dim buf(idx.DataLength - 1) As Byte
        Dim done As Integer = 0
        Dim chunkSize As Integer = DicHeader.DATA_CHUNK_SIZE
        Do While done < idx.DataLength
            Dim pos As Long = idx.DataStartPos + done
            Dim chunk() As Byte = ReadChunk(CInt(pos \ chunkSize))
            Dim offset As Integer = CInt(pos Mod chunkSize)
            Dim n As Integer = Math.Min(chunk.Length - offset, idx.DataLength - done)
            ' Stops a data range that runs past the end of the last chunk; without this check the
            ' loop would spin forever.
            If n <= 0 Then Throw New IO.InvalidDataException("data past the last chunk")
            Array.Copy(chunk, offset, buf, done, n)
            done += n
        Loop
        data.Exp = Encoding.UTF8.GetString(buf)
        Return data
    End Function

    ''' <summary>
    ''' A chunk runs from its table offset to the next chunk's offset, and the last chunk runs to
    ''' the end of the file. Decompression happens outside the lock.
    ''' </summary>
    Private Function ReadChunk(ByVal i As Integer) As Byte()
        Dim chunk() As Byte = Nothing
        If ChunkCache.Search(i, chunk) Then Return chunk
        SyncLock DataStream
            Dim startPos As Long = DicHeader.DATA_CHUNK_OFFSET(i)
            Dim endPos As Long = If(i = DicHeader.DATA_CHUNK_COUNT - 1, DataStream.Length, DicHeader.DATA_CHUNK_OFFSET(i + 1))
            DataStream.Seek(startPos, IO.SeekOrigin.Begin)
            chunk = DataReader.ReadBytes(CInt(endPos - startPos))
        End SyncLock
        If DicHeader.DICT_CARA = DBEnums.DIC_CARAS.NoENC_GZ_USER Then
            Using gz As New IO.Compression.GZipStream(New IO.MemoryStream(chunk), IO.Compression.CompressionMode.Decompress), ms As New IO.MemoryStream
                gz.CopyTo(ms)
                chunk = ms.ToArray
            End Using
        End If
        ChunkCache.Add(chunk, i)
        Return chunk
    End Function

    ''' <summary>
    ''' Exact match of the word's index key by binary search; idx is set only on a hit.
    ''' </summary>
    Public Function GetDicIdx(ByVal word As String, ByVal flag As Boolean, ByRef idx As DBIndex) As Boolean
        ' Binary search over records 1..RecordCount, which works only because records are sorted
        ' by MyCompare. Each probe costs two seeks through ReadIndex. With 0 records the loop is
        ' skipped and False is returned.
        Dim bottom As Integer = 1, top As Integer = RecordCount
        Do While bottom <= top
            Dim middle As Integer = (bottom + top) \ 2
            Dim midIdx As DBIndex = ReadIndex(middle)
            Dim c As Integer = IndexOprt.MyCompare(midIdx.Word, word)
            If c = 0 Then
                idx = midIdx
                Return True
            ElseIf c < 0 Then
                bottom = middle + 1
            Else
                top = middle - 1
            End If
        Loop
        Return False
    End Function

    ''' <summary>
    ''' Setting the stream to Nothing makes a second Dispose do nothing.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If DataStream IsNot Nothing Then DataStream.Close()
        DataStream = Nothing
    End Sub
End Class
End Namespace
