' Replaces each numeric entity &#160; in the text with the named entity &nbsp;, one occurrence at
' a time, logging every replacement as a step entry.
Imports com.sap.bi.et.common.BExTextServices
Imports com.sap.bi.et.common.BExControls.TreeViewCached
Imports com.sap.bi.et.common.BExXMLServices
Imports System.Text.RegularExpressions
Imports CONVERSIONLOG

Namespace T2JSP11
    Friend Class ConversionStepEntityMap
        Inherits ConversionStep

        Friend Sub New(ByVal iNo As Integer, ByVal idtaSteplist As CONVERSIONLOG.CONVERSIONSTEPDataTable _
                             , ByVal iTraceSW As System.Diagnostics.TraceSwitch)

            Me.Init(iNo, "STEP1EntityMap", idtaSteplist, iTraceSW)
        End Sub
        Friend Overrides Function Execute() As Boolean
            ResetList()
            Dim Result As Boolean 'Is Initialized to false by compiler
            Dim ltextinstripped As String = oTextIn
            Dim s1 As String = "&#160;"
            Dim s2 As String = "&nbsp;"
            ltextinstripped = DoRegEx(ltextinstripped, s1, s2)
            oTextOut = ltextinstripped
            ' Execute ends without a Return, so its Boolean result is False; success shows only in
            ' the State set here.
            oState = IWADConversion.EnumState.Executed
        End Function

        ''' <summary>
        ''' The match index is the same in the old and new text, since nothing before it changes.
        ''' </summary>
        Private Sub RecordEntry(ByVal iCount As Integer, ByVal lPrior As String, ByVal lStep As String _
                                    , ByVal iMatch As Match, ByVal iComment As String)
            Dim mLC As Integer
            Dim mCC As Integer
            Index2LinePos(lStep, iMatch.Index, mLC, mCC)
            RecordStep(oTraceSW, IWADConversionStep.EnumStepState.OK, iComment, iMatch.Index _
                       , mLC, mCC, iMatch.Length, lPrior, lStep, iMatch.Value)
        End Sub

        ''' <summary>
        ''' Loops while the pattern still matches, replacing only the first occurrence each turn and
        ''' logging it, up to cEndlesslimit turns. For example, "a&amp;#160;b&amp;#160;" takes two
        ''' turns and ends as "a&amp;nbsp;b&amp;nbsp;" with two log entries.
        ''' </summary>
        Private Function DoRegEx(ByVal iInput As String, ByVal iInpat As String, ByVal iRepat As String) As String
            Dim mInRegEx As Regex = New Regex(iInpat)
            Dim mOutstr As String = iInput
            Dim ctr As Integer = 0
            While (Regex.Matches(mOutstr, iInpat).Count > 0) And (ctr < cEndlesslimit)
                ctr += 1
                Dim mmatch As Match = mInRegEx.Match(mOutstr, 0)
                oCount += 1
                Dim mLS As String = mOutstr
                mOutstr = mInRegEx.Replace(mOutstr, iRepat, 1, 0)
                RecordEntry(oCount, mLS, mOutstr, mmatch, "bi:jspattribute & " & mmatch.Value)
            End While
            Return mOutstr
        End Function

    End Class
End Namespace
