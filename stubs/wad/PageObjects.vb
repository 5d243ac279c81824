' Stand-in for the host program's page objects (namespace com.sap.bi.et.wad.pageobjects):
' WebTemplate.GotoLineEventArgs with its TemplateKey, WebLibItem.RendType and
' WADsLargeData.extractLargeData.

Imports System.Xml

Namespace com.sap.bi.et.wad.pageobjects

    ''' <summary>
    ''' Identifies a tag of a template: the tag name, optionally followed by a space and the value
    ''' of the tag's name (or id) attribute, e.g. "bi:item ITEM_1".
    ''' </summary>
    Public Class TemplateKey
        Private mKeyString As String

        Public Sub New(ByVal iKeyString As String)
            If iKeyString Is Nothing Then iKeyString = ""
            mKeyString = iKeyString
        End Sub

        Public ReadOnly Property KeyString() As String
            Get
                Return mKeyString
            End Get
        End Property
    End Class

    ''' <summary>A web template of the host designer.</summary>
    Public Class WebTemplate

        ''' <summary>
        ''' Asks the editor to go to a place of the template. The place comes as the error page's
        ''' value "row;col;key" (row and column 1-based; the key is the rest, and may be empty).
        ''' </summary>
        Public Class GotoLineEventArgs
            Inherits EventArgs

            Private mRow As Integer
            Private mCol As Integer
            Private mKey As TemplateKey
            ''' <summary>The message to show; the error page's text.</summary>
            Public str As String
            ''' <summary>The character index the editor moved to.</summary>
            Public CPos As Integer

            ''' <summary>
            ''' iKey, when given, is the key; otherwise the key is read from iValue. A row or column
            ''' that is missing or not a number reads as 0.
            ''' </summary>
            Public Sub New(ByVal iSender As Object, ByVal iKey As TemplateKey, ByVal iValue As String, ByVal iStr As String)
                If iValue Is Nothing Then iValue = ""
                Dim lParts() As String = iValue.Split(New Char() {";"c}, 3)
                If lParts.Length > 0 Then Integer.TryParse(lParts(0).Trim, mRow)
                If lParts.Length > 1 Then Integer.TryParse(lParts(1).Trim, mCol)
                If iKey Is Nothing Then
                    If lParts.Length > 2 Then iKey = New TemplateKey(lParts(2)) Else iKey = New TemplateKey("")
                End If
                mKey = iKey
                str = iStr
                If str Is Nothing Then str = ""
            End Sub

            Public ReadOnly Property Row() As Integer
                Get
                    Return mRow
                End Get
            End Property

            Public ReadOnly Property Col() As Integer
                Get
                    Return mCol
                End Get
            End Property

            Public ReadOnly Property Key() As TemplateKey
                Get
                    Return mKey
                End Get
            End Property
        End Class
    End Class

    ''' <summary>An item of the web item library.</summary>
    Public NotInheritable Class WebLibItem
        Private Sub New()
        End Sub

        ''' <summary>
        ''' The rendering type of a library item's type element: its webitem attribute, else its
        ''' type attribute, upper-cased; "" when there is neither (or no element).
        ''' </summary>
        Public Shared Function RendType(ByVal iItemType As XmlElement) As String
            If iItemType Is Nothing Then Return ""
            Dim lType As String = iItemType.GetAttribute("webitem")
            If lType = String.Empty Then lType = iItemType.GetAttribute("type")
            Return lType.Trim.ToUpperInvariant
        End Function
    End Class

    ''' <summary>Large data of templates.</summary>
    Public NotInheritable Class WADsLargeData
        Private Sub New()
        End Sub

        Private Const cBI As String = "http://xml.sap.com/2005/01/bi/wad/bisp"

        ''' <summary>Values longer than this many characters count as large data.</summary>
        Public Const cLargeDataLimit As Integer = 1024

        ''' <summary>
        ''' Moves large data out of the attributes: each bi:param whose value attribute is longer
        ''' than cLargeDataLimit gets the value as the text of a bi:largedata child, and the
        ''' attribute is removed.
        ''' </summary>
        Public Shared Sub extractLargeData(ByVal iDoc As XmlDocument)
            If iDoc Is Nothing OrElse iDoc.DocumentElement Is Nothing Then Return
            Dim lLarge As New ArrayList
            For Each lParam As XmlElement In iDoc.GetElementsByTagName("param", cBI)
                If lParam.GetAttribute("value").Length > cLargeDataLimit Then lLarge.Add(lParam)
            Next
            For Each lParam As XmlElement In lLarge
                Dim lData As XmlElement = iDoc.CreateElement(If(lParam.Prefix = "", "bi", lParam.Prefix), "largedata", cBI)
                lData.AppendChild(iDoc.CreateTextNode(lParam.GetAttribute("value")))
                lParam.RemoveAttribute("value")
                lParam.PrependChild(lData)
            Next
        End Sub
    End Class

End Namespace
