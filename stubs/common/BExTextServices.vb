' Stand-in for the host program's common library: text positions and escaping
' (com.sap.bi.et.common.BExTextServices, com.sap.bi.et.common.EscapingServices).
Imports System.Text

Namespace com.sap.bi.et.common

    ''' <summary>
    ''' Conversion between a character index in a text and its line and position. Lines count from
    ''' 0, positions within a line from 1 (index 0 is line 0, position 1). CR LF, LF and a lone CR
    ''' each end a line; the line-end characters belong to the line they end.
    ''' </summary>
    Public Class BExTextServices

        ''' <summary>
        ''' Finds line (0-based) and position (1-based) of iIndex in iText. iIndex may equal the text
        ''' length (the place after the last character). Returns False, and leaves the outputs at
        ''' 0 and 0, for no text or an index outside it.
        ''' </summary>
        Public Shared Function Index2LinePos(ByVal iText As String, ByVal iIndex As Integer, ByRef eLine As Integer, ByRef ePos As Integer) As Boolean
            eLine = 0
            ePos = 0
            If iText Is Nothing OrElse iIndex < 0 OrElse iIndex > iText.Length Then Return False
            Dim lLine As Integer = 0
            Dim lLineStart As Integer = 0
            Dim i As Integer = 0
            While i < iIndex
                Dim lEnd As Integer = LineBreakLength(iText, i)
                If lEnd > 0 Then
                    ' the index lies on the second character of a CR LF pair: still this line
                    If i + lEnd > iIndex Then Exit While
                    lLine += 1
                    i += lEnd
                    lLineStart = i
                Else
                    i += 1
                End If
            End While
            eLine = lLine
            ePos = iIndex - lLineStart + 1
            Return True
        End Function

        ''' <summary>
        ''' The index of line iRow, position iCol in iText, both as the editor shows them (from 1):
        ''' line iRow is line iRow - 1 of Index2LinePos. A position past the end of the line gives
        ''' the index of the line end. Returns -1 when the line does not exist or iCol is below 1.
        ''' </summary>
        Public Shared Function CalcIndexFromLinePos(ByVal iText As String, ByVal iRow As Integer, ByVal iCol As Integer) As Integer
            If iText Is Nothing OrElse iRow < 1 OrElse iCol < 1 Then Return -1
            Dim lLineStart As Integer = 0
            Dim lLine As Integer = 0
            Dim i As Integer = 0
            While lLine < iRow - 1
                If i >= iText.Length Then Return -1
                Dim lEnd As Integer = LineBreakLength(iText, i)
                If lEnd > 0 Then
                    lLine += 1
                    i += lEnd
                    lLineStart = i
                Else
                    i += 1
                End If
            End While
            ' end of line iRow: the first line-break character after its start, or the text end
            Dim lLineEnd As Integer = lLineStart
            While lLineEnd < iText.Length AndAlso LineBreakLength(iText, lLineEnd) = 0
                lLineEnd += 1
            End While
            Return Math.Min(lLineStart + iCol - 1, lLineEnd)
        End Function

        ''' <summary>Length of the line break starting at iIndex: 2 for CR LF, 1 for LF or CR, else 0.</summary>
        Private Shared Function LineBreakLength(ByVal iText As String, ByVal iIndex As Integer) As Integer
            Dim lChar As Char = iText(iIndex)
            If lChar = ChrW(13) Then
                If iIndex + 1 < iText.Length AndAlso iText(iIndex + 1) = ChrW(10) Then Return 2
                Return 1
            End If
            If lChar = ChrW(10) Then Return 1
            Return 0
        End Function

    End Class

    ''' <summary>Escaping and encoding of strings.</summary>
    Public Class EscapingServices

        ''' <summary>HTML-encodes the text (&amp;, &lt;, &gt;, quotes), so it can sit in an attribute value.</summary>
        Public Shared Function HTMLEncode(ByVal iText As String) As String
            If iText Is Nothing Then Return String.Empty
            Return System.Net.WebUtility.HtmlEncode(iText)
        End Function

        ''' <summary>
        ''' Encodes the text as UTF-7 (RFC 2152) and returns the encoded bytes as an ASCII string.
        ''' Markup characters such as &lt; &gt; &amp; and quotes come out base64-shifted ("+ADw-"), so
        ''' the result is safe inside markup.
        ''' </summary>
        Public Shared Function EncStringUTF7(ByVal iText As String) As String
            If iText Is Nothing Then Return String.Empty
            Dim lBytes() As Byte = New UTF7Encoding(False).GetBytes(iText)
            Return Encoding.ASCII.GetString(lBytes)
        End Function

        ''' <summary>Decodes UTF-8 bytes to a string; a leading byte order mark is dropped.</summary>
        Public Shared Function DecUTF8ByteArrayToString(ByVal iBytes() As Byte) As String
            If iBytes Is Nothing OrElse iBytes.Length = 0 Then Return String.Empty
            Dim lStart As Integer = 0
            If iBytes.Length >= 3 AndAlso iBytes(0) = &HEF AndAlso iBytes(1) = &HBB AndAlso iBytes(2) = &HBF Then lStart = 3
            Return Encoding.UTF8.GetString(iBytes, lStart, iBytes.Length - lStart)
        End Function

    End Class

End Namespace
