' Converts 3.x templates by running thirteen numbered steps in the order set in the constructor,
' with each step taking the current text and producing the next. GetConvStep creates step objects
' on first use and keeps them in fields for the converter's lifetime. ExecuteStep runs a step
' through the inherited DoExec. After READXML it keeps that step's parsed document in oXDocOut,
' and TextOut then serializes that document instead of returning the current text.
Imports com.sap.bi.et.wad.conv.T32T
Namespace T32T
Public Class T32TConverterIn10
    Inherits Converter

#Region "Steps"
    ''' <summary>
    ''' Set only after a READXML run: it is cleared first, then filled if that step reached
    ''' Executed.
    ''' </summary>
    Protected oXDocOut As com.sap.bi.et.common.BExXMLServices.BExXMLDoc
    Friend mSteMASKURLTEXT As ConversionStep
    Friend mStePREFIXMIMES As ConversionStep
    Friend mSteJSPATTRIBSWRAP As ConversionStep
    Private mfrmJSPATTRIBSWRAP As FrmConversionStepDetail
    Friend mSteT3NAMESPACEBW As ConversionStep
    Private mfrmT3NAMESPACEBW As FrmConversionStepDetail
    Friend mSteINSERTROOT As ConversionStep
    Private mfrmINSERTROOT As FrmConversionStepDetail
#Region "PARSEJSP"
    Friend mStePARSEJSPDOC As ConversionStep
    Friend mSteREADXML As ConversionStep

#End Region
    Friend mSteT32TConversionFOLDPARAMETERS As ConversionStep
    Friend mSteT32TConversionXMLBIIT As ConversionStep
    Friend mSteT32TConversionDETERMINEBASETYPE As ConversionStep
    Friend mSteT32TConversionHANDMADECOMMANDs As ConversionStep
    Friend mSteT32TConversionUnfoldTEXTBWURL As ConversionStep
    Friend mSteT32TConversionMIGTRANSFORM1 As ConversionStep
    Friend mSteT32TConversionMIGTRANSFORM2 As ConversionStep

#End Region


    Sub New()
        MyBase.New(
            "Template 3.x Conversion  1.0",
            "CONVERT3X70"
            )
        ' Follows the enum numbering 1 to 14 but leaves out UNFOLDTEXTBWURL (12), so a run in this
        ' order goes from HANDMADECOMMANDS (11) straight to MIGTRANSFORM1 (13).
        oOrderSteps = New Integer() {EnumSteps.MASKURLTEXT, EnumSteps.PREFIXMIMES, EnumSteps.ATTRIBSWRAP, EnumSteps.NAMESPACEBW, EnumSteps.INSERTROOT, EnumSteps.PARSEJSPDOC, EnumSteps.READXML, EnumSteps.XMLBIIT, EnumSteps.DETERMINEBASETYPE, EnumSteps.FOLDPARAMETERS, EnumSteps.HANDMADECOMMANDS, EnumSteps.MIGTRANSFORM1, EnumSteps.MIGTRANSFORM2}
        oTraceSW = New TraceSwitch("WADT32TCONVERTER10IN", "Wad T3ConverterIn10 ( 3.x Template) ")
    End Sub


    ''' <summary>
    ''' Once READXML has produced a document, returns that document's indented serialization rather
    ''' than oCurrText. Before that, or when READXML did not reach Executed, it returns the current
    ''' text.
    ''' </summary>
    Public ReadOnly Property TextOut() As String
        Get
            If XDocOut Is Nothing Then
                Return oCurrText
            Else
                Return XDocOut.ToIndentString
            End If
        End Get
    End Property

    Public ReadOnly Property XDocOut() As com.sap.bi.et.common.BExXMLServices.BExXMLDoc
        Get
            Return oXDocOut
        End Get
    End Property

    ''' <summary>
    ''' Resolves the step, runs it via DoExec, and reports success when the step's state is
    ''' Executed; a number with no step yields Nothing and counts as success.
    ''' </summary>
    Friend Overrides Function ExecuteStep(ByVal iNo As Integer) As Boolean
        Dim lStep As IWADConversionStep = Nothing
        lStep = GetConvStep(iNo)

        DoExec(lStep)

        Select Case iNo

            Case EnumSteps.READXML
                ' Cleared before the check so a failed READXML does not leave a document from an
                ' earlier run in place.
                oXDocOut = Nothing
                If lStep.State = IWADConversion.EnumState.Executed Then
                    ' The cast holds because GetConvStep maps READXML to a ConversionStepREADXML.
                    oXDocOut = CType(lStep, ConversionStepREADXML).XDocOut
                End If
        End Select


        If lStep Is Nothing Then
            Return True
        Else
            Return lStep.State = IWADConversion.EnumState.Executed
        End If
    End Function
    ''' <summary>
    ''' Each case builds its step once, passing the enum value as the step number together with the
    ''' shared step table and trace switch, and then reuses the field; unmatched numbers return
    ''' Nothing.
    ''' </summary>
    Protected Overrides Function GetConvStep(ByVal iNo As Integer) As IWADConversionStep
        Dim lStep As ConversionStep = Nothing
        Select Case iNo
            Case EnumSteps.MASKURLTEXT
                If mSteMASKURLTEXT Is Nothing Then mSteMASKURLTEXT = New ConversionStep1MaskURLText(EnumSteps.MASKURLTEXT, oDtaCONVERSIONSTEPS, oTraceSW)
                lStep = mSteMASKURLTEXT
            Case EnumSteps.PREFIXMIMES
                If mStePREFIXMIMES Is Nothing Then mStePREFIXMIMES = New ConversionStepPrefixMimes(EnumSteps.PREFIXMIMES, oDtaCONVERSIONSTEPS, oTraceSW)
                lStep = mStePREFIXMIMES
            Case EnumSteps.ATTRIBSWRAP
                If mSteJSPATTRIBSWRAP Is Nothing Then mSteJSPATTRIBSWRAP = New ConversionStep1AttribsWrap(EnumSteps.ATTRIBSWRAP, oDtaCONVERSIONSTEPS, oTraceSW)
                lStep = mSteJSPATTRIBSWRAP
            Case EnumSteps.NAMESPACEBW
                If mSteT3NAMESPACEBW Is Nothing Then mSteT3NAMESPACEBW = New ConversionStep2NamespaceBW(EnumSteps.NAMESPACEBW, oDtaCONVERSIONSTEPS, oTraceSW)
                lStep = mSteT3NAMESPACEBW
            Case EnumSteps.INSERTROOT
                If mSteINSERTROOT Is Nothing Then mSteINSERTROOT = New T32T.ConversionStepInsertRoot(EnumSteps.INSERTROOT, oDtaCONVERSIONSTEPS, oTraceSW)
                lStep = mSteINSERTROOT
            Case EnumSteps.PARSEJSPDOC
                If mStePARSEJSPDOC Is Nothing Then mStePARSEJSPDOC = New ConversionStepPARSEJSPDOC(EnumSteps.PARSEJSPDOC, oDtaCONVERSIONSTEPS, oTraceSW)
                lStep = mStePARSEJSPDOC
            Case EnumSteps.READXML
                If mSteREADXML Is Nothing Then mSteREADXML = New ConversionStepREADXML(EnumSteps.READXML, oDtaCONVERSIONSTEPS, oTraceSW)
                lStep = mSteREADXML
            Case EnumSteps.XMLBIIT
                If mSteT32TConversionXMLBIIT Is Nothing Then mSteT32TConversionXMLBIIT = New ConversionStepXMLBIIt(EnumSteps.XMLBIIT, oDtaCONVERSIONSTEPS, oTraceSW)
                lStep = mSteT32TConversionXMLBIIT
            Case EnumSteps.DETERMINEBASETYPE
                If mSteT32TConversionDETERMINEBASETYPE Is Nothing Then mSteT32TConversionDETERMINEBASETYPE = New ConversionStepDetermineBasetype(EnumSteps.DETERMINEBASETYPE, oDtaCONVERSIONSTEPS, oTraceSW)
                lStep = mSteT32TConversionDETERMINEBASETYPE
            Case EnumSteps.FOLDPARAMETERS
                If mSteT32TConversionFOLDPARAMETERS Is Nothing Then mSteT32TConversionFOLDPARAMETERS = New ConversionStepFoldParameters(EnumSteps.FOLDPARAMETERS, oDtaCONVERSIONSTEPS, oTraceSW)
                lStep = mSteT32TConversionFOLDPARAMETERS
            Case EnumSteps.HANDMADECOMMANDS
                If mSteT32TConversionHANDMADECOMMANDs Is Nothing Then mSteT32TConversionHANDMADECOMMANDs = New ConversionStepHandmadeCommands(EnumSteps.HANDMADECOMMANDS, oDtaCONVERSIONSTEPS, oTraceSW)
                lStep = mSteT32TConversionHANDMADECOMMANDs
            Case EnumSteps.UNFOLDTEXTBWURL
                If mSteT32TConversionUnfoldTEXTBWURL Is Nothing Then mSteT32TConversionUnfoldTEXTBWURL = New ConversionStepUnfoldTEXTBWURL(EnumSteps.UNFOLDTEXTBWURL, oDtaCONVERSIONSTEPS, oTraceSW)
                lStep = mSteT32TConversionUnfoldTEXTBWURL
            Case EnumSteps.MIGTRANSFORM1
                If mSteT32TConversionMIGTRANSFORM1 Is Nothing Then mSteT32TConversionMIGTRANSFORM1 = New ConversionStepMIGTRANSFORM1(EnumSteps.MIGTRANSFORM1, oDtaCONVERSIONSTEPS, oTraceSW)
                lStep = mSteT32TConversionMIGTRANSFORM1
            Case EnumSteps.MIGTRANSFORM2
                If mSteT32TConversionMIGTRANSFORM2 Is Nothing Then mSteT32TConversionMIGTRANSFORM2 = New ConversionStepMIGTRANSFORM2(EnumSteps.MIGTRANSFORM2, oDtaCONVERSIONSTEPS, oTraceSW)
                lStep = mSteT32TConversionMIGTRANSFORM2
        End Select
        Return lStep
    End Function

    ''' <summary>
    ''' Runs one step on the current text, then records its state, shows it in the status bar, and
    ''' filters the step view to that step's rows sorted by NO. It then advances oLastNo and
    ''' oCurrText to this step's number and output. Nothing is done for a null step.
    ''' </summary>
    Private Sub DoExecxx(ByVal iStep As IWADConversionStep)
        If iStep Is Nothing Then Exit Sub
        If oLastNo = -1 Then Reset()
        ' The step runs without asking when no step has run yet, when it directly follows the last
        ' one, or when TrcBatch.TraceError is set; otherwise the user must answer Yes. Example:
        ' after step 6, step 7 runs directly, while step 9 prompts.
        If (oLastNo < 0) OrElse (oLastNo + 1 = iStep.StepNO) OrElse
                    (com.sap.bi.et.common.BExTrace.TrcBatch.TraceError) OrElse
                    (Message.MsgBox(" Last Step <> Previous Step, Continue anyway? ", MsgBoxStyle.YesNoCancel, Nothing) = MsgBoxResult.Yes) Then
            iStep.TextIN = oCurrText
            iStep.Execute()
            oLastState = iStep.State
            RaiseStatusBar("Stepid " + iStep.StepID + " = " + iStep.State.ToString)
            oDtvCONVERSIONSTEPS.RowFilter = "STEPID='" + iStep.StepID + "'"
            oDtvCONVERSIONSTEPS.Sort = "NO"
            ' oLastNo is updated only when the step actually ran, so a declined prompt leaves the
            ' sequence position and the text unchanged.
            oLastNo = iStep.StepNO
            oCurrText = iStep.TextOut
        End If
    End Sub

    Public mHashJSPPREFIXES As Hashtable


    ''' <summary>
    ''' These values are the step numbers handed to each step and compared with oLastNo + 1 when
    ''' checking order.
    ''' </summary>
    Public Enum EnumSteps
        MASKURLTEXT = 1
        PREFIXMIMES = 2
        ATTRIBSWRAP = 3
        NAMESPACEBW = 4
        INSERTROOT = 5
        PARSEJSPDOC = 6
        READXML = 7
        XMLBIIT = 8
        DETERMINEBASETYPE = 9
        FOLDPARAMETERS = 10
        HANDMADECOMMANDS = 11
        UNFOLDTEXTBWURL = 12
        MIGTRANSFORM1 = 13
        MIGTRANSFORM2 = 14
    End Enum

End Class
End Namespace
