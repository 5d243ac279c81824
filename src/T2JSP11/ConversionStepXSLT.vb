' Checks that the input text loads as an XML document and, on success, outputs the document's
' OuterXml and marks the step Executed. A message box is shown on every successful run. If loading
' throws, the exception is logged, the result is False, and this method sets neither the output
' text nor State.
Imports com.sap.bi.et.common.BExTextServices
Imports com.sap.bi.et.common.BExControls.TreeViewCached
Imports com.sap.bi.et.common.BExXMLServices
Imports System.Text.RegularExpressions
Imports CONVERSIONLOG

Namespace T2JSP11
    Friend Class ConversionStepXSLT
        Inherits ConversionStep

        Friend Sub New(ByVal iNo As Integer, ByVal idtaSteplist As CONVERSIONLOG.CONVERSIONSTEPDataTable _
                             , ByVal iTraceSW As System.Diagnostics.TraceSwitch)

            Me.Init(iNo, "STEP1XSLT", idtaSteplist, iTraceSW)
        End Sub
        Friend Overrides Function Execute() As Boolean
            ResetList()
            Dim s As String = oTextIn

            Dim Result As Boolean 'Is Initialized to false by compiler

            Dim mLDoc As New BExXMLDoc
            Try
                mLDoc.LoadXml(oTextIn)

                Message.MsgBox("This Is beeing removed in favour of a Backend roundtrip TODO ")
                oTextOut = mLDoc.OuterXml
                oState = IWADConversion.EnumState.Executed
                ' Result becomes True only once every earlier line in the Try block has run.
                Result = True
            Catch ex As Exception
                ' Any exception from LoadXml, the dialog or OuterXml ends here, and Result stays
                ' False.
                com.sap.bi.et.common.appl.Log.Debug.Exception("$ Conversion Step 0 XSLT Failed ", ex)
            End Try
            Return Result
        End Function

        Private Sub RecordEntry(ByVal iCount As Integer, ByVal lPrior As String, ByVal lStep As String _
                                    , ByVal iMatch As Match, ByVal iComment As String)
            Dim mLC As Integer
            Dim mCC As Integer
            ' Line and column are taken from the text after the rewrite, at the match's index.
            Index2LinePos(lStep, iMatch.Index, mLC, mCC)
            RecordStep(oTraceSW, IWADConversionStep.EnumStepState.OK, iComment, iMatch.Index _
                       , mLC, mCC, iMatch.Length, lPrior, lStep, iMatch.Value)
        End Sub

        ''' <summary>
        ''' Rewrites the first match per loop turn until none is left or cEndlesslimit turns have
        ''' passed. Each turn is logged through RecordEntry with a comment that starts
        ''' "bi:jspattribute &amp; ".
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
