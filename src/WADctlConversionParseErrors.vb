' Shows a template's parse errors in an embedded browser and turns changes on that page into
' GotoLine events. SetErrors renders the error XML to an HTML page and navigates the browser to
' it. Once the page has loaded, DocComplete subscribes to the change event of its exchangeupdate
' element. OnHTMLUpdate then reads the page's exchangevalue and exchangestr fields and raises
' GotoLine with them. TemplateChanged navigates to a blank page, so the previous template's errors
' are no longer shown.
Imports com.sap.bi.et.common
Imports com.sap.bi.et.common.appl
Imports com.sap.bi.et.common.BExXMLServices
Imports com.sap.bi.et.wad.wadconst
Imports com.sap.bi.et.wad.pageobjects
Imports mshtml

#Region "Imports"
#End Region

Public Class WADctlConversionParseErrors
    Inherits com.sap.bi.et.wad.ui.Forms.UserControl


#Region "Member"
    Friend Enum EPropType
        eptNone
        eptItemTag
        eptTemplate
    End Enum

#End Region

#Region "Construction and Destruction"
    Public Sub New()
        MyBase.New()
        Me.InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

#End Region

#Region "Events"
    Public Sub TemplateChanged(ByVal iTemplate As com.sap.bi.et.wad.wadconst.IWebTemplate)
        Log.Push("$Errors Pane Template Changed")
        BExBrowserInplace1.Navigate("about:blank", False)
    End Sub

    Private WithEvents mInp As HTMLInputElement
    Private WithEvents mInp2 As HTMLInputElementClass
    Private WithEvents mInp3 As HTMLInputTextElementEvents2_Event
    Private WithEvents mInpEl As HTMLInputElement
    Private mInpHandler As HTMLInputTextElementEvents2_onchangeEventHandler
    Private WithEvents mdoc As HTMLDocument
    Private WithEvents mdocev As HTMLDocumentEvents2_Event
    Private WithEvents mHTMLInputTextElement_exchangeupdate As HTMLInputTextElementEvents2_Event
    Public HTMLValue As String

    ''' <summary>
    ''' Runs on the onchange event of the exchangeupdate element that DocComplete subscribed to. The
    ''' document is read from the browser again on each call instead of being kept from DocComplete.
    ''' </summary>
    Private Function OnHTMLUpdate(ByVal e As IHTMLEventObj) As Boolean Handles mHTMLInputTextElement_exchangeupdate.onchange
        Dim ueberspringen As Boolean

        mdoc = CType(BExBrowserInplace1.Document, HTMLDocument)
        ueberspringen = False
        If Not mdoc Is Nothing Then
            Dim exchangestr As String
            Dim exchangevalue As String

            Try
                exchangevalue = CStr(mdoc.all.item("exchangevalue", Type.Missing).value)
                exchangestr = CStr(mdoc.all.item("exchangestr", Type.Missing).value)

                ' ueberspringen becomes True only after both fields have been read. If either
                ' lookup throws, no event is raised and the page's own handling goes on.
                e.cancelBubble = True
                e.returnValue = False
                ueberspringen = True

            Catch ex As Exception
                Log.Debug.Exception("parsing", ex)
            End Try


            If ueberspringen Then
                ' Both strings are always assigned by the time this runs, because ueberspringen is
                ' True only after both reads succeed.
                RaiseEvent GotoLine(New WebTemplate.GotoLineEventArgs(Me, Nothing, exchangevalue, exchangestr))
            End If
        End If
        ' False, like returnValue above, stops the page's own handling; True lets it go on.
        Return Not ueberspringen

    End Function

    Public Event GotoLine( _
                          ByVal iArgs As WebTemplate.GotoLineEventArgs)


    Private Sub DocComplete(ByVal sender As Object, ByVal e As AxSHDocVw.DWebBrowserEvents2_DocumentCompleteEvent) Handles BExBrowserInplace1.DocumentComplete
        Dim mdocIf As Object
        mdocIf = BExBrowserInplace1.Document
        ' Assigning the WithEvents field moves the onchange subscription to the element of the
        ' page that has just loaded, and drops the subscription to the element of the previous
        ' page.
        mHTMLInputTextElement_exchangeupdate = CType(mdocIf.all.item("exchangeupdate"), HTMLInputTextElementEvents2_Event)
    End Sub

    Public Sub SetErrors(ByVal ixdoErrors As BExXMLDoc)
        Try
            ixdoErrors.AssureCached()
            'transform it into a form that is suitable for viewing
            Dim ldErrors As BExXMLDoc
            ldErrors = ixdoErrors.TransformByRule(rules.HTMLParse2Perrors, Nothing)

            ldErrors.AssureCached()
            ' The second transform runs on an empty TEMPLATEERRORS root. The parsed errors reach
            ' it only through the FILENAME parameter, which carries the URN of the first
            ' transform's result.
            Dim lTemplateFileName As String = ldErrors.URN
            Dim strErrorSourceFile As String = String.Empty
            Dim lArgs As New BExXSLTArgumentList()
            Dim lxdocT4E As New BExXMLDoc
            lxdocT4E.LoadXml("<BE:TEMPLATEERRORS xmlns:BE=""http://xml.sap.com/2005/01/bi/wad/bisp"" />")
            lArgs.AddParam("FILENAME", lTemplateFileName)
            If Not strErrorSourceFile = String.Empty Then
                lArgs.AddParam("FILENAMEVERRORS", strErrorSourceFile)
            End If
            lArgs.AddParam("MIMEPATH", WADDirectories.WADMDLANGMIME_FN)
            lArgs.AddFileParam("RSWADMD", Resources.MDFile)
            lArgs.AddFileParam("RSWADTAGLIST", Resources.TagListFile.TagListFileLocation)
            Dim lxdocError As BExXMLDoc = lxdocT4E.TransformByRule(rules.Template2Errors.ParseErrors2Errors, lArgs)

            Dim strErrorsDisplayURL As String = lxdocError.AsLocalURL(lxdocError.URN)
            BExBrowserInplace1.Navigate(strErrorsDisplayURL, False)

        Catch e As BExXMLServiceException
            Log.Debug.Exception("$ctlEditViewHTML.vb:ParseHTMLEdit:577$ Parsing StringFailed:", e)

            Dim strTraceDir As String = BExFileServices.GetUniqueTraceDir("ctlConverstionSetErrors")
            BExFileServices.StringToFile(strTraceDir & "SetErrorsExceptionText.txt", e.Message)
            If Not ixdoErrors Is Nothing Then ixdoErrors.ToFile(strTraceDir & "Errors.xml", True)
            Log.Debug.Exception("$ctlParseErrors.vb:ParseAndAnalyse:213$ NavFail", e)
            Log.Trace.Exception(e, "$ctlParseErrors.vb:ParseAndAnalyse:213$ NavFail")
            BExBrowserInplace1.Navigate(BExXThree.ErrorURL(), False)
        End Try
    End Sub

#End Region
End Class
