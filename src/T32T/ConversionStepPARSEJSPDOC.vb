' Three conversion steps, each built on ConversionStep, read the input text from oTextIn, write a
' result to oTextOut and set oState to Executed or Aborted. ConversionStepPARSEJSPDOC turns JSP
' document text into template text, or hands over to ExecuteVisual when the trace switch is at
' info level. ConversionStepREADXML turns the same kind of input into an XML document, which it
' exposes both as indented text and through XDocOut. ConversionStepPrefixMimes rewrites mime paths
' in the text to the bwmimerep prefix through successive regex passes, and records every single
' replacement as a traced step.
Imports System.Xml
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.IO
Imports com.sap.bi.et.common
Imports com.sap.bi.et.common.BExException
Imports com.sap.bi.et.common.BExTextServices
Imports com.sap.bi.et.common.BExXMLServices


Namespace T32T

    Partial Friend Class ConversionStepPARSEJSPDOC
        Inherits ConversionStep

        ''' <summary>
        ''' Error document passed to JSPDocToTemplate1; a new one is created on each non-visual
        ''' Execute, so errors from an earlier run are not carried over.
        ''' </summary>
        Private fXMLErr As BExXMLDoc

        Friend ocxConversionPane As Forms.frmConversionParse

        ''' <summary>
        ''' The non-visual path of Execute sets this to Nothing on both success and failure.
        ''' </summary>
        Protected oXDocOut As BExXMLDoc

        '---------------------------------------------------------
        '-Constructors
        '---------------------------------------------------------

        Friend Sub New(ByVal iNo As Integer, ByVal idtaSteplist As CONVERSIONLOG.CONVERSIONSTEPDataTable, ByVal iTraceSW As TraceSwitch)
            ' Registers this step under the name "PARSEJSPDOC" in the step list.
            Init(iNo, "PARSEJSPDOC", idtaSteplist, iTraceSW)
        End Sub

        ''' <summary>
        ''' Executes the parsing of the JSPDOC into template
        ''' </summary>
        ''' <returns>Bolean if successful completion</returns>
        ''' <remarks>We check wether we have a visual trace from another source - check in InitializeParse </remarks>
        Friend Overrides Function Execute() As Boolean

            Dim sOut As String

            ' At info trace level the result of ExecuteVisual is returned as is, and the ResetList
            ' call and error-document reset below are skipped.
            If oTraceSW.TraceInfo Then
                Return ExecuteVisual()
            Else
                ResetList()
                fXMLErr = New BExXMLDoc

                ' sOut is read only after a successful return; on failure both outputs are cleared
                ' and the step is marked Aborted.
                If Not Forms.WADctlConversionEditViewRTF.JSPDocToTemplate1(oTextIn, sOut, fXMLErr, Nothing) Then
                    oTextOut = ""
                    oXDocOut = Nothing
                    oState = IWADConversion.EnumState.Aborted
                    Return (False)
                End If

                oTextOut = sOut
                oXDocOut = Nothing
                oState = IWADConversion.EnumState.Executed
                Return (True)
            End If

        End Function
        ''' <summary>
        ''' Returns the document that the last Execute left in oXDocOut.
        ''' </summary>
        ReadOnly Property XDocOut() As BExXMLDoc
            Get
                Return oXDocOut
            End Get
        End Property

    End Class

    Friend Class ConversionStepREADXML
        Inherits ConversionStep

        Friend ocxConversionPane As Forms.frmConversionParse

        Protected oXDocOut As BExXMLDoc

        '---------------------------------------------------------
        '-Constructors
        '---------------------------------------------------------

        Friend Sub New(ByVal iNo As Integer, ByVal idtaSteplist As CONVERSIONLOG.CONVERSIONSTEPDataTable, ByVal iTraceSW As TraceSwitch)
            ' Registers this step under the name "XMLRECTJSPDOC".
            Init(iNo, "XMLRECTJSPDOC", idtaSteplist, iTraceSW)
        End Sub

        ''' <summary>
        ''' Executes the parsing of the JSPDOC into an XML document
        ''' </summary>
        ''' <returns>Bolean if successful completion</returns>
        Friend Overrides Function Execute() As Boolean

            ResetList()

            Dim sXMLOut As New BExXMLDoc
            ' sXMLOut is a document object, not a string; JSPDocToTemplate2 fills it.
            If Not Forms.WADctlConversionEditViewRTF.JSPDocToTemplate2(oTextIn, sXMLOut, Nothing) Then
                oTextOut = ""
                oXDocOut = Nothing
                oState = IWADConversion.EnumState.Aborted
                Return (False)
            End If

            ' The text output is the indented serialisation of the same document that XDocOut
            ' returns, so after success both describe one result.
            oTextOut = sXMLOut.ToIndentString
            oXDocOut = sXMLOut
            oState = IWADConversion.EnumState.Executed
            Return (True)

        End Function
        ReadOnly Property XDocOut() As BExXMLDoc
            Get
                Return oXDocOut
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Prefix Mime path-lets (like /sap/bw/mime...) with the mime repository prefix
    ''' </summary>
    ''' <remarks></remarks>
    Friend Class ConversionStepPrefixMimes
        Inherits ConversionStep

        Public Sub New(ByVal iNo As Integer, ByVal idtaSteplist As CONVERSIONLOG.CONVERSIONSTEPDataTable, ByVal iTraceSW As System.Diagnostics.TraceSwitch)
            Init(iNo, "PrefixMimes", idtaSteplist, iTraceSW)
        End Sub

        Friend Overrides Function Execute() As Boolean

            ResetList()

            Dim sTxt As String = oTextIn

            Dim sInpat, sRepat As String

            ' The replacement text contains no quote or space directly before "mime/" or "/sap",
            ' so none of the four patterns match their own output, and each DoRegEx loop ends once
            ' the original matches are used up.
            Dim sPrefix As String = "bwmimerep:///sap/bw/mime/"

            '/sap/bw/mime
            sInpat = "([""' ])/sap/bw/mime/"
            sRepat = "$1" & sPrefix
            sTxt = DoRegEx(sTxt, sInpat, sRepat, RegexOptions.IgnoreCase)
            'Also mime?
            sInpat = "([""' ])/mime/"
            sRepat = "$1" & sPrefix
            sTxt = DoRegEx(sTxt, sInpat, sRepat, RegexOptions.IgnoreCase)

            'mime
            sInpat = "([""' ])mime/"
            sRepat = "$1" & sPrefix
            sTxt = DoRegEx(sTxt, sInpat, sRepat, RegexOptions.IgnoreCase)
            'sap/bw/mime
            sInpat = "([""' ])sap/bw/mime/"
            sRepat = "$1" & sPrefix
            sTxt = DoRegEx(sTxt, sInpat, sRepat, RegexOptions.IgnoreCase)

            oTextOut = sTxt
            oState = IWADConversion.EnumState.Executed
            Return (True)

        End Function

        ''' <summary>
        ''' Converts the match offset into a row and column in the new text, then records an OK step
        ''' with the offset, length, before and after text, and the matched value.
        ''' </summary>
        Private Sub RecordEntry( _
                            ByVal iCount As Integer, _
                            ByVal lPrior As String, _
                            ByVal lStep As String, _
                            ByVal iMatch As System.Text.RegularExpressions.Match, _
                            ByVal iComment As String)

            Dim lStpCol, lStpRow As Integer

            BExTextServices.Index2LinePos(lStep, iMatch.Index, lStpRow, lStpCol)
            RecordStep(oTraceSW, IWADConversionStep.EnumStepState.OK, iComment, iMatch.Index, lStpRow, lStpCol, iMatch.Length, lPrior, lStep, iMatch.Value)
        End Sub

        ''' <summary>
        ''' Replaces only the first match per pass and rescans from the start, so each replacement
        ''' is traced separately; at most cEndlesslimit passes run. oCount keeps counting across
        ''' calls.
        ''' </summary>
        Private Function DoRegEx(ByVal iInput As String, ByVal iInpat As String, ByVal iRepat As String, Optional ByVal iOptions As System.Text.RegularExpressions.RegexOptions = _
                RegularExpressions.RegexOptions.None) As String

            Dim rgx As New Regex(iInpat, iOptions)
            Dim mtchx As Match
            Dim lloop As Integer
            Dim lold As String

            DoRegEx = iInput
            lloop = 0
            Do While rgx.Matches(DoRegEx).Count > 0 And lloop < cEndlesslimit
                lloop = lloop + 1
                ' The match is taken before replacing. Text before its Index is unchanged, so that
                ' Index is valid in both lold and the new text.
                mtchx = rgx.Match(DoRegEx, 0)
                oCount = oCount + 1
                lold = DoRegEx
                DoRegEx = rgx.Replace(DoRegEx, iRepat, 1, 0)

                RecordEntry(oCount, lold, DoRegEx, mtchx, "bi:jspattribute & " & mtchx.Value)
            Loop

        End Function

        ''' <summary>
        ''' Uses default (case-sensitive) options, unlike DoRegEx.
        ''' </summary>
        Private Function DoRegExEnc(ByVal iInput As String, ByVal iInpat As String, ByVal iRepat As String) As String

            Dim rgx As New Regex(iInpat)
            Dim mtchx As Match
            Dim lloop As Integer
            Dim lold As String

            DoRegExEnc = iInput
            lloop = 0
            Do While rgx.Matches(DoRegExEnc).Count > 0 And lloop < cEndlesslimit
                lloop = lloop + 1
                mtchx = rgx.Match(DoRegExEnc, 0)
                oCount = oCount + 1
                lold = DoRegExEnc
                If mtchx.Success Then
                    DoRegExEnc = DoRegExEnc.Remove(mtchx.Index, mtchx.Length)
                    ' "$1" is replaced as literal text with the EncStringUTF7 form of group 1, not
                    ' through regex substitution.
                    Dim sTmp As String = iRepat.Replace("$1", EscapingServices.EncStringUTF7(mtchx.Groups.Item(1).Value))
                    DoRegExEnc = DoRegExEnc.Insert(mtchx.Index, sTmp)
                End If
                DoRegExEnc = rgx.Replace(DoRegExEnc, iRepat, 1, 0)

                RecordEntry(oCount, lold, DoRegExEnc, mtchx, "bi:jspattribute & " & mtchx.Value)
            Loop
        End Function

    End Class

End Namespace
