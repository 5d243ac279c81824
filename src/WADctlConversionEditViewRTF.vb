' Hosts a rich text editor where HTML or JSP template text is corrected until it converts to XML.
' The text goes through ParseItRTF, which cleans the input, runs BISPParseMain with a fixed Config
' and cleans the output. LoadTemplateFromParsedString then test-loads the result and writes it
' into a BExXMLDoc template. The shared entry points (ParseAndAnalyse and the JSPDocToTemplate
' variants) also work without a control; when a control is passed, errors go to its
' ctlConvParseErrors list, status label and diff dialog. Two timers debounce work: mTimer
' re-checks that the editor text is well-formed XML and raises IsOK, and mTimerRC refreshes the
' line/column display after caret moves.
Imports System.ComponentModel
Imports System.Xml
Imports System.Xml.XPath
Imports System.Text.RegularExpressions
Imports System.IO
Imports com.sap.bi.et.wad.bispparse
Imports Microsoft.VisualBasic.DateAndTime
Imports System.Drawing.Printing
Imports com.sap.bi.et.wad.PageObjects
Imports com.sap.bi.et.common
Imports com.sap.bi.et.common.appl
Imports com.sap.bi.et.common.BExTextServices
Imports com.sap.bi.et.common.BExXMLServices
Imports com.sap.bi.et.wad.ui.Forms
Imports com.sap.bi.et.wad.wadconst

Partial Public Class WADctlConversionEditViewRTF
    Inherits com.sap.bi.et.wad.ui.Forms.UserControl

	''' <summary>
	''' Text restored into the editor by btnRevertEdits_Click through SetRTF.
	''' </summary>
	Public TextIn As String
    ''' <summary>
    ''' Template that successful loads are written into; ParseAndAnalyseXX assigns it and
    ''' RTFToXMLDocTemplate sets it to Nothing when loading fails.
    ''' </summary>
    Friend WithEvents oMyTemplate As common.BExXMLServices.BExXMLDoc
	''' <summary>
	''' Original text shown in the diff dialog; RTFEditVerify uses the edited text instead when this
	''' is Nothing.
	''' </summary>
	Protected oStringOrig As String
	Private mRaisedByMe As Boolean
	Private mInitialized As Boolean

    ''' <summary>
    ''' Error list filled from the parser's error document; its GotoLine event moves the editor
    ''' caret to the reported spot.
    ''' </summary>
    Public WithEvents ctlConvParseErrors As WADctlConversionParseErrors

	''' <summary>
	''' Used by mTimerRC_Tick to run SetPanelText on the control's thread through Invoke.
	''' </summary>
	Public Delegate Sub SetTheText()
    ''' <summary>
    ''' iState is True when the checked text was accepted and False when a trial XML load failed.
    ''' </summary>
    Public Delegate Sub IsOKEventHandler(ByVal iState As Boolean)

    Public Sub New()
        MyBase.New()
        InitializeComponent()
        Init()
    End Sub

	Public Sub Init()
	End Sub
    ''' <summary>
    ''' Turns a 1-based row and a column into a character index by skipping row-1 LF characters.
    ''' Example: str "ab" &amp; vbLf &amp; "cd", row 2, col 1: the first LF is at 2, so ipos becomes
    ''' 3 and the result is 4, the "d". If the text has fewer lines than requested, the result is
    ''' str.Length.
    ''' </summary>
    Private Function CalcPositionFromHTML(ByVal str As String, ByVal row As Integer, ByVal col As Integer) As Integer
        Dim ipos As Integer = 0
        Dim irow As Integer = 0
        Dim inxnewline As Integer = 0

        ' From here on, row is the number of line breaks that must be passed.
        row = row - 1

        ' Stops once enough breaks were passed or when IndexOf finds no further LF.
        While (irow < row) And (inxnewline <> -1)
            inxnewline = str.IndexOf(vbLf, ipos)
            If inxnewline <> -1 Then
                irow = irow + 1
                ipos = inxnewline + 1
            End If
        End While

        ' irow lags behind row only when the text ran out of lines. A row of 0 or less also ends
        ' here, because irow starts at 0.
        If irow = row Then
            Return ipos + col
        Else
            Return str.Length
        End If

    End Function

    ''' <summary>
    ''' Used with the Line and pos of MyXMLParseExeception; both are -1 when the message held no
    ''' position, which makes CalcPositionFromHTML return the text length and puts the caret at the
    ''' end.
    ''' </summary>
    Private Sub MoveToLinePos(ByVal irow As Integer, ByVal ipos As Integer)

        Dim iix As Integer = CalcPositionFromHTML(Me.ocxRTFHTML.Text, irow, ipos)

        ' The editor gets focus before the selection is set, so the caret is visible;
        ' ScrollToCaret then brings that spot into view.
        Me.ocxRTFHTML.Focus()
        Me.ocxRTFHTML.Select(iix, 0)
        Me.ocxRTFHTML.ScrollToCaret()

    End Sub


    ''' <summary>
    ''' Parses the input with the fixed template name "NEWTEMPLATE" and returns the parser result.
    ''' oParsedString is filled only for results that compare at or below Warning and is empty
    ''' otherwise. The error document is given to iCtlPE when present and is always handed back
    ''' through oxdoErrors.
    ''' </summary>
    Public Shared Function ParseAndAnalyse(ByVal aTemplate As BExXMLDoc, _
                                       ByVal iInputForParser As String, _
                                        ByRef oParsedString As String, _
                                        ByVal iCtlPE As WADctlConversionParseErrors, _
                                        Optional ByRef oxdoErrors As BExXMLDoc = Nothing _
                                        ) As BISPParseMain.ParseResults
        Dim xdoErrors As New BExXMLDoc
        Dim oParseResultString As String = ""
        ' Each call gets its own trace folder, but files are written into it only while verbose
        ' tracing is on.
        Dim TracDir As String = common.BExFileServices.GetUniqueTraceDir("RTFEdit")


        If BExTrace.TrcApp.TraceVerbose Then
            common.BExFileServices.StringToFile(TracDir + "inputHTML.html", iInputForParser)
        End If

        Dim iParseresult As BISPParseMain.ParseResults
        ' ParseItRTF returns an Integer, which is cast back to the parser's result enumeration.
        iParseresult = CType(ParseItRTF("NEWTEMPLATE", iInputForParser, oParseResultString, xdoErrors), BISPParseMain.ParseResults)

        If BExTrace.TrcApp.TraceVerbose Then
            xdoErrors.ToFile(TracDir + "Errors.xml", True)
        End If

        ' If SetErrors fails with a BExXMLServiceException, the error is logged and the list's
        ' browser navigates to the error page instead of showing the errors.
        Try
            If Not iCtlPE Is Nothing Then
                iCtlPE.SetErrors(xdoErrors)
            End If
        Catch ex As BExXMLServiceException        'vorher 29.06.2005 xmlfehler abgefangen
            Log.Debug.Exception("$ctlParseErrors.vb:ParseAndAnalyse:213$ NavFail", ex)
            Log.Trace.Exception(ex, "$ctlParseErrors.vb:ParseAndAnalyse:214$ NavFailErrors")
            If iCtlPE Is Nothing Then
            Else
                iCtlPE.BExBrowserInplace1.Navigate(BExXThree.ErrorURL(), False)
            End If
        End Try


        ' Cleared first so that callers see an empty string when the parse failed.
        oParsedString = ""
        If iParseresult <= BISPParseMain.ParseResults.Warning Then


            oParsedString = oParseResultString

            If BExTrace.TrcApp.TraceVerbose Then
                common.BExFileServices.StringToFile(TracDir + "output.xhtml", oParsedString)
            End If

            ' The trial load runs only with verbose tracing. Without it, malformed output is
            ' returned unchecked and only fails later, in LoadTemplateFromParsedString.
            If BExTrace.TrcApp.TraceVerbose Then
                Dim xdoTest As New BExXMLDoc
                Try
                    xdoTest.LoadXml(oParsedString)
                    Log.Push("$ctlParseErrors.vb:ParseAndAnalyse:233$ Trial Parsing of RTFEditResult successfull")
                Catch ex1 As XmlException        'vorher 29.06.2005 xmlfehler abgefangen
                    Log.Push("$ctlParseErrors.vb:ParseAndAnalyse:235$ Parsing String Failed")

                    Log.Debug.Exception("Error:", ex1)
                    common.BExFileServices.StringToFile(TracDir + "xmlloadexception.txt", ex1.Message)
                    If BExTrace.TrcApp.TraceVerbose Then
                        Call BExTrace.Write("--------------------------" + vbLf)
                        Call BExTrace.WriteLineNumber(oParsedString, TraceLevel.Info)
                        Call BExTrace.Write("--------------------------" + vbLf)
                        Call BExTrace.Write("STring is: >>" + vbLf)
                        Call BExTrace.Write(oParsedString + vbLf + "<< Parsed STring" + vbLf)
                    End If

                    ' The verbose dump above goes to the trace; the exception then hands the full
                    ' text to the caller so that Line and pos can be read from it.
                    Throw New MyXMLParseExeception(oParsedString, "ParseEx1", ex1)

                End Try
            End If


        End If


        ' Given back even on Error, so batch callers such as JSPDocToTemplate1 can inspect the
        ' messages.
        oxdoErrors = xdoErrors
        Return iParseresult


    End Function
	''' <summary>
	''' Matches the signature of the parser's text delegate, so the parser can fetch localized
	''' messages from BExTextPool by message class and key, falling back to iDefault.
	''' </summary>
	Public Shared Function textService(ByVal iMsgClass As String, ByVal iKey As String, ByVal iDefault As String) As String

        Return (Communication.BExTextPool.BWMessage(iMsgClass, iKey, iDefault, False, Nothing))
	End Function
    ''' <summary>
    ''' Builds the parser Config, runs the input through both cleansing steps and
    ''' BISPParseMain.Main, cleans the output and copies the parser's error XML into errxml. Any
    ''' exception turns into an Error result; iOutput then keeps whatever the caller passed in, and
    ''' errxml is left unloaded.
    ''' </summary>
    Private Shared Function ParseItRTF(ByVal templatename As String, _
                                  ByVal iInput As String, _
                                  ByRef iOutput As String, _
                                  ByVal errxml As common.BExXMLServices.BExXMLDoc) As Integer


        Dim WADParser As New BISPParseMain
        Dim iConAltered As Config
        iConAltered = New Config
        iConAltered.mDelegGetText = AddressOf textService

        iConAltered.RetainAttributeCasing = True
        iConAltered.RetainTagCasing = True
        iConAltered.KeepAttributeCasing = True
        iConAltered.KeepTagCasing = True
        iConAltered.FixKnownAttributeCasing = True
        iConAltered.FixKnownTagCasing = True
        iConAltered.TidyMark = False
        iConAltered.xHTML = True
        iConAltered.ImgNotInline = True

        iConAltered.SpaceGTIndicatesEmpty = False
        iConAltered.SAPDiscardDocTypeNodes = True
        iConAltered.SuppressKnownCustomTagWarning = True
        iConAltered.CheckPrefixTags = True
        ' Prefixed tags in these five namespaces are registered with the not_allowed tag type;
        ' CheckPrefixTags above makes the parser examine prefixed tags.
        iConAltered.CustomTags.Add(New Config.CustomTag(TagTypes.not_allowed, "bi:*"))
        iConAltered.CustomTags.Add(New Config.CustomTag(TagTypes.not_allowed, "ri:*"))
        iConAltered.CustomTags.Add(New Config.CustomTag(TagTypes.not_allowed, "jsp:*"))
        iConAltered.CustomTags.Add(New Config.CustomTag(TagTypes.not_allowed, "cc:*"))
        iConAltered.CustomTags.Add(New Config.CustomTag(TagTypes.not_allowed, "cm:*"))

        iInput = wadconst.WADHTMLEntities.CleanseParseInputRTFFromConversion(iInput)    'Directly convert all SPACEs to &#32;
        ' Runs after the entity cleansing, so the title scan works on the already converted text.
        iInput = CleanseTitleTag(iInput)

        Dim tr As TextReader = New StringReader(iInput)

        Dim tw As TextWriter = New StringWriter()
        Dim irC As Integer
        Try
            irC = BISPParseMain.Main(templatename, tr, tw, Nothing, iConAltered)

            ' The parser wrote into the StringWriter, so its builder holds the complete output.
            iOutput = CType(tw, StringWriter).GetStringBuilder.ToString

            iOutput = wadconst.WADHTMLEntities.CleanseParseOutput(iOutput)
            iOutput = WADHTMLEntities.RemoveDoubleTitleIfOneIsEmpty(iOutput)

            ' Copies the errors through InnerXml into the caller's own document instance; because
            ' errxml is passed ByVal, replacing the reference would not reach the caller.
            errxml.LoadXml(iConAltered.errxml.InnerXml)
        Catch ex As System.Exception
            ' Exceptions from the cleansing steps or from the error copy also end here and are
            ' reported as Error.
            Log.Push(Log.Level.Error, "Parser Exception, probably due to wrong XML input -> reporting Error", Nothing)
            irC = BISPParseMain.ParseResults.Error
        End Try
        Return irC

    End Function

    ''' <summary>
    ''' Looks at the first lowercase and the first uppercase title element and collects their
    ''' contents. Any object element found inside that content is wrapped in an HTML comment in
    ''' iContent. Example: "&lt;title&gt;A&lt;object&gt;x&lt;/object&gt;&lt;/title&gt;" becomes a
    ''' title whose "&lt;object&gt;x&lt;/object&gt;" sits inside "&lt;!-- ... --&gt;". Only the
    ''' exact tags "&lt;object&gt;" and "&lt;OBJECT&gt;" without attributes match, and mixed-case
    ''' title tags are not scanned.
    ''' </summary>
    Private Shared Function CleanseTitleTag(ByVal iContent As String) As String
        Dim str As String = iContent
        Dim arrContentString As New ArrayList
        Dim i As Integer
        Dim ipos As Integer
        Dim iend As Integer

        'grab the complete object info from all the title tags
        If str.IndexOf("<title>") <> -1 Then
            ipos = str.IndexOf("<title")
            iend = str.IndexOf("</title>")
            If iend <> -1 Then

                ipos += "<title>".Length

                i = iend

                Dim strContent As String = str.Substring(ipos, i - ipos)
                ' Removes the collected content from the working copy, so the uppercase search
                ' below cannot pick up the same text again; str itself is never returned.
                str = str.Substring(0, ipos) + str.Substring(i, str.Length - i)
                arrContentString.Add(strContent)
            Else : Log.Trace.Fail("how on earth can the string contain only an opening title tag, and not a closing one as well?", "")
            End If
        End If

        If str.IndexOf("<TITLE>") <> -1 Then
            ipos = str.IndexOf("<TITLE")
            iend = str.IndexOf("</TITLE>")
            If iend <> -1 Then

                ipos += "<TITLE>".Length

                i = iend

                Dim strContent As String = str.Substring(ipos, i - ipos)
                str = str.Substring(0, ipos) + str.Substring(i, str.Length - i)
                arrContentString.Add(strContent)
            Else : Log.Trace.Fail("how on earth can the string contain only an opening TITLE tag, and not a closing one as well?", "")
            End If
        End If

        ' String.Replace changes every occurrence in iContent, including identical object blocks
        ' outside the title.
        For Each strtootxt As String In arrContentString
            ipos = strtootxt.IndexOf("<object>")
            iend = strtootxt.IndexOf("</object>")
            If ipos <> -1 AndAlso iend <> -1 Then
                iend += "</object>".Length
                Dim strnew As String = strtootxt.Substring(ipos, iend - ipos)
                iContent = iContent.Replace(strnew, "<!-- Object Tags can no longer be part of the title tag, as they are not displayed in the browser. The code has been following code has been commented:" & vbCrLf & strnew & " -->")
            End If
        Next

        For Each strtootxt As String In arrContentString
            ipos = strtootxt.IndexOf("<OBJECT>")
            iend = strtootxt.IndexOf("</OBJECT>")
            If ipos <> -1 AndAlso iend <> -1 Then
                iend += "</OBJECT>".Length
                Dim strnew As String = strtootxt.Substring(ipos, iend - ipos)
                iContent = iContent.Replace(strnew, "<!-- Object Tags can no longer be part of the title tag, as they are not displayed in the browser. The code has been following code has been commented:" & vbCrLf & strnew & " -->")
            End If
        Next

        Return iContent
    End Function

    ''' <summary>
    ''' Initializes the dialog and fills all labels with localized texts. The second WADText
    ''' argument is the fallback; nested WADText calls supply the button names that replace &amp;1.
    ''' </summary>
    Private Sub ctlRTFEdit_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load

        Call common.BExGlobal.InitDialog(Me, Nothing, True, True, False, False)

        Me.btnExec.Text = WADR3Text.WADText("853", "Convert to XML")
        Me.btnCheckDiff.Text = WADR3Text.WADText("355", "Check & Diff")
        Me.btnXMLTest.Text = WADR3Text.WADText("854", "Test the XML")

        Me.lblToDoName.Text = WADR3Text.WADText("860", "XML Preparation for the Conversion")
        Me.btnRevertEdits.Text = WADR3Text.R3Text("ID_WP_CMD_REVERT", "Revert")

        lblInstruction.Text = WADR3Text.WADText("878", "Correct the content until XML-Conversion succeeds.") + " " _
        + WADR3Text.WADText("879", "Use '&1' for the automatic conversion,", WADR3Text.WADText("876", "XML-Convert")) + " " _
        + WADR3Text.WADText("880", "or convert the text manually and test with '&1' button.", WADR3Text.WADText("877", "XML-Test")) + " " _
        + WADR3Text.WADText("881", "The '&1' button sets the text to the initial value.", WADR3Text.WADText("858", "Reset"))


    End Sub
    ''' <summary>
    ''' Parses the current editor text and shows the outcome. On Warning or Error with "diff first"
    ''' checked, the user can accept the parsed version in a diff dialog. Otherwise the status turns
    ''' coral for Error and orange for Warning. Success raises IsOK(True). Every path restarts
    ''' mTimer.
    ''' </summary>
    Private Sub RTFEditVerify()
        'Parse Errors detected? 
        Dim sInput As String
        Dim iParseResult As BISPParseMain.ParseResults = ParseAndAnalyse(Me.oMyTemplate, Me.ocxRTFHTML.Text, sInput, Me.ctlConvParseErrors)


        If iParseResult <> BISPParseMain.ParseResults.Success Then
            If Me.chkDiffFirst.Checked Then
                Dim dlg As New WADdlgConversionDiff
                dlg.sEdit = Me.ocxRTFHTML.Text
                dlg.sParse = sInput
                dlg.sOrig = Me.oStringOrig
                ' With no original text, the diff compares the edit with itself.
                If dlg.sOrig = Nothing Then
                    dlg.sOrig = dlg.sEdit
                End If


                If WADDialogStarter.ShowDialog(dlg, Me, Nothing, Nothing) = DialogResult.OK Then

                    ' Setting Text fires the TextChanged handlers, which clear lblError, so the
                    ' success message has to be set after this line.
                    Me.ocxRTFHTML.Text = sInput
                    lblError.Text = WADR3Text.WADText("855", "No Errors Detected")
                    pnlBottomMessages.BackColor = System.Drawing.SystemColors.Window
                    lblError.BackColor = System.Drawing.SystemColors.Window

                    RaiseEvent IsOK(True)
                End If
            Else
                If iParseResult = BISPParseMain.ParseResults.Error Then
                    lblError.Text = WADR3Text.WADText("759", "Please Fix Errors!")
                    pnlBottomMessages.BackColor = Color.Coral
                    lblError.BackColor = Color.Coral

                ElseIf iParseResult = BISPParseMain.ParseResults.Warning Then
                    lblError.Text = WADR3Text.WADText("856", "Consider the Warnings")
                    pnlBottomMessages.BackColor = Color.Orange
                    lblError.BackColor = Color.Orange
                End If
            End If
        Else
            RaiseEvent IsOK(True)
            lblError.Text = WADR3Text.WADText("855", "No Errors Detected")
            pnlBottomMessages.BackColor = System.Drawing.SystemColors.Window
            lblError.BackColor = System.Drawing.SystemColors.Window
        End If

        ' Stop followed by Start restarts the full interval, so the background well-formedness
        ' check runs one interval after the last verify.
        mTimer.Stop()
        mTimer.Start()

    End Sub

    ''' <summary>
    ''' Converts the editor text into oMyTemplate through JSPDocToTemplate with this control as the
    ''' target for messages. A MyXMLParseExeception from the final XML load is not caught here;
    ''' btnExec_Click handles it.
    ''' </summary>
    Friend Function RTFParseToUpdatedTemplate() As Boolean


        If JSPDocToTemplate(Me.ocxRTFHTML.Text, Me.oMyTemplate, Me) = False Then

            Return False

        End If


        Me.lblError.Text = WADR3Text.WADText("855", "No Errors Detected")
        Me.pnlBottomMessages.BackColor = System.Drawing.SystemColors.Window
        Me.lblError.BackColor = System.Drawing.SystemColors.Window

        Me.BringToFront()

        Return True

    End Function


    ''' <summary>
    ''' Loads the editor text as XML directly, without the parser; on failure oMyTemplate is cleared
    ''' so no half-valid template remains.
    ''' </summary>
    Friend Function RTFToXMLDocTemplate() As Boolean


        If Me.DoLoadText = False Then

            Me.oMyTemplate = Nothing

            Return False
        End If

        Me.lblError.Text = WADR3Text.WADText("855", "No Errors Detected")
        Me.pnlBottomMessages.BackColor = System.Drawing.SystemColors.Window
        Me.lblError.BackColor = System.Drawing.SystemColors.Window

        Me.BringToFront()

        Return True

    End Function

    ''' <summary>
    ''' Full conversion: parse, optional diff confirmation, then load into aTemplate. Without a
    ''' control, problems are reported in message boxes. With a control, they go to its label and
    ''' error list, and on success the editor shows the template's indented XML. A
    ''' MyXMLParseExeception thrown by the final load is not caught here and reaches the caller.
    ''' </summary>
    Public Shared Function JSPDocToTemplate(ByVal iText As String, ByRef aTemplate As BExXMLDoc, Optional ByVal ictlEVRTF As WADctlConversionEditViewRTF = Nothing) As Boolean
        Dim ParsedStringText As String
        Dim TracDir As String = common.BExFileServices.GetUniqueTraceDir("RTFEdit")
        Dim iErr As BISPParseMain.ParseResults

        Try

            If ictlEVRTF Is Nothing Then
                iErr = ParseAndAnalyse(aTemplate, iText, ParsedStringText, Nothing, Nothing)
            Else
                iErr = ParseAndAnalyse(aTemplate, iText, ParsedStringText, ictlEVRTF.ctlConvParseErrors, Nothing)
            End If

        Catch excp As MyXMLParseExeception
            If ictlEVRTF Is Nothing Then
                ' With a control the failure is silent here; the exception is not rethrown, so the
                ' caller only sees False.
                Message.MsgBox("Your template needs manual assitance with the conversion ", MsgBoxStyle.OkOnly, Nothing)
            End If

            Return False
        End Try


        ' Only Error stops the conversion; a Warning result goes on to the template load.
        If iErr = BISPParseMain.ParseResults.Error Then

            If ictlEVRTF Is Nothing = False Then
                ictlEVRTF.lblError.Text = WADR3Text.WADText("759", "Please fix parsing errors")
                ictlEVRTF.pnlBottomMessages.BackColor = Color.Coral
                ictlEVRTF.lblError.BackColor = Color.Coral
                Return False
            Else
                Message.MsgBox("Your template could not be directly converted and needs manual intervention, please use Menu Detailed (CTRL-D) for detailed analysis ", MsgBoxStyle.OkOnly, Nothing)
                Return False
            End If


        End If

        ' Cancelling the diff aborts before aTemplate is touched.
        If ictlEVRTF IsNot Nothing AndAlso ictlEVRTF.chkDiffFirst.Checked Then
            Dim dlg As New WADdlgConversionDiff
            dlg.sEdit = ictlEVRTF.ocxRTFHTML.Text
            dlg.sParse = ParsedStringText
            dlg.sOrig = ictlEVRTF.oStringOrig
            If WADDialogStarter.ShowDialog(dlg, ictlEVRTF, Nothing, Nothing) <> DialogResult.OK Then
                Return False
            End If
        End If

        If LoadTemplateFromParsedString(aTemplate, ParsedStringText, TracDir) Then

            If ictlEVRTF IsNot Nothing Then
                ictlEVRTF.mRaisedByMe = True
            End If

            If ictlEVRTF IsNot Nothing Then
                ictlEVRTF.mRaisedByMe = False
                ictlEVRTF.lblError.Text = WADR3Text.WADText("855", "No Errors Detected")
                ictlEVRTF.pnlBottomMessages.BackColor = System.Drawing.SystemColors.Window
                ictlEVRTF.lblError.BackColor = System.Drawing.SystemColors.Window

                ' SetRTF replaces the editor text and restarts the check timer, so the new XML is
                ' validated again.
                ictlEVRTF.SetRTF(aTemplate.ToIndentString)

            End If
            Return True

        End If
    End Function

    ''' <summary>
    ''' First half of a batch conversion: it parses only and returns the parsed text through
    ''' iParsedString unless the result is Error. Without a control, errors come back in eXMLErrDoc;
    ''' with one, they go to its list and eXMLErrDoc is not set.
    ''' </summary>
    Public Shared Function JSPDocToTemplate1(ByVal iText As String, ByRef iParsedString As String, ByRef eXMLErrDoc As BExXMLDoc, Optional ByVal ictlEVRTF As WADctlConversionEditViewRTF = Nothing) As Boolean
        Dim ParsedStringText As String
        Dim TracDir As String = common.BExFileServices.GetUniqueTraceDir("RTFEdit")
        Dim iErr As BISPParseMain.ParseResults

        Try

            If ictlEVRTF Is Nothing Then

                iErr = ParseAndAnalyse(Nothing, iText, ParsedStringText, Nothing, eXMLErrDoc)

            Else
                iErr = ParseAndAnalyse(Nothing, iText, ParsedStringText, ictlEVRTF.ctlConvParseErrors, Nothing)

            End If
        Catch excp As MyXMLParseExeception
            ' The message box is suppressed while TrcBatch.TraceError is on.
            If (BExTrace.TrcBatch.TraceError = False) Then
                Message.MsgBox("Your template could not be converted, please use Menu Detailed (CTRL-D) for detailed analysis ", MsgBoxStyle.OkOnly, Nothing)
            End If
            Return False
        End Try

        If iErr = BISPParseMain.ParseResults.Error Then

            Return False

        Else
            iParsedString = ParsedStringText
            Return True
        End If

    End Function

    ''' <summary>
    ''' Second half of the batch conversion; iFoldername receives xmlloadexception.txt if the load
    ''' fails, and the failure arrives as a MyXMLParseExeception.
    ''' </summary>
    Public Shared Function JSPDocToTemplate2(ByVal iParsedStringText As String, ByRef aTemplate As BExXMLDoc, ByVal iFoldername As String) As Boolean

        If LoadTemplateFromParsedString(aTemplate, iParsedStringText, iFoldername) Then
            Return True
        Else

            Return False

        End If
    End Function

    ''' <summary>
    ''' Either returns True or throws. The string is first loaded into a scratch document, so
    ''' aTemplate is only loaded once the text is known to parse. An XmlException is wrapped in
    ''' MyXMLParseExeception carrying the text, and other exceptions propagate unchanged.
    ''' </summary>
    Private Shared Function LoadTemplateFromParsedString(ByRef aTemplate As BExXMLDoc, ByVal iParsedSTring As String, ByVal foldername As String) As Boolean

        Dim xdTrial As New BExXMLDoc

        Try
            xdTrial.LoadXml(iParsedSTring)      'Trial
            Log.Push("$ctlEditViewRTF.vb:LoadTemplateFromParsedString:363$ Parsing of RTFEditResult successfull")
            aTemplate.LoadXml(iParsedSTring)
            Return True
        Catch ex1 As XmlException        'vorher 29.06.2005 #MEM xmlfehler abgefangen
            Log.Push("$ctlEditViewRTF.vb:LoadTemplateFromParsedString:368$  XMLLoad of RTFEditResult Failed")

            Log.Debug.Exception("Error:", ex1)
            ' DoLoadText passes Nothing, so the file name is then used without a folder prefix.
            common.BExFileServices.StringToFile(foldername + "xmlloadexception.txt", ex1.Message)
            If BExTrace.TrcApp.TraceVerbose Then
                Call BExTrace.Write("--------------------------" + vbLf)
                Call BExTrace.WriteLineNumber(iParsedSTring, TraceLevel.Info)
                Call BExTrace.Write("--------------------------" + vbLf)
                Call BExTrace.Write("STring is: >>" + vbLf)
                Call BExTrace.Write(iParsedSTring + vbLf + "<< Parsed STring" + vbLf)
            End If

            Throw New MyXMLParseExeception(iParsedSTring, "ParseEx2", ex1)

        End Try

    End Function

    ''' <summary>
    ''' Also re-enables the revert, test and convert buttons, and restarts mTimer so the new text is
    ''' checked.
    ''' </summary>
    Friend Sub SetRTF(ByVal istr As String)


        Me.ocxRTFHTML.Text = istr
        Me.btnRevertEdits.Enabled = True
        Me.btnXMLTest.Enabled = True
        Me.btnExec.Enabled = True
        mTimer.Stop()
        mTimer.Start()

    End Sub

    ''' <summary>
    ''' Shares TextChanged with ocxRTFHtml_Change below: this handler enables the buttons and
    ''' restarts the check timer, while the other clears the status.
    ''' </summary>
    Private Sub ocxRTFEdit_TextChanged(ByVal e As System.Object, ByVal args As System.EventArgs) Handles ocxRTFHTML.TextChanged
        Me.btnExec.Enabled = True
        Me.btnRevertEdits.Enabled = True
        mTimer.Stop()
        mTimer.Start()
    End Sub


    Private Sub ocxRTFEdit_DoubleClick(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles ocxRTFHTML.DoubleClick

        Me.RTFEditVerify()

    End Sub

    Public Sub btnCheckEdits_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Me.RTFEditVerify()
    End Sub

	''' <summary>
	''' KeyData \ &amp;H10000 keeps only the modifier bits of the Keys value; for example,
	''' Ctrl+Shift gives &amp;H30000 \ &amp;H10000 = 3.
	''' </summary>
	Private Sub ctlRTFEdit_KeyDown(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown

		Dim KeyCode As Integer = eventArgs.KeyCode
		Dim Shift As Integer = eventArgs.KeyData \ &H10000

		If wadconst.GlobalConst.KeyShortCuts.cHelpGlobal.isKey(eventArgs) Then
		End If
	End Sub

	''' <summary>
	''' Any edit clears the status message and colors, since an earlier verdict no longer applies to
	''' the changed text.
	''' </summary>
	Private Sub ocxRTFHtml_Change(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles ocxRTFHTML.TextChanged

		Me.btnRevertEdits.Enabled = True
		Me.btnRevertEdits.Enabled = True

		Me.lblError.Text = ""
		Me.pnlBottomMessages.BackColor = System.Drawing.SystemColors.Window
		Me.lblError.BackColor = System.Drawing.SystemColors.Window

	End Sub


	''' <summary>
	''' Moves the caret to the error chosen in the error list. The "no text yet" placeholder is
	''' replaced by a localized row/column message, which is also shown in the status bar. If the
	''' row and column give no usable index, the tag named by the error's key is located instead.
	''' </summary>
	Private Sub ctlConvParseErrors_GotoLine(ByVal Args As PageObjects.WebTemplate.GotoLineEventArgs) Handles ctlConvParseErrors.GotoLine

        Dim cPos As Integer

		If Args.str = "no text yet" Then
			Args.str = WADR3Text.WADText("353", "Error in Line &1 Column &2", Args.Row.ToString, Args.Col.ToString)
		End If

		If Args.str <> String.Empty Then
			com.sap.bi.et.common.BExSB.BExSBMgr.SetStatusBarWAD(BExSB.BExSBMsg.EnumBEXSBState.convert3, Args.str, BExSB.BExSBMsg.EnumBEXSBFocusBehaviour.focuscontrol_flexible)
		End If

		cPos = CalcIndexFromLinePos(Me.ocxRTFHTML.Text, Args.Row, Args.Col)

		' An index at the very end is treated like a failed lookup, because a position past the
		' last line resolves to the text length.
		If cPos < 0 OrElse cPos = Me.ocxRTFHTML.Text.Length Then
            wadrtfservices.WADTagLocator.PositionCursorOnTag(Args.Key.KeyString, Me.ocxRTFHTML)
            ' Keeps the selection visible even when focus moves back to the error list.
            Me.ocxRTFHTML.HideSelection = False
            Me.ocxRTFHTML.Focus()

            Exit Sub


        Else
            Me.ocxRTFHTML.HideSelection = False
            Me.ocxRTFHTML.Focus()

        End If


		Args.CPos = cPos

		Me.ocxRTFHTML.Select(Args.CPos, 0)

		Me.ocxRTFHTML.ScrollToCaret()

		Me.lblError.Text = Args.str

		Me.pnlBottomMessages.BackColor = Color.Coral
		Me.lblError.BackColor = Color.Coral

	End Sub

	''' <summary>
	''' Instance variant of ParseAndAnalyse: it uses the template's Name as the parser template
	''' name, stores iTemplate in oMyTemplate and always sends the errors to this control's list.
	''' Its verbose trial load throws without dumping the text.
	''' </summary>
	Public Function ParseAndAnalyseXX(ByVal iTemplate As BExXMLDoc, _
									   ByVal iInputForParser As String, _
										ByRef oParsedString As String) As BISPParseMain.ParseResults

        Dim xdoErrors As New BExXMLDoc
        Dim oParseResultString As String = ""

        Me.oMyTemplate = iTemplate
        Dim TracDir As String = common.BExFileServices.GetUniqueTraceDir("RTFEdit")


        If BExTrace.TrcApp.TraceVerbose Then
            common.BExFileServices.StringToFile(TracDir + "inputHTML.html", iInputForParser)
        End If

        Dim iParseresult As BISPParseMain.ParseResults
        iParseresult = CType(ParseItRTF(iTemplate.Name, iInputForParser, oParseResultString, xdoErrors), BISPParseMain.ParseResults)

        If BExTrace.TrcApp.TraceVerbose Then
            xdoErrors.ToFile(TracDir + "Errors.xml", True)
        End If

        Me.ctlConvParseErrors.SetErrors(xdoErrors)

        oParsedString = ""
        If iParseresult <= BISPParseMain.ParseResults.Warning Then


            oParsedString = oParseResultString

            If BExTrace.TrcApp.TraceVerbose Then
                common.BExFileServices.StringToFile(TracDir + "output.xhtml", oParsedString)
            End If

            If BExTrace.TrcApp.TraceVerbose Then
                Dim xdoTest As New BExXMLDoc
                Try
                    xdoTest.LoadXml(oParsedString)
                    Log.Push("$ctlParseErrors.vb:ParseAndAnalyse:233$ Trial Parsing of RTFEditResult successfull")
                Catch ex1 As XmlException        'vorher 29.06.2005 xmlfehler abgefangen
                    Log.Push("$ctlParseErrors.vb:ParseAndAnalyse:235$ Parsing String Failed")

                    Log.Debug.Exception("$Error loading parsed string:", ex1)

                    Throw New MyXMLParseExeception(oParsedString, "ParseEx1", ex1)

                End Try
            End If


        End If

        Me.BringToFront()


        Return iParseresult


    End Function

	''' <summary>
	''' On a failed XML load, shows the inner message in a bisque label with a tooltip and places
	''' the caret at the reported line and position. Refresh and DoEvents repaint the editor before
	''' the modal box appears, and the caret is placed again after the box closes, because the box
	''' takes focus. The box's result is not used.
	''' </summary>
	Public Sub btnExec_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnExec.Click


        Try

            RTFParseToUpdatedTemplate()

        Catch ex1 As MyXMLParseExeception

            ' InnerException is the XmlException given to the constructor, and the only
            ' constructor passes it on to the base Exception.
            Me.lblError.Text = ex1.InnerException.Message


            Me.pnlBottomMessages.BackColor = Color.Bisque
            Me.lblError.BackColor = Color.Bisque
            Me.ToolTip1.SetToolTip(Me.lblError, Me.lblError.Text)


            Me.MoveToLinePos(ex1.Line, ex1.pos)

            Me.ocxRTFHTML.Refresh()
            System.Windows.Forms.Application.DoEvents()

            Message.MsgBox(" XML Parsing Failed, you may now manually fix the error" + vbCrLf + " Error message: " + ex1.InnerException.Message + "]" + vbCrLf + "  " + vbCrLf, MsgBoxStyle.OkCancel + MsgBoxStyle.DefaultButton2, "Error Report? ")


            Me.MoveToLinePos(ex1.Line, ex1.pos)

        End Try

    End Sub

	Public Sub btnRevertEdits_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRevertEdits.Click

		Me.SetRTF(TextIn)

	End Sub

	Private Sub btnCheckDiff_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCheckDiff.Click
		Me.RTFEditVerify()

	End Sub

	''' <summary>
	''' Always the live editor text, edited or not.
	''' </summary>
	Public ReadOnly Property TextOut() As String
		Get
			Return Me.ocxRTFHTML.Text
		End Get
	End Property

	Public Event IsOK As IsOKEventHandler

	''' <summary>
	''' One-shot check: the timer is stopped first, then IsOK reports whether the raw editor text
	''' loads as XML. The parser is not involved, and any exception counts as failure.
	''' </summary>
	Private Sub mTimer_Elapsed(ByVal sender As System.Object, ByVal e As System.Timers.ElapsedEventArgs) Handles mTimer.Elapsed
		mTimer.Stop()
		Dim s As String = Me.ocxRTFHTML.Text

		Try

			Dim xdTrial As New BExXMLDoc

			xdTrial.LoadXml(s)      'Trial

			RaiseEvent IsOK(True)

		Catch ex As Exception

			RaiseEvent IsOK(False)

		End Try

	End Sub

	''' <summary>
	''' The parser conversion runs only after the raw editor text has loaded as XML.
	''' </summary>
	Public Sub btnXMLTest_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnXMLTest.Click
		If Not DoLoadText() Then Exit Sub
		RTFParseToUpdatedTemplate()

	End Sub

    ''' <summary>
    ''' Loads the raw editor text into oMyTemplate. On failure it shows the XML message, moves the
    ''' caret to the reported spot and raises IsOK(False).
    ''' </summary>
    Private Function DoLoadText() As Boolean
        Try
            If LoadTemplateFromParsedString(Me.oMyTemplate, Me.ocxRTFHTML.Text, Nothing) Then
                RaiseEvent IsOK(True)
                Return True
            End If

        Catch ex1 As MyXMLParseExeception

            Me.lblError.Text = ex1.InnerException.Message

            Me.pnlBottomMessages.BackColor = Color.Bisque
            Me.lblError.BackColor = Color.Bisque
            Me.ToolTip1.SetToolTip(Me.lblError, Me.lblError.Text)

            Me.MoveToLinePos(ex1.Line, ex1.pos)
            Me.ocxRTFHTML.Refresh()
            System.Windows.Forms.Application.DoEvents()

            RaiseEvent IsOK(False)
            Return False

        End Try
    End Function

    ''' <summary>
    ''' Forwards the caret index and the current text; the row/column work is deferred to mTimerRC.
    ''' </summary>
    Private Sub ocxRTFHTML_SelectionChanged(ByVal isender As System.Object, ByVal e As System.EventArgs) Handles ocxRTFHTML.SelectionChanged

        SetPos(Me.ocxRTFHTML.SelectionStart, CType(isender, System.Windows.Forms.RichTextBox).Text)

    End Sub


    ''' <summary>
    ''' Stores the latest caret state under a lock on mTimerRC and restarts that timer, so a burst
    ''' of caret moves leads to a single display update.
    ''' </summary>
    Friend Sub SetPos(ByVal iPos As Integer, ByVal iText As String)
        SyncLock (mTimerRC)
            Me.mAbsPos = iPos
            Me.mText = iText
            mTimerRC.Stop()
            mTimerRC.Start()

        End SyncLock
    End Sub
    Private mAbsPos As Integer
    Private mText As String

	Private mColPos As Integer
	Private mLineNum As Integer

    ''' <summary>
    ''' Takes a snapshot of the text and position under the same lock, then converts them outside
    ''' it. The display ends up showing retRow + 1 and retCol, because SetPanelText adds 1 back to
    ''' mColPos.
    ''' </summary>
    Private Sub mTimerRC_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mTimerRC.Tick


        Dim th As String
        Dim pos As Integer
        SyncLock (mTimerRC)
            Me.mTimerRC.Stop()

            th = mText
            pos = mAbsPos

        End SyncLock
        Dim retRow As Integer
        Dim retCol As Integer
        If (BExTextServices.Index2LinePos(th, pos, retRow, retCol)) Then
            Me.mColPos = retCol - 1
            Me.mLineNum = retRow + 1
            Dim mtxtsettertextmethod As New SetTheText(AddressOf Me.SetPanelText)

            Try
                ' Invoke runs SetPanelText on the control's thread; the InvalidOperationException
                ' that Invoke throws when it cannot marshal, such as when there is no window
                ' handle, is ignored.
                Me.Invoke(mtxtsettertextmethod)
            Catch iv As System.InvalidOperationException
            End Try

        End If


    End Sub
    ''' <summary>
    ''' Accepted only when both placeholders are present; any other value falls back to the fixed
    ''' English mask.
    ''' </summary>
    Public WriteOnly Property Mask() As String
        Set(ByVal Value As String)
            If Value.IndexOf("&1") >= 0 AndAlso Value.IndexOf("&2") >= 0 Then


                mMask = Value
            Else
                mMask = "Ln &1 Col &2"
            End If
        End Set
    End Property

    ''' <summary>
    ''' Starts as the localized mask; the Mask setter can replace it.
    ''' </summary>
    Private mMask As String = WADR3Text.WADText("766", "Ln &1 Col &2")


    ''' <summary>
    ''' Example: mask "Ln &amp;1 Col &amp;2", mLineNum 3 and mColPos 4 give "Ln 3 Col 5".
    ''' </summary>
    Private Sub SetPanelText()

        Me.txtRowColumn.Text = mMask.Replace("&1", Me.mLineNum.ToString).Replace("&2", (Me.mColPos + 1).ToString)
    End Sub

    ''' <summary>
    ''' Keeps the selection visible after the control loses focus.
    ''' </summary>
    Private Sub WADConversionEditViewRTF_Leave(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Leave

        Me.ocxRTFHTML.HideSelection = False

    End Sub


    Public Class MyXMLParseExeception
        ' Mit Zeilen- und Spaltennummer

        Inherits System.Exception

        ''' <summary>
        ''' Same value as the base Message, kept as a field.
        ''' </summary>
        Public Msg As String


        Sub New(ByVal iXMLText As String, ByVal IMsg As String, ByVal iEx As XmlException)
            MyBase.New(IMsg, iEx)
            Me.TheText = iXMLText
            Me.Msg = IMsg

            If Not iEx Is Nothing Then
                ' „Line 1, position 1256“

                Dim Pos As Regex = New Regex("Line\s*(\d+),\s*position\s*(\d+)", RegexOptions.IgnoreCase)
                Dim m As Match = Pos.Match(iEx.Message)

                If m.Success Then
                    Me.mLine = Integer.Parse(m.Groups(1).Value)
                    Me.mPos = Integer.Parse(m.Groups(2).Value)
                End If
            End If
        End Sub
        Private mPos As Integer = -1

        Public Property pos() As Integer
            Get
                Return Me.mPos
            End Get
            Set(ByVal Value As Integer)
                Me.mPos = Value
            End Set
        End Property

        Private mLine As Integer = -1

        Public Property Line() As Integer
            Get
                Return Me.mLine
            End Get
            Set(ByVal Value As Integer)
                Me.mLine = Value
            End Set
        End Property

        ''' <summary>
        ''' The complete string whose load failed, so handlers can relate Line and pos to it.
        ''' </summary>
        Public TheText As String

    End Class

End Class
