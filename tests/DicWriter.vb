Imports System.IO
Imports System.Text

''' <summary>
''' Writes dictionary files in the format DataOutput reads (see DataOutput): records sorted by
''' IndexOprt.MyCompare, data cut into chunks stored plain (cara 3) or gzipped (cara 2).
''' </summary>
Public Class DicWriter
    ''' <summary>
    ''' Builds three buffers first, because the header needs their lengths and offsets before any of
    ''' them are written. Words hold UTF-8 keys back to back, data holds UTF-8 values back to back,
    ''' and index holds one 16-byte record per entry. A cara other than 2, such as 3 or 0, leaves
    ''' the chunks plain.
    ''' </summary>
    Public Shared Sub Write(ByVal fileName As String, ByVal dictId As Integer, ByVal entries As IEnumerable(Of KeyValuePair(Of String, String)),
                            Optional ByVal cara As Integer = 2, Optional ByVal chunkSize As Integer = 16384)
        Dim sorted = entries.OrderBy(Function(e) e.Key, Comparer(Of String).Create(AddressOf IndexOprt.MyCompare)).ToList
        Dim words As New MemoryStream, data As New MemoryStream, index As New MemoryStream
        Dim iw As New BinaryWriter(index)
        For Each e In sorted
            Dim w() As Byte = Encoding.UTF8.GetBytes(e.Key), d() As Byte = Encoding.UTF8.GetBytes(e.Value)
            ' Each index record is: word offset (UInt32), data offset (Int64, since data.Length is
            ' a Long), then data length (Int32).
            iw.Write(CUInt(words.Length))
            iw.Write(data.Length)
            iw.Write(d.Length)
            words.Write(w, 0, w.Length)
            data.Write(d, 0, d.Length)
        Next
        Dim chunks As New List(Of Byte())
        Dim all() As Byte = data.ToArray
        ' Slices the joined data into chunkSize pieces, so a record can straddle two chunks. For
        ' example, 20 bytes with chunkSize 8 gives chunks of 8, 8 and 4 bytes.
        For start As Integer = 0 To all.Length - 1 Step chunkSize
            Dim part() As Byte = all.Skip(start).Take(chunkSize).ToArray
            If cara = 2 Then
                Using ms As New MemoryStream
                    Using gz As New Compression.GZipStream(ms, Compression.CompressionMode.Compress)
                        gz.Write(part, 0, part.Length)
                    End Using
                    part = ms.ToArray
                End Using
            End If
            chunks.Add(part)
        Next
        Using bw As New BinaryWriter(File.Create(fileName))
            bw.Write(CUShort(&H1156)) : bw.Write(CUShort(&HC34)) : bw.Write(3UI)
            bw.Write(cara) : bw.Write(dictId) : bw.Write(0) : bw.Write("sample " & dictId)
            bw.Write(sorted.Count)
            ' headerEnd is where the index starts. It is the current position plus the 8-byte
            ' index offset, the 8-byte words offset, the 4-byte words length, chunkSize, chunk
            ' count and one 8-byte offset per chunk, all written next.
            Dim headerEnd As Long = bw.BaseStream.Position + 8 + 8 + 4 + 4 + 4 + 8 * chunks.Count
            bw.Write(headerEnd) : bw.Write(headerEnd + index.Length) : bw.Write(CInt(words.Length))
            bw.Write(chunkSize) : bw.Write(chunks.Count)
            ' Chunk offsets are absolute file positions: the first chunk follows the index and the
            ' words, and each later one follows the stored (possibly gzipped) size of the one
            ' before.
            Dim offset As Long = headerEnd + index.Length + words.Length
            For Each c In chunks
                bw.Write(offset)
                offset += c.Length
            Next
            bw.Write(index.ToArray) : bw.Write(words.ToArray)
            For Each c In chunks
                bw.Write(c)
            Next
        End Using
    End Sub
End Class
