' Stand-in for the common library's embedded web browser control (BExHTMLBrowser4). A browser is
' a renderer and is not rebuilt: this plain control loads a local page, shows its text as a list
' (an error page's entries one a line), gives the page's elements through the mshtml names, and
' does what the error page's script does when the user double-clicks an entry.

Imports System.Collections.Generic
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Xml

Namespace com.sap.bi.et.common.BExHTMLBrowser

    ''' <summary>
    ''' A browser pane. Navigate loads a page at once and raises DocumentComplete; Document gives
    ''' the loaded page as an mshtml.HTMLDocument.
    ''' </summary>
    ''' <remarks>
    ''' An error page's entry is an element carrying the attribute data-value (the place the page
    ''' hands on) and data-str (its message; the entry's text when it is missing). Picking an entry
    ''' does what the page's script does: the inputs exchangevalue and exchangestr take these
    ''' values, exchangeupdate takes the entry's id and raises onchange.
    ''' </remarks>
    Public Class BExHTMLBrowser4
        Inherits System.Windows.Forms.UserControl

        Public Event DocumentComplete As AxSHDocVw.DWebBrowserEvents2_DocumentCompleteEventHandler

        Private ReadOnly mList As New ListBox
        Private mDocument As New mshtml.HTMLDocumentClass
        Private ReadOnly mEntries As New List(Of PageEntry)

        ''' <summary>
        ''' One line of the list: its text and, for an error entry, the values the page hands on.
        ''' </summary>
        Private Class PageEntry
            Public Text As String
            Public Id As String
            Public ExchangeValue As String
            Public ExchangeStr As String

            Public Overrides Function ToString() As String
                Return Text
            End Function
        End Class

        Public Sub New()
            MyBase.New()
            mList.Dock = DockStyle.Fill
            mList.IntegralHeight = False
            mList.HorizontalScrollbar = True
            Me.Controls.Add(mList)
            AddHandler mList.DoubleClick, AddressOf OnListDoubleClick
        End Sub

        ''' <summary>
        ''' The loaded page (an mshtml.HTMLDocument); an empty page before the first load.
        ''' </summary>
        Public ReadOnly Property Document() As Object
            Get
                Return mDocument
            End Get
        End Property

        ''' <summary>
        ''' Loads iUrl (about:blank, a local file name or a file: URL), shows it and raises
        ''' DocumentComplete. A page that cannot be had shows a line telling so. iFlag is not used:
        ''' the page always opens in this pane.
        ''' </summary>
        Public Sub Navigate(ByVal iUrl As String, ByVal iFlag As Boolean)
            mDocument = New mshtml.HTMLDocumentClass
            mEntries.Clear()
            Dim lUrl As String = If(iUrl, "").Trim()
            If lUrl.Length > 0 AndAlso Not lUrl.Equals("about:blank", StringComparison.OrdinalIgnoreCase) Then
                Dim lPage As XmlDocument = LoadPage(lUrl)
                If lPage Is Nothing Then
                    mEntries.Add(New PageEntry With {.Text = "The page cannot be shown: " & lUrl})
                Else
                    ReadPage(lPage.DocumentElement)
                End If
            End If
            mList.BeginUpdate()
            mList.Items.Clear()
            For Each lEntry As PageEntry In mEntries
                mList.Items.Add(lEntry)
            Next
            mList.EndUpdate()
            RaiseEvent DocumentComplete(Me, New AxSHDocVw.DWebBrowserEvents2_DocumentCompleteEvent(Me, lUrl))
        End Sub

        ''' <summary>
        ''' What a double click on the iIndex-th line does: on an error entry, the page's inputs
        ''' exchangevalue and exchangestr take its values and exchangeupdate raises onchange.
        ''' Returns False when the line is no entry or the page lacks these inputs.
        ''' </summary>
        Public Function PickEntry(ByVal iIndex As Integer) As Boolean
            If iIndex < 0 OrElse iIndex >= mEntries.Count Then Return False
            Dim lEntry As PageEntry = mEntries(iIndex)
            If lEntry.ExchangeValue Is Nothing Then Return False
            Dim lValue As mshtml.HTMLInputElementClass = mDocument.InputNamed("exchangevalue")
            Dim lStr As mshtml.HTMLInputElementClass = mDocument.InputNamed("exchangestr")
            Dim lUpdate As mshtml.HTMLInputElementClass = mDocument.InputNamed("exchangeupdate")
            If lValue Is Nothing OrElse lStr Is Nothing OrElse lUpdate Is Nothing Then Return False
            lValue.value = lEntry.ExchangeValue
            lStr.value = lEntry.ExchangeStr
            lUpdate.value = lEntry.Id
            lUpdate.FireOnChange()
            Return True
        End Function

        Private Sub OnListDoubleClick(ByVal sender As Object, ByVal e As EventArgs)
            PickEntry(mList.SelectedIndex)
        End Sub

        ''' <summary>
        ''' Reads the page file behind iUrl, or Nothing when there is none or it cannot be read. An
        ''' HTML page that is not well-formed is first made so by the markup parser.
        ''' </summary>
        Private Shared Function LoadPage(ByVal iUrl As String) As XmlDocument
            Dim lPath As String = iUrl
            Dim lUri As Uri = Nothing
            If Uri.TryCreate(iUrl, UriKind.Absolute, lUri) Then
                If Not lUri.IsFile Then Return Nothing
                lPath = lUri.LocalPath
            End If
            If Not File.Exists(lPath) Then Return Nothing
            Dim lSettings As New XmlReaderSettings
            lSettings.DtdProcessing = DtdProcessing.Ignore
            lSettings.XmlResolver = Nothing
            Dim lDoc As New XmlDocument
            lDoc.XmlResolver = Nothing
            Try
                Using lReader As XmlReader = XmlReader.Create(lPath, lSettings)
                    lDoc.Load(lReader)
                End Using
                Return lDoc
            Catch ex As XmlException
            End Try
            Try
                Dim lConfig As New com.sap.bi.et.wad.bispparse.Config
                lConfig.xHTML = True
                lConfig.TidyMark = False
                lConfig.SAPDiscardDocTypeNodes = True
                Dim lOut As New StringWriter
                com.sap.bi.et.wad.bispparse.BISPParseMain.Main(lPath, New StringReader(File.ReadAllText(lPath)), lOut, Nothing, lConfig)
                lDoc = New XmlDocument
                lDoc.XmlResolver = Nothing
                lDoc.LoadXml(lOut.ToString())
                Return lDoc
            Catch ex As XmlException
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Fills the document's elements and the list lines from the page.
        ''' </summary>
        Private Sub ReadPage(ByVal iRoot As XmlElement)
            Dim lLine As New StringBuilder
            ReadNode(iRoot, lLine, True)
            FlushLine(lLine)
        End Sub

        Private Shared ReadOnly sBlockTags As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
            "address", "blockquote", "br", "caption", "center", "dd", "div", "dl", "dt", "fieldset", "form",
            "h1", "h2", "h3", "h4", "h5", "h6", "hr", "li", "ol", "p", "pre", "table", "tbody", "td", "th",
            "thead", "tfoot", "tr", "ul"}

        ''' <summary>
        ''' Adds the elements of iNode to the document and, when iShow, its text to the list lines.
        ''' </summary>
        Private Sub ReadNode(ByVal iNode As XmlNode, ByVal iLine As StringBuilder, ByVal iShow As Boolean)
            Select Case iNode.NodeType
                Case XmlNodeType.Text, XmlNodeType.CDATA, XmlNodeType.Whitespace, XmlNodeType.SignificantWhitespace
                    If iShow Then iLine.Append(iNode.Value)
                Case XmlNodeType.Element
                    Dim lName As String = iNode.LocalName.ToLowerInvariant()
                    Dim lIsInput As Boolean = (lName = "input" OrElse lName = "textarea" OrElse lName = "select")
                    Dim lElement As mshtml.HTMLGenericElementClass
                    If lIsInput Then
                        lElement = New mshtml.HTMLInputElementClass(lName)
                    Else
                        lElement = New mshtml.HTMLGenericElementClass(lName)
                    End If
                    For Each lAttr As XmlAttribute In iNode.Attributes
                        lElement.mAttributes(lAttr.LocalName) = lAttr.Value
                    Next
                    lElement.mText = iNode.InnerText
                    If lIsInput Then
                        CType(lElement, mshtml.HTMLInputElementClass).value = If(lName = "textarea", iNode.InnerText, lElement.GetAttribute("value"))
                    End If
                    mDocument.mElements.Add(lElement)

                    Dim lShow As Boolean = iShow AndAlso Not lIsInput AndAlso lName <> "script" AndAlso lName <> "style" AndAlso lName <> "head"
                    If lShow AndAlso lElement.GetAttribute("data-value") IsNot Nothing Then
                        ' An error entry: a line of its own that carries the values the page hands on.
                        FlushLine(iLine)
                        Dim lText As String = CollapseSpace(iNode.InnerText)
                        Dim lStr As String = lElement.GetAttribute("data-str")
                        If lStr Is Nothing Then lStr = lText
                        If lText.Length = 0 Then lText = lStr
                        mEntries.Add(New PageEntry With {.Text = lText, .Id = lElement.GetAttribute("id"), .ExchangeValue = lElement.GetAttribute("data-value"), .ExchangeStr = lStr})
                        lShow = False
                    End If
                    Dim lBlock As Boolean = lShow AndAlso sBlockTags.Contains(lName)
                    If lBlock Then FlushLine(iLine)
                    For Each lChild As XmlNode In iNode.ChildNodes
                        ReadNode(lChild, iLine, lShow)
                    Next
                    If lBlock Then FlushLine(iLine)
            End Select
        End Sub

        Private Sub FlushLine(ByVal iLine As StringBuilder)
            Dim lText As String = CollapseSpace(iLine.ToString())
            iLine.Length = 0
            If lText.Length > 0 Then mEntries.Add(New PageEntry With {.Text = lText})
        End Sub

        Private Shared Function CollapseSpace(ByVal iText As String) As String
            Return Regex.Replace(If(iText, ""), "\s+", " ").Trim()
        End Function

    End Class

End Namespace
