Imports System.Reflection
Imports System.Windows.Forms
Imports Xunit
Imports com.sap.bi.et.common
Imports com.sap.bi.et.common.BExDiffViewer
Imports com.sap.bi.et.wad.conv

''' <summary>
''' The conversion controls, each hosted on a form as the host program hosts them and driven
''' through its own buttons and events.
''' </summary>
Public Class ControlsTests
    Implements IDisposable

    Private Const cTemplate3x As String = "<HTML>" & vbLf & "<HEAD><TITLE>Test</TITLE></HEAD>" & vbLf & "<BODY>" & vbLf &
        "<object>" & vbLf & "<param name=""OWNER"" value=""SAP_BW"">" & vbLf & "<param name=""CMD"" value=""SET_DATA_PROVIDER"">" & vbLf &
        "<param name=""NAME"" value=""DATAPROVIDER_1"">" & vbLf & "<param name=""QUERY"" value=""Q1"">" & vbLf &
        "DATA_PROVIDER: DATAPROVIDER_1" & vbLf & "</object>" & vbLf & "<P>Hello</P>" & vbLf & "</BODY>" & vbLf & "</HTML>"

    Private Const cScriptPage As String = "<%@ taglib uri=""bitld"" prefix=""bi"" %>" & vbLf & "<%-- page --%>" & vbLf &
        "<html><body><% int i = 1; %><bi:QUERY_VIEW_DATA_PROVIDER name=""DP_1"" /></body></html>"

    Private ReadOnly mForm As New Form
    Private ReadOnly mDialogs As New List(Of Form)

    Public Sub New()
        BExTrace.TrcBatch.Level = TraceLevel.Error
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        BExTrace.TrcBatch.Level = TraceLevel.Error
        mDialogs.ForEach(Sub(iDialog) iDialog.Dispose())
        mForm.Dispose()
    End Sub

    ''' <summary>Puts the control on the test's form and shows it, which loads the control.</summary>
    Private Function Host(Of T As Control)(ByVal iCtl As T) As T
        mForm.Size = New Drawing.Size(900, 700)
        mForm.Controls.Add(iCtl)
        mForm.Show()
        Return iCtl
    End Function

    ''' <summary>Raises the button's Click as a press does, also when its panel is hidden.</summary>
    Private Shared Sub Press(ByVal iButton As ButtonBase)
        GetType(Control).GetMethod("OnClick", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(iButton, New Object() {EventArgs.Empty})
    End Sub

    ''' <summary>
    ''' Runs iAction with batch tracing off, as a user works, and answers each modal dialog it
    ''' opens with iAnswer; the parse dialog is answered OK as a user does, by converting the text
    ''' and pressing OK. Returns the dialogs in the order they opened.
    ''' </summary>
    Private Function Answer(ByVal iAction As Action, Optional ByVal iAnswer As DialogResult = DialogResult.Cancel) As List(Of Form)
        Dim lDialogs As New List(Of Form)
        Dim lBefore As List(Of Form) = Application.OpenForms.Cast(Of Form).ToList()
        Using lTimer As New Timer With {.Interval = 20}
            AddHandler lTimer.Tick, Sub()
                                        Dim lDialog As Form = Application.OpenForms.Cast(Of Form).LastOrDefault(Function(iOpen) iOpen.Modal AndAlso iOpen.Visible AndAlso Not lBefore.Contains(iOpen) AndAlso Not lDialogs.Contains(iOpen))
                                        If lDialog Is Nothing Then Return
                                        lDialogs.Add(lDialog)
                                        Dim lParse As frmConversionParse = TryCast(lDialog, frmConversionParse)
                                        If lParse IsNot Nothing AndAlso iAnswer = DialogResult.OK Then
                                            lParse.ocxConversionEdit.btnExec_Click(Nothing, EventArgs.Empty)
                                            Press(lParse.btnOK)
                                        Else
                                            lDialog.DialogResult = iAnswer
                                        End If
                                    End Sub
            BExTrace.TrcBatch.Level = TraceLevel.Off
            lTimer.Start()
            Try
                iAction()
            Finally
                BExTrace.TrcBatch.Level = TraceLevel.Error
            End Try
        End Using
        mDialogs.AddRange(lDialogs)
        Return lDialogs
    End Function

    ''' <summary>Lets the form's timers run until iDone holds, for at most five seconds.</summary>
    Private Shared Function PumpUntil(ByVal iDone As Func(Of Boolean)) As Boolean
        Dim lWatch As Stopwatch = Stopwatch.StartNew()
        Do Until iDone() OrElse lWatch.ElapsedMilliseconds > 5000
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        Loop
        Return iDone()
    End Function

    ''' <summary>
    ''' Execute runs the 3.x converter's steps with verbose tracing. Unattended, the parse step's
    ''' dialog is not answered: the run stops there, names the step in the status bar and a message
    ''' box, and returns False. When the user confirms the dialog, every step runs, the bar is full,
    ''' the status shows success, Success is raised and the step filter is cleared.
    ''' </summary>
    <Fact>
    Public Sub ShortPanelRunsAllStepsOrReportsTheFailedOne()
        Dim lCtl As CtlConversionShort = Host(New CtlConversionShort)
        Dim lConv As New T32T.T32TConverterIn10
        Dim lSuccess As Integer = 0
        AddHandler lCtl.Success, Sub() lSuccess += 1
        lCtl.Converter = lConv
        Assert.Equal(lConv.ConversionLabel, lCtl.lblStep.Text)

        Dim lTrace As New IO.StringWriter
        Dim lListener As New TextWriterTraceListener(lTrace)
        Trace.Listeners.Add(lListener)
        Try
            lCtl.TextIn = cTemplate3x
            Assert.False(lCtl.Execute())
        Finally
            Trace.Listeners.Remove(lListener)
        End Try
        Assert.Equal(TraceLevel.Verbose, lConv.TraceSW.Level)
        Assert.Equal("Stepid PARSEJSPDOC = Aborted", lCtl.lblStep.Text)
        Assert.Equal(0, lSuccess)
        Dim lReport As String = "Template conversion failed at Step 6 of 13" & vbCrLf & "Log in "
        Assert.Contains("STATUSBAR Error_method: " & lReport, lTrace.ToString)
        Assert.Contains("MESSAGE " & lReport, lTrace.ToString)
        Assert.Contains(lConv.TraceDir, lTrace.ToString)

        lCtl.TextIn = cTemplate3x
        Dim lResult As Boolean
        Dim lDialogs As List(Of Form) = Answer(Sub() lResult = lCtl.Execute(), DialogResult.OK)
        Assert.Single(lDialogs.OfType(Of frmConversionParse))
        Assert.True(lResult)
        Assert.Equal(1, lSuccess)
        Assert.Equal("Template Conversion successfull", lCtl.lblStep.Text)
        Assert.Equal(100, lCtl.pgbProgress.Value)
        Assert.Equal("", lConv.DtvStepList.RowFilter)
        Assert.StartsWith("<bi:bisp", lConv.TextOut)
    End Sub

    ''' <summary>
    ''' On Load the verbose panel builds one row per step the converter has, top to bottom in step
    ''' order; Reset sets the converter back to its input.
    ''' </summary>
    <Fact>
    Public Sub VerbosePanelListsStepsInOrderAndResets()
        Dim lConv As New T32T.T32TConverterIn10
        lConv.TextIN = cTemplate3x
        Dim lCtl As New WADctlConversionVerbose
        lCtl.Converter = lConv
        Host(lCtl)

        Dim lRows = lCtl.Panel1.Controls.Cast(Of WADctlConversionLineVerbose).OrderBy(Function(iRow) iRow.Top).ToList()
        Assert.Equal(Enumerable.Range(1, 14), lRows.Select(Function(iRow) iRow.ConversionStep.StepNO))
        Assert.Equal(TraceLevel.Verbose, lConv.TraceSW.Level)

        For Each lRow As WADctlConversionLineVerbose In lRows.Take(5)
            Press(lRow.btnExec)
        Next
        Assert.NotEqual(lConv.TextIN, CType(lConv, IWADConversion).TextOut)
        Press(lCtl.btnReset)
        Assert.Equal(lConv.TextIN, CType(lConv, IWADConversion).TextOut)

        ' A converter numbering its steps from 0 gets one row per step as well.
        Dim lOut As New T2JSP11.T2JSP11ConverterOut10
        Dim lOutCtl As WADctlConversionVerbose = Host(New WADctlConversionVerbose With {.Converter = lOut})
        Assert.Equal({0, 1}, lOutCtl.Panel1.Controls.Cast(Of WADctlConversionLineVerbose).Select(Function(iRow) iRow.ConversionStep.StepNO).OrderBy(Function(i) i))
    End Sub

    ''' <summary>
    ''' A step row shows number, id and texts; Exec runs its step and the state icon and tooltip
    ''' follow; Detail opens the step's detail window; Diff compares the overall input with the
    ''' step's output and input; Edit opens the edit dialog on the same converter and step.
    ''' </summary>
    <Fact>
    Public Sub StepRowRunsShowsAndComparesItsStep()
        Dim lConv As New T32T.T32TConverterIn10
        lConv.TextIN = cTemplate3x
        Dim lCtl As New WADctlConversionVerbose
        lCtl.Converter = lConv
        Host(lCtl)
        Dim lRow As WADctlConversionLineVerbose = lCtl.Panel1.Controls.Cast(Of WADctlConversionLineVerbose).Single(Function(iRow) iRow.ConversionStep.StepNO = 3)
        Dim lStep As IWADConversionStep = lConv.ConvStep(3)
        Assert.Equal("3 " & lStep.StepID & " " & lStep.StepText & " " & lStep.StepTextLong, lRow.lblText.Text)

        lConv.ExecuteStep(1)
        lConv.ExecuteStep(2)
        Press(lRow.btnExec)
        Assert.Equal(IWADConversion.EnumState.Executed, lStep.State)
        Assert.Equal(556, lRow.lblRes.ImageIndex)
        Assert.Equal("Executed", lRow.ToolTip1.GetToolTip(lRow.lblRes))
        ' Unattended, the parse step's dialog is not answered and that step ends Aborted.
        Dim lParseRow As WADctlConversionLineVerbose = lCtl.Panel1.Controls.Cast(Of WADctlConversionLineVerbose).Single(Function(iRow) iRow.ConversionStep.StepNO = 6)
        Press(lParseRow.btnExec)
        Assert.Equal(560, lParseRow.lblRes.ImageIndex)
        Assert.Equal("Aborted", lParseRow.ToolTip1.GetToolTip(lParseRow.lblRes))

        Press(lRow.btnDetail)
        Dim lDetail As FrmConversionStepDetail = mForm.OwnedForms.OfType(Of FrmConversionStepDetail).Single()
        Assert.Same(lStep, lDetail.TheStep)

        Dim lDiff As frmDiff = Answer(Sub() Press(lRow.btnDiffOutInStage)).Single()
        Assert.Equal(lStep.StepID, lDiff.Text)
        Assert.Equal(lConv.TextIN, lDiff.TextOrig)
        Assert.Equal(lStep.TextOut, lDiff.TextParse)
        Assert.Equal(lStep.TextIN, lDiff.TextEdit)

        Dim lEdit As WADdlgConversionEdit = Answer(Sub() Press(lRow.btnEdit)).Single()
        Assert.Same(lConv, lEdit.ConverterIn)
        Assert.Same(lStep, lEdit.ConversionStep)
    End Sub

    ''' <summary>
    ''' In the parse dialog, Convert to XML turns the text into the template's indented XML and
    ''' leaves the application's trace level as it is; a text with errors colours the message
    ''' panel and lists the errors, and picking one moves the caret to its line; Revert restores
    ''' the text given.
    ''' </summary>
    <Fact>
    Public Sub EditorConvertsListsErrorsAndReverts()
        Using lFrm As New frmConversionParse
            lFrm.Show()
            Dim lEdit As WADctlConversionEditViewRTF = lFrm.ocxConversionEdit
            Dim lBad As String = "<p>a</p>" & vbLf & "<p>b</p>"
            lFrm.TextIn = lBad
            lEdit.btnExec_Click(Nothing, EventArgs.Empty)
            Assert.Equal("Please fix parsing errors", lEdit.lblError.Text)
            Assert.Equal(Drawing.Color.Coral, lEdit.pnlBottomMessages.BackColor)
            Assert.Equal(lBad, lEdit.ocxRTFHTML.Text)
            Dim lList As ListBox = lFrm.ocxParseErrors.BExBrowserInplace1.Controls.OfType(Of ListBox).Single()
            Dim lEntry As Integer = Enumerable.Range(0, lList.Items.Count).First(Function(i) lFrm.ocxParseErrors.BExBrowserInplace1.PickEntry(i))
            Assert.Equal(lBad.IndexOf("<p>b"), lEdit.ocxRTFHTML.SelectionStart)
            Assert.Equal(Drawing.Color.Coral, lEdit.lblError.BackColor)

            lFrm.TextIn = "<html><body><p>x<br></p></body></html>"
            BExTrace.TrcApp.Level = TraceLevel.Off
            lEdit.btnExec_Click(Nothing, EventArgs.Empty)
            Assert.Equal(TraceLevel.Off, BExTrace.TrcApp.Level)
            Assert.Equal("No Errors Detected", lEdit.lblError.Text)
            Assert.Equal(lFrm.XDocOut.ToIndentString, lEdit.ocxRTFHTML.Text)
            Assert.Contains("<br />", lEdit.ocxRTFHTML.Text)

            lEdit.btnRevertEdits_Click(Nothing, EventArgs.Empty)
            Assert.Equal("<html><body><p>x<br></p></body></html>", lEdit.ocxRTFHTML.Text)
        End Using
    End Sub

    ''' <summary>
    ''' Test the XML reports where the text fails to load; IsOK, and with it the dialog's OK,
    ''' follows whether the text is well-formed; the line and column box follows the caret.
    ''' </summary>
    <Fact>
    Public Sub EditorTestsXmlAndFollowsTheCaret()
        Using lFrm As New frmConversionParse
            lFrm.Show()
            Dim lEdit As WADctlConversionEditViewRTF = lFrm.ocxConversionEdit
            lFrm.TextIn = "<a>" & vbLf & "<b></a>"
            lEdit.btnXMLTest_Click(Nothing, EventArgs.Empty)
            Assert.Contains("Line 2", lEdit.lblError.Text)
            Assert.Equal(Drawing.Color.Bisque, lEdit.pnlBottomMessages.BackColor)
            Assert.Equal(1, lEdit.ocxRTFHTML.GetLineFromCharIndex(lEdit.ocxRTFHTML.SelectionStart))
            Assert.Equal("<a>" & vbLf & "<b></a>", lEdit.ocxRTFHTML.Text)
            Assert.False(lFrm.btnOK.Enabled)

            lEdit.ocxRTFHTML.Text = "<a>" & vbLf & "<b/></a>"
            Assert.True(PumpUntil(Function() lFrm.btnOK.Enabled))
            lEdit.ocxRTFHTML.Text = "<a>" & vbLf & "<b></a>"
            Assert.True(PumpUntil(Function() Not lFrm.btnOK.Enabled))

            lEdit.ocxRTFHTML.Select(6, 0)
            Assert.True(PumpUntil(Function() lEdit.txtRowColumn.Text = "Ln 2 Col 3"))
        End Using
    End Sub

    ''' <summary>
    ''' Check &amp; Diff parses the text and, with Diff-first on, offers the parsed text in the diff
    ''' dialog, taking it on OK; Convert to XML with Diff-first asks the same dialog first and
    ''' keeps the text on Cancel.
    ''' </summary>
    <Fact>
    Public Sub EditorDiffFirstGoesThroughTheDiffDialog()
        Using lFrm As New frmConversionParse
            lFrm.Show()
            Dim lEdit As WADctlConversionEditViewRTF = lFrm.ocxConversionEdit
            Dim lText As String = "<div><p>x</b></p></div>"
            lFrm.TextIn = lText
            lEdit.chkDiffFirst.Checked = True

            Dim lDlg As WADdlgConversionDiff = Answer(Sub() Press(lEdit.btnExec)).Single()
            Assert.Equal(lText, lDlg.sEdit)
            Assert.Equal(lText, lEdit.ocxRTFHTML.Text)

            lDlg = Answer(Sub() Press(lEdit.btnCheckDiff), DialogResult.OK).Single()
            Assert.Equal(lText, lDlg.sEdit)
            Assert.DoesNotContain("</b>", lDlg.sParse)
            Assert.Equal(lDlg.sParse, lEdit.ocxRTFHTML.Text)
            Assert.Equal("No Errors Detected", lEdit.lblError.Text)
        End Using
    End Sub

    ''' <summary>
    ''' The script page panel's Execute runs every step with tracing off and fills the prefix
    ''' list; a page that does not parse keeps Exit hidden, one that does shows it. Diff compares
    ''' the input, the parsed document and the parser's input; Exit closes the form with OK.
    ''' </summary>
    <Fact>
    Public Sub ScriptPageShortPanelExecutesComparesAndExits()
        Dim lCtl As CtlWadConversionShort = Host(New CtlWadConversionShort)
        Dim lConv As New J2T.J2TConverterIn10
        lCtl.ConverterIn10 = lConv

        lCtl.TextIn = "<%@ taglib uri=""bitld"" prefix=""bi"" %>" & vbLf & "<html><body><bi:ITEM name=""I1""></body></html>"
        Press(lCtl.btnEXECParse)
        Assert.Equal(TraceLevel.Off, lConv.TraceSW.Level)
        Assert.Equal(IWADConversion.EnumState.Aborted, lConv.ConvStep(7).State)
        Assert.False(lCtl.btnExit.Visible)
        Assert.Contains("bi", lCtl.cmbJSPPREFIXES.Items.Cast(Of String))

        lCtl.TextIn = cScriptPage
        Press(lCtl.btnEXECParse)
        Assert.True(lCtl.btnExit.Visible)
        Assert.Equal(lConv.mHashJSPPREFIXES.Keys.Cast(Of String).OrderBy(Function(i) i), lCtl.cmbJSPPREFIXES.Items.Cast(Of String).OrderBy(Function(i) i))
        Assert.Equal("", lConv.DtvStepList.RowFilter)
        Assert.NotNull(lConv.XDocOut)

        Dim lDiff As frmDiff = Answer(Sub() Press(lCtl.btnDiffXML)).Single()
        Assert.Equal(lConv.TextIN, lDiff.TextOrig)
        Assert.Equal(lConv.XDocOut.ToIndentString, lDiff.TextParse)
        Assert.Equal(lConv.TextPriorParser, lDiff.TextEdit)

        Press(lCtl.btnExit)
        Assert.Equal(DialogResult.OK, mForm.DialogResult)
        Assert.False(mForm.Visible)
    End Sub

    ''' <summary>
    ''' The script page verbose panel: each step's Exec runs it (the first fills the prefix list),
    ''' its Detail and Diff buttons show that step, the protocol grid shows the step log and Show
    ''' all clears its filter; Parse asks, then parses in the dialog; Reset resets the converter.
    ''' </summary>
    <Fact>
    Public Sub ScriptPageVerbosePanelRunsShowsAndComparesEachStep()
        Dim lConv As New J2T.J2TConverterIn10
        lConv.TextIN = cScriptPage
        Dim lCtl As New WADctlConversionInVerbose
        lCtl.ConverterIn10 = lConv
        Host(lCtl)
        Assert.Same(lConv.odtvCONVERSIONSTEPS, lCtl.dtgProtocoll.DataSource)

        Press(lCtl.btnExecJSPTaglib)
        Assert.Contains("bi", lCtl.cmbJSPPREFIXES.Items.Cast(Of String))
        For Each lExec As Button In New Button() {lCtl.bntExecAttrib, lCtl.btnExecJSPCOMMENTS, lCtl.btnExecJSPDIRECTIVES, lCtl.btnExecJSPSCRIPTINGELEMENTS, lCtl.btnExecInsertRoot}
            Press(lExec)
        Next
        Assert.Equal("STEPID='INSERTROOT'", lConv.odtvCONVERSIONSTEPS.RowFilter)
        Press(lCtl.btnShowAll)
        Assert.Equal("", lConv.odtvCONVERSIONSTEPS.RowFilter)

        Dim lDialogs As List(Of Form) = Answer(Sub() Press(lCtl.btnEXECParse), DialogResult.OK)
        Assert.Equal(2, lDialogs.Count)
        Assert.IsType(Of frmConversionParse)(lDialogs.Last())
        Assert.NotNull(lConv.XDocOut)

        Dim lSteps() As IWADConversionStep = {lConv.mSteJSPTagLib, lConv.mSteJSPATTRIBSWRAP, lConv.mSteJSPCOMMENTS, lConv.mSteJSPDIRECTIVES, lConv.mSteJSPSCRIPTINGELEMENTS, lConv.mSteINSERTROOT, lConv.mStePARSEJSPDOC}
        Assert.All(lSteps, Sub(iStep) Assert.Equal(IWADConversion.EnumState.Executed, iStep.State))
        Dim lDetails() As Button = {lCtl.btnJSPDetailed, lCtl.btnDetailJSPATTRIB, lCtl.btnDetailJSPCOMMENTS, lCtl.btnDetailJSPDirectives, lCtl.btnDetailJSPSCRIPTINGELEMENTS, lCtl.btnDetailInsertROOT}
        Dim lDiffs() As Button = {lCtl.btnDiffJSPTaglib, lCtl.btnDiffATTRIBS, lCtl.btnDIFFJSPCOMMENTS, lCtl.btnDiffJSPDirectives, lCtl.btnDiffSCRIPTINGELEMENTS, lCtl.btnDiffINSERTROOT, lCtl.btnDiffXML}
        For i As Integer = 0 To lSteps.Length - 1
            If i < lDetails.Length Then
                Press(lDetails(i))
                Assert.Same(lSteps(i), mForm.OwnedForms.OfType(Of FrmConversionStepDetail).Last().TheStep)
            End If
            Dim lDiff As frmDiff = Answer(Sub() Press(lDiffs(i))).Single()
            Assert.Equal(lSteps(i).StepID, lDiff.Text)
            Assert.Equal(lSteps(i).TextOut, lDiff.TextParse)
            Assert.Equal(lSteps(i).TextIN, lDiff.TextEdit)
        Next

        Press(lCtl.btnReset)
        Assert.Equal(lConv.TextIN, CType(lConv, IWADConversion).TextOut)
    End Sub

    ''' <summary>On Load the settings panel shows the default code and comment styles.</summary>
    <Fact>
    Public Sub SettingsShowDefaultStyles()
        Dim lCtl As WADctlConversionSetting = Host(New WADctlConversionSetting)
        Assert.Equal("As Attribute (htmlattribenc)", lCtl.cmbJAVACODESTYLE.Text)
        Assert.Equal("As Attribute (htmlenc) ", lCtl.cmbJAVACOMMENTSTYLE.Text)
    End Sub

End Class
