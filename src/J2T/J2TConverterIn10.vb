' Drives the conversion of a JSP page into a template as a chain of numbered steps. oOrderSteps
' lists steps 1 to 6. ExecuteStep and GetConvStep create each step object on first use and keep it
' in a field, so later calls reuse it and its state. The taglib step must exist before INSERTROOT,
' which takes its prefix dictionary. The parse step, number 7, stores the resulting document in
' oXDocOut, which TextOut and XDocOut then expose.
Imports com.sap.bi.et.common.BExXMLServices
Imports CONVERSIONLOG


Namespace J2T
    Public Class J2TConverterIn10
        Inherits Converter

        ''' <summary>
        ''' Set only by a parse step that ended Executed; cleared at the start of each parse run
        ''' through ExecuteStep.
        ''' </summary>
        Protected oXDocOut As BExXMLDoc

        ''' <summary>
        ''' Values 60 to 90 have no case in ExecuteStep or GetConvStep, so for them no step is
        ''' created.
        ''' </summary>
        Public enum EnumSteps
            JSPTAGLIB = 1
            ATTRIBSWRAP = 2
            JSPCOMMENTS = 3
            JSPDIRECTIVES = 4
            JSPSCRIPTINGELEMENTS = 5
            INSERTROOT = 6
            PARSEJSPDOC = 7
            JAVAMASK = 60
            SCRIPTMASK = 70
            SCRIPTCLEANSE = 80
            JAVACLEANSE = 90
        End Enum
        Public Sub New()
            MyBase.New("J2T Conversion 1.0", "CONVERTERIN10")

            ' Comments are handled before directives and scripting elements, and the root goes in
            ' last. Numbers 1 to 6 are consecutive, which matches the oLastNo + 1 check in
            ' DoExecxx.
            oOrderSteps = New Integer() {EnumSteps.JSPTAGLIB, EnumSteps.ATTRIBSWRAP, EnumSteps.JSPCOMMENTS, EnumSteps.JSPDIRECTIVES, EnumSteps.JSPSCRIPTINGELEMENTS, EnumSteps.INSERTROOT}

            oTraceSW = New TraceSwitch("WADJ2TCONVERTERIN10", "Wad Converter 10 In ( JSP1.1) ")
        End Sub

        ''' <summary>
        ''' Prefers the parsed document's indented text; before a successful parse it is the current
        ''' text of the chain.
        ''' </summary>
        Public ReadOnly Property TextOut() As String
            Get
                If XDocOut Is Nothing Then
                    Return Me.oCurrText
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
        ''' The text that goes into the parser step: its input once it has run, else the current text.
        ''' </summary>
        Public ReadOnly Property TextPriorParser() As String
            Get
                ' Before the parse step exists, the current text is the input it would get.
                If mStePARSEJSPDOC Is Nothing Then Return oCurrText
                Return CType(mStePARSEJSPDOC, IWADConversionStep).TextIN
            End Get
        End Property


        Friend mSteJSPTagLib As ConversionStep
        Dim mfrmJSPTaglib As FrmConversionStepDetail
        Friend mSteJSPATTRIBSWRAP As ConversionStep
        Dim mfrmJSPATTRIBSWRAP As FrmConversionStepDetail

        Friend mSteJSPDIRECTIVES As ConversionStep
        Dim mfrmJSPDIRECTIVES As FrmConversionStepDetail
        Friend mSteJSPCOMMENTS As ConversionStep
        Dim mfrmJSPCOMMENTS As FrmConversionStepDetail
        Friend mSteJSPSCRIPTINGELEMENTS As ConversionStep
        Dim mfrmJSPSCRIPTINGELEMENTS As FrmConversionStepDetail

        Friend mSteINSERTROOT As ConversionStep
        Friend mStePARSEJSPDOC As ConversionStep
        Dim mfrmINSERTROOT As FrmConversionStepDetail
        ''' <summary>
        ''' Copied from the taglib step each time that step runs through ExecuteStep.
        ''' </summary>
        Public mHashJSPPREFIXES As Specialized.StringDictionary

        ''' <summary>
        ''' Finds or creates the step for number iNo and runs it with DoExec. It then copies the
        ''' results the converter keeps: the prefixes after the taglib step, the document after the
        ''' parse step. Returns True when the step ended Executed, and also when iNo has no case
        ''' here. Returns False when a precondition check exits early.
        ''' </summary>
        Friend Overrides Function ExecuteStep(ByVal iNo As Integer) As Boolean
            Dim lStep As ConversionStep = Nothing
            Select Case iNo
                Case EnumSteps.JSPTAGLIB
                    If mSteJSPTagLib Is Nothing Then mSteJSPTagLib = New ConversionStep1TagPrefixes(EnumSteps.JSPTAGLIB, Me.oDtaCONVERSIONSTEPS, oTraceSW)
                    lStep = mSteJSPTagLib
                Case EnumSteps.ATTRIBSWRAP
                    If mSteJSPATTRIBSWRAP Is Nothing Then mSteJSPATTRIBSWRAP = New ConversionStep1AttribsWrap(EnumSteps.ATTRIBSWRAP, Me.oDtaCONVERSIONSTEPS, oTraceSW)
                    lStep = mSteJSPATTRIBSWRAP
                Case EnumSteps.JSPDIRECTIVES
                    If mSteJSPDIRECTIVES Is Nothing Then mSteJSPDIRECTIVES = New ConversionStepJSPDirectives(EnumSteps.JSPDIRECTIVES, Me.oDtaCONVERSIONSTEPS, oTraceSW)
                    lStep = mSteJSPDIRECTIVES
                Case EnumSteps.JSPCOMMENTS
                    If mSteJSPCOMMENTS Is Nothing Then mSteJSPCOMMENTS = New ConversionStepJSPCommentsMask(EnumSteps.JSPCOMMENTS, Me.oDtaCONVERSIONSTEPS, oTraceSW)
                    lStep = mSteJSPCOMMENTS
                Case EnumSteps.JSPSCRIPTINGELEMENTS
                    If mSteJSPSCRIPTINGELEMENTS Is Nothing Then mSteJSPSCRIPTINGELEMENTS = New ConversionStepJSPScriptingElements(EnumSteps.JSPSCRIPTINGELEMENTS, Me.oDtaCONVERSIONSTEPS, oTraceSW)
                    lStep = mSteJSPSCRIPTINGELEMENTS
                Case EnumSteps.INSERTROOT
                    ' INSERTROOT needs the taglib step object to take prefixes from. Without it
                    ' the function exits and returns the default False without running anything.
                    If mSteJSPTagLib Is Nothing Then
                        If Not com.sap.bi.et.common.BExTrace.TrcBatch.TraceError Then
                            Message.MsgBox("execute taglibscan first!")
                        End If
                        Exit Function
                    End If
                    If mSteINSERTROOT Is Nothing Then
                        mSteINSERTROOT = New ConversionStepInsertRoot(EnumSteps.INSERTROOT, Me.oDtaCONVERSIONSTEPS, oTraceSW)
                        ' The prefix dictionary is handed over only when the INSERTROOT step is
                        ' first created; it comes from the taglib step as it stands at that
                        ' moment.
                        CType(mSteINSERTROOT, ConversionStepInsertRoot).PrefixesHash = CType(mSteJSPTagLib, ConversionStep1TagPrefixes).JSPPrefixes
                    End If
                    lStep = mSteINSERTROOT
                Case EnumSteps.PARSEJSPDOC
                    ' With verbose tracing and outside batch mode, the user confirms first. Any
                    ' answer but OK exits with False, and the parse does not run.
                    If oTraceSW.TraceVerbose Then
                        If Not com.sap.bi.et.common.BExTrace.TrcBatch.TraceError Then
                            If Message.MsgBox("Have you executed all steps above ? ", MsgBoxStyle.OkCancel) <> MsgBoxResult.Ok Then
                                Exit Function
                            End If
                        End If
                    End If
                    If mStePARSEJSPDOC Is Nothing Then mStePARSEJSPDOC = New ConversionStepPARSEJSPDOC(EnumSteps.PARSEJSPDOC, Me.oDtaCONVERSIONSTEPS, oTraceSW)
                    lStep = mStePARSEJSPDOC
            End Select
            Me.DoExec(lStep)
            Select Case iNo
                Case EnumSteps.JSPTAGLIB
                    ' The taglib step object is known to exist here, since this case created it
                    ' above if needed.
                    Me.mHashJSPPREFIXES = CType(mSteJSPTagLib, ConversionStep1TagPrefixes).JSPPrefixes

                Case EnumSteps.PARSEJSPDOC
                    ' Cleared before the check so a failed parse leaves no document from an
                    ' earlier run.
                    oXDocOut = Nothing
                    If lStep.State = IWADConversion.EnumState.Executed Then
                        Me.oXDocOut = CType(lStep, ConversionStepPARSEJSPDOC).XDocOut
                    End If

            End Select
            ' A number with no case leaves lStep Nothing, which counts as success.
            If lStep Is Nothing Then ExecuteStep = True Else ExecuteStep = (lStep.State = IWADConversion.EnumState.Executed)
        End Function

        ''' <summary>
        ''' Same lookup and lazy creation as ExecuteStep, sharing the same fields, but returns the
        ''' step without running it; on the early exits it returns Nothing. For example, asking for
        ''' INSERTROOT before any taglib step exists shows the message and returns Nothing.
        ''' </summary>
        Protected Overrides Function GetConvStep(ByVal iNo As Integer) As IWADConversionStep
            Dim lStep As ConversionStep = Nothing
            Select Case iNo
                Case EnumSteps.JSPTAGLIB
                    If mSteJSPTagLib Is Nothing Then mSteJSPTagLib = New ConversionStep1TagPrefixes(EnumSteps.JSPTAGLIB, Me.oDtaCONVERSIONSTEPS, oTraceSW)
                    lStep = mSteJSPTagLib
                Case EnumSteps.ATTRIBSWRAP
                    If mSteJSPATTRIBSWRAP Is Nothing Then mSteJSPATTRIBSWRAP = New ConversionStep1AttribsWrap(EnumSteps.ATTRIBSWRAP, Me.oDtaCONVERSIONSTEPS, oTraceSW)
                    lStep = mSteJSPATTRIBSWRAP
                Case EnumSteps.JSPDIRECTIVES
                    If mSteJSPDIRECTIVES Is Nothing Then mSteJSPDIRECTIVES = New ConversionStepJSPDirectives(EnumSteps.JSPDIRECTIVES, Me.oDtaCONVERSIONSTEPS, oTraceSW)
                    lStep = mSteJSPDIRECTIVES
                Case EnumSteps.JSPCOMMENTS
                    If mSteJSPCOMMENTS Is Nothing Then mSteJSPCOMMENTS = New ConversionStepJSPCommentsMask(EnumSteps.JSPCOMMENTS, Me.oDtaCONVERSIONSTEPS, oTraceSW)
                    lStep = mSteJSPCOMMENTS
                Case EnumSteps.JSPSCRIPTINGELEMENTS
                    If mSteJSPSCRIPTINGELEMENTS Is Nothing Then mSteJSPSCRIPTINGELEMENTS = New ConversionStepJSPScriptingElements(EnumSteps.JSPSCRIPTINGELEMENTS, Me.oDtaCONVERSIONSTEPS, oTraceSW)
                    lStep = mSteJSPSCRIPTINGELEMENTS
                Case EnumSteps.INSERTROOT
                    If mSteJSPTagLib Is Nothing Then
                        If Not com.sap.bi.et.common.BExTrace.TrcBatch.TraceError Then
                            Message.MsgBox("execute taglibscan first!")
                        End If
                        Exit Function
                    End If
                    If mSteINSERTROOT Is Nothing Then
                        mSteINSERTROOT = New ConversionStepInsertRoot(EnumSteps.INSERTROOT, Me.oDtaCONVERSIONSTEPS, oTraceSW)
                        CType(mSteINSERTROOT, ConversionStepInsertRoot).PrefixesHash = CType(mSteJSPTagLib, ConversionStep1TagPrefixes).JSPPrefixes
                    End If
                    lStep = mSteINSERTROOT
                Case EnumSteps.PARSEJSPDOC
                    If oTraceSW.TraceVerbose Then
                        If Not com.sap.bi.et.common.BExTrace.TrcBatch.TraceError Then
                            If Message.MsgBox("Have you executed all steps above ? ", MsgBoxStyle.OkCancel) <> MsgBoxResult.Ok Then
                                Exit Function
                            End If
                        End If
                    End If
                    If mStePARSEJSPDOC Is Nothing Then mStePARSEJSPDOC = New ConversionStepPARSEJSPDOC(EnumSteps.PARSEJSPDOC, Me.oDtaCONVERSIONSTEPS, oTraceSW)
                    lStep = mStePARSEJSPDOC
            End Select
            Return (lStep)

        End Function


        ''' <summary>
        ''' Runs step u on the current text when no step has run yet, when u directly follows the
        ''' last run step, in batch mode, or when the user answers Yes. It then stores the step's
        ''' state, shows it in the status bar, filters the step view to u's rows sorted by NO and
        ''' makes u's output the current text. For example, with oLastNo 3, running step 4 needs no
        ''' prompt, but step 6 does.
        ''' </summary>
        Private Sub DoExecxx(ByVal u As IWADConversionStep)
            If u Is Nothing Then
            Else
                ' oLastNo -1 marks a fresh chain, so the converter is reset before the first step.
                If oLastNo = -1 Then
                    Me.Reset()
                End If

                If oLastNo < 0 OrElse oLastNo + 1 = u.StepNO OrElse com.sap.bi.et.common.BExTrace.TrcBatch.TraceError OrElse (Message.MsgBox(" Last Step <> Previous Step, Continue anyway? ", MsgBoxStyle.YesNoCancel) = MsgBoxResult.Yes) Then
                    u.TextIN = oCurrText
                    u.Execute()
                    Me.oLastState = u.State
                    RaiseStatusBar("Stepid " & u.StepID & " = " & u.State.ToString)
                    Me.odtvCONVERSIONSTEPS.RowFilter = "STEPID='" & u.StepID & "'"
                    Me.odtvCONVERSIONSTEPS.Sort = "NO"
                    oLastNo = u.StepNO
                    oCurrText = u.TextOut
                End If
            End If
        End Sub
    End Class
End Namespace
