Option Explicit On 
Imports System.Text.RegularExpressions
Imports com.sap.bi.et.common

Namespace J2T
    ''''' <summary>(Comment)JSP Comments
    ''''' syntax: <%-- comment --%>
    ''''' examples: <%-- comment --%>
    ''''' replace type: direct tags 
    ''''' replace by   : <bijsp:comment>comment</bijsp:comment>
    ''''' 
    ''''' </summary>
    Friend Class ConversionStepJSPCommentsMask
        Inherits ConversionStep

        ''' <summary>
        ''' Replaces each &lt;%-- ... --%&gt; with a bi:jspcomment element whose content attribute
        ''' carries the comment text through EscapingServices.HTMLEncode.
        ''' </summary>
        Friend Sub New(ByVal iNo As Integer, ByVal idtaSteplist As CONVERSIONLOG.CONVERSIONSTEPDataTable, ByVal iTraceSW As TraceSwitch)

            Init(iNo, "JSPCOMMENTS", idtaSteplist, iTraceSW)
        End Sub

        Friend Overrides Function Execute() As Boolean
            ResetList()

            Dim lSuccess As Boolean
            Dim lStep As String = oTextIn
            Dim lInpat As String
            Dim lReplacePattern As String

            ' With (?s) '.' crosses line ends, so a comment may span lines. (.*?) is lazy, so each
            ' comment ends at its own closing and two comments on one line stay two.
            lInpat = "(?s)<%--(.*?)(?=--%>)--%>"                 '(?=--%>)--%> is a lookahead --%> (comment no matching close tag)
            lReplacePattern = "<bi:jspcomment content=""HTMLENCODE($1)"" />"

            lStep = DoRegExComment(lStep, lInpat, lReplacePattern)

            oTextOut = lStep
            oState = IWADConversion.EnumState.Executed
            lSuccess = True
            Return lSuccess
        End Function

        Private Sub RecordEntry(ByVal iCount As Integer, ByVal lPrior As String, ByVal lStep As String, ByVal iMatch As Match, ByVal iComment As String)
            Dim lLine, lPos As Integer

            BExTextServices.Index2LinePos(lStep, iMatch.Index, lLine, lPos)
            RecordStep(oTraceSW, IWADConversionStep.EnumStepState.OK, iComment, iMatch.Index, lLine, lPos, iMatch.Length, lPrior, lStep, iMatch.Value)
        End Sub

        Private Function DoRegExComment(ByVal iInput As String, ByVal iInpat As String, ByVal iRepat As String) As String
            Dim lRegEx As Regex
            Dim lMatch As Match
            Dim lStep As String
            Dim lPrior As String
            Dim lCount As Integer

            lStep = iInput
            lCount = 0 'safty when Endless loop, even when the match does not consider the replacement text
            lRegEx = New Regex(iInpat)
            ' Each pass rewrites the first match. The inserted element holds no <%--, so passes
            ' end once all comments are done, or at 100.
            While System.Text.RegularExpressions.Regex.Matches(lStep, iInpat).Count > 0 And lCount < cEndlesslimit
                lCount += 1
                lMatch = lRegEx.Match(lStep, 0)
                oCount += 1
                lPrior = lStep
                lStep = lStep.Remove(lMatch.Index, lMatch.Length)
                lStep = lStep.Insert(lMatch.Index, "<bi:jspcomment content=""" & EscapingServices.HTMLEncode(lMatch.Groups(1).Value) & """ />")
                RecordEntry(oCount, lPrior, lStep, lMatch, "bijsp:attribute & " & lMatch.Value)
            End While
            Return lStep
        End Function

    End Class
End Namespace
