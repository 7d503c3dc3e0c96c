' Stand-in for the Zensys utility library (Zensys.Utils.Util): Intel HEX firmware file reading and
' the Z-Wave CRC-16 (CRC-CCITT, polynomial 0x1021, initial value 0x1D0F, no reflection).
Imports System.Collections.Generic

Namespace Zensys.Utils

    Public NotInheritable Class Util

        ''' <summary>Bytes per page of the image returned by ReadIntelHexData (one 64 KB segment).</summary>
        Private Const PageSize As Integer = &H10000

        Private Sub New()
        End Sub

        ''' <summary>Reads an Intel HEX file; see ReadIntelHexData.</summary>
        Public Shared Function ReadIntelHexFile(ByVal path As String, ByVal fill As Byte) As SortedList(Of Short, List(Of Byte))
            Return ReadIntelHexData(System.IO.File.ReadAllText(path), fill)
        End Function

        ''' <summary>
        ''' Parses Intel HEX text (records 00 data, 01 end of file, 02 extended segment address,
        ''' 04 extended linear address; 03/05 start addresses are skipped). Every record's checksum
        ''' is checked. The result has one entry per 64 KB page that holds data: key = page index
        ''' (address \ 65536), value = the page's bytes from its first address up to its last
        ''' data byte, gaps filled with fill.
        ''' </summary>
        Public Shared Function ReadIntelHexData(ByVal text As String, ByVal fill As Byte) As SortedList(Of Short, List(Of Byte))
            Dim pages As New SortedList(Of Short, List(Of Byte))
            Dim baseAddress As Integer = 0
            Dim lineNo As Integer = 0
            For Each rawLine As String In text.Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries)
                lineNo += 1
                Dim line As String = rawLine.Trim
                If line.Length = 0 Then Continue For
                If line(0) <> ":"c OrElse line.Length < 11 OrElse (line.Length - 1) Mod 2 <> 0 Then
                    Throw New FormatException("Intel HEX line " & lineNo & ": not a record")
                End If
                Dim rec(((line.Length - 1) \ 2) - 1) As Byte
                Dim sum As Integer = 0
                For i As Integer = 0 To rec.Length - 1
                    rec(i) = Convert.ToByte(line.Substring(1 + 2 * i, 2), 16)
                    sum += rec(i)
                Next
                Dim count As Integer = rec(0)
                If rec.Length <> count + 5 Then Throw New FormatException("Intel HEX line " & lineNo & ": wrong length")
                If (sum And &HFF) <> 0 Then Throw New FormatException("Intel HEX line " & lineNo & ": checksum error")
                Dim offset As Integer = (CInt(rec(1)) << 8) Or rec(2)
                Select Case rec(3)
                    Case 0
                        For i As Integer = 0 To count - 1
                            Dim address As Integer = baseAddress + offset + i
                            Dim key As Short = CShort(address \ PageSize)
                            Dim page As List(Of Byte) = Nothing
                            If Not pages.TryGetValue(key, page) Then
                                page = New List(Of Byte)
                                pages.Add(key, page)
                            End If
                            Dim pos As Integer = address Mod PageSize
                            While page.Count <= pos
                                page.Add(fill)
                            End While
                            page(pos) = rec(4 + i)
                        Next
                    Case 1
                        Exit For
                    Case 2
                        baseAddress = ((CInt(rec(4)) << 8) Or rec(5)) << 4
                    Case 4
                        baseAddress = ((CInt(rec(4)) << 8) Or rec(5)) << 16
                End Select
            Next
            Return pages
        End Function

        ''' <summary>The flat image from address 0 up to the last data byte, gaps filled with fill.</summary>
        Public Shared Function GetBytes(ByVal pages As SortedList(Of Short, List(Of Byte)), ByVal fill As Byte) As Byte()
            If pages Is Nothing OrElse pages.Count = 0 Then Return New Byte() {}
            Dim lastKey As Short = pages.Keys(pages.Count - 1)
            Dim image(CInt(lastKey) * PageSize + pages(lastKey).Count - 1) As Byte
            For i As Integer = 0 To image.Length - 1
                image(i) = fill
            Next
            For Each kv As KeyValuePair(Of Short, List(Of Byte)) In pages
                kv.Value.CopyTo(image, CInt(kv.Key) * PageSize)
            Next
            Return image
        End Function

        ''' <summary>Z-Wave CRC-16 of the data (CRC-CCITT, polynomial 0x1021, start 0x1D0F).</summary>
        Public Shared Function CalcCrc16(ByVal data As List(Of Byte)) As Short
            Dim crc As Integer = &H1D0F
            For Each b As Byte In data
                crc = crc Xor (CInt(b) << 8)
                For bit As Integer = 0 To 7
                    If (crc And &H8000) <> 0 Then
                        crc = ((crc << 1) Xor &H1021) And &HFFFF
                    Else
                        crc = (crc << 1) And &HFFFF
                    End If
                Next
            Next
            Return BitConverter.ToInt16(BitConverter.GetBytes(CUShort(crc)), 0)
        End Function

    End Class

End Namespace
