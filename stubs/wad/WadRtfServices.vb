' Stand-in for the host program's rich text services (namespace com.sap.bi.et.wad.wadrtfservices):
' WADTagLocator.PositionCursorOnTag.

Imports System.Text.RegularExpressions

Namespace com.sap.bi.et.wad.wadrtfservices

    ''' <summary>Finds tags in the text of an editor.</summary>
    Public NotInheritable Class WADTagLocator
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Selects the start tag that iKey names ("tag" or "tag name", see TemplateKey): the first
        ''' start tag of that name (any letter case) whose name or id attribute is the given name,
        ''' or the first start tag of that name when the key has no name. Without a match, or with
        ''' an empty key, the selection stays as it is.
        ''' </summary>
        Public Shared Sub PositionCursorOnTag(ByVal iKey As String, ByVal iRtb As System.Windows.Forms.RichTextBox)
            If iRtb Is Nothing OrElse iKey Is Nothing OrElse iKey.Trim.Length = 0 Then Return
            Dim lParts() As String = iKey.Trim.Split(New Char() {" "c}, 2, StringSplitOptions.RemoveEmptyEntries)
            Dim lPattern As String = "<" & Regex.Escape(lParts(0)) & "(?=[\s/>])(""[^""]*""|'[^']*'|[^'"">])*>"
            Dim lText As String = iRtb.Text
            For Each lMatch As Match In Regex.Matches(lText, lPattern, RegexOptions.IgnoreCase)
                If lParts.Length = 1 OrElse Regex.IsMatch(lMatch.Value, "\s(name|id)\s*=\s*(""" & Regex.Escape(lParts(1).Trim) & """|'" & Regex.Escape(lParts(1).Trim) & "'|" & Regex.Escape(lParts(1).Trim) & "(?=[\s/>]))", RegexOptions.IgnoreCase) Then
                    iRtb.Select(lMatch.Index, lMatch.Length)
                    iRtb.ScrollToCaret()
                    Return
                End If
            Next
        End Sub
    End Class

End Namespace
