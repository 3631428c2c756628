''' <summary>
''' Computes an edit distance between two character arrays, counting insertions, deletions,
''' substitutions and swaps of adjacent characters as one step each. It first trims the shared
''' prefix and suffix, then fills a dynamic-programming matrix column by column. It stops early when
''' the length difference exceeds limit or when a column's last cell reaches limit, and then returns
''' that value.
''' </summary>
Public Class WordDistance
#Region "   Calc Distance   "
    Public Shared Function CalcDistance(ByVal str1 As Char(), ByVal str2 As Char(), ByVal limit As Integer) As Integer
        Dim i As Integer = 0
        ' Afterwards i is the length of the shared prefix.
        While i < Math.Min(str1.Length, str2.Length) AndAlso str1(i) = str2(i)
            i += 1
        End While
        Dim j As Integer = 1
        ' Capping the suffix by what remains after the prefix keeps it from overlapping the
        ' prefix: for "abc" and "abcd", i is 3, the cap is 0, width is 0 and height is 1, so the
        ' result is 1.
        Dim same_ending_count As Integer = Math.Min(str1.Length - i, str2.Length - i)
        While j <= same_ending_count AndAlso str1(str1.Length - j) = str2(str2.Length - j)
            j += 1
        End While
        ' The loop leaves j one past the suffix length, hence the +1.
        Dim width As Integer = str1.Length - i - j + 1
        Dim height As Integer = str2.Length - i - j + 1
        If height = 0 OrElse width = 0 Then Return height + width

        ' The copies keep the suffix, but the loops read only the first width or height
        ' characters.
        Dim modified_str1 As Char() = New Char(str1.Length - 1 - i){}
        Dim modified_str2 As Char() = New Char(str2.Length - 1 - i){}
        Array.Copy(str1, i, modified_str1, 0, str1.Length - i)
        Array.Copy(str2, i, modified_str2, 0, str2.Length - i)

        ' Swapping makes height at least width, so min_distance is never negative.
        If height < width Then
            Dim temp As Char() = modified_str1
            modified_str1 = modified_str2
            modified_str2 = temp
            Dim temp_var As Integer = height
            height = width
            width = temp_var
        End If


        ' The length difference is a lower bound on the distance, so it can end the work before
        ' any matrix is built.
        Dim min_distance As Integer = height - width
        If min_distance > limit Then Return min_distance

        height += 1
        width += 1
        ' Flat row-major matrix: cell (row, col) is at row * width + col, and row 0 and column 0
        ' hold the distances from the empty string.
        Dim mat As Integer() = New Integer(height * width){}

        For ii As Integer = 0 To width - 1
            mat(ii) = ii
        Next
        For ii As Integer = 1 To height - 1
            mat(ii * width) = ii
        Next

        Dim row As Integer
        For col As Integer = 1 To width - 1
            ' Each column is filled only in a band of rows that grows with col.
            For row = 1 To min_distance + col - 1
                Dim cost As Integer
                If modified_str1(col - 1) = modified_str2(row - 1) Then
                    cost = 0
                Else
                    cost = 1
                End If
                mat(row * width + col) = Math.Min(Math.Min(mat((row - 1) * width + col) + 1, mat(row * width + col - 1) + 1), mat((row - 1) * width + col - 1) + cost)
                ' When two adjacent characters appear swapped and the cell is 2 more than the cell
                ' two steps back diagonally, the swap counts as one step.
                If col > 1 AndAlso row > 1 AndAlso mat(row * width + col) - mat((row - 2) * width + col - 2) = 2 AndAlso modified_str1(col - 2) = modified_str2(row - 1) AndAlso modified_str1(col - 1) = modified_str2(row - 2) Then
                    mat(row * width + col) -= 1
                End If
            Next
            ' After the For loop, row is one past its last value, so this fills that next row up
            ' to the current column.
            For rrow As Integer = 1 To col
                Dim cost As Integer
                If modified_str1(rrow - 1) = modified_str2(row - 1) Then
                    cost = 0
                Else
                    cost = 1
                End If
                mat(row * width + rrow) = Math.Min(Math.Min(mat((row - 1) * width + rrow) + 1, mat(row * width + rrow - 1) + 1), mat((row - 1) * width + rrow - 1) + cost)
                If rrow > 1 AndAlso row > 1 AndAlso mat(row * width + rrow) - mat((row - 2) * width + rrow - 2) = 2 AndAlso modified_str1(rrow - 2) = modified_str2(row - 1) AndAlso modified_str1(rrow - 1) = modified_str2(row - 2) Then
                    mat(row * width + rrow) -= 1
                End If
            Next

            ' The early exit returns the current cell, which is at least limit.
            If mat(row * width + col) >= limit Then Return mat(row * width + col)
        Next

        ' The bottom-right cell holds the full distance when no early exit happened.
        Return mat(width * height - 1)
    End Function

#End Region
End Class
