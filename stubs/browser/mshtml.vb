' Stand-in for the embedded browser's page object model (the mshtml interop names): the document
' that BExHTMLBrowser.BExHTMLBrowser4.Document gives, its elements with their values, the
' collection behind "all", and the event object of an input field's onchange.

Imports System.Collections.Generic

Namespace mshtml

    ''' <summary>
    ''' The event object handed to an event handler. returnValue = False and cancelBubble = True
    ''' tell the page that the handler took care of the event.
    ''' </summary>
    Public Interface IHTMLEventObj
        Property cancelBubble As Boolean
        Property returnValue As Object
    End Interface

    ''' <summary>
    ''' The handler of an input field's onchange event; False stops the page's own handling.
    ''' </summary>
    Public Delegate Function HTMLInputTextElementEvents2_onchangeEventHandler(ByVal pEvtObj As IHTMLEventObj) As Boolean

    ''' <summary>
    ''' The events of a text input field. Visual Basic cannot declare an event whose delegate returns
    ''' a value, so onchange is declared without one: a handler written as a Function that returns
    ''' Boolean still handles it, and the page reads the handler's answer from the event object
    ''' (returnValue, cancelBubble) as the browser does.
    ''' </summary>
    Public Interface HTMLInputTextElementEvents2_Event
        Event onchange(ByVal pEvtObj As IHTMLEventObj)
    End Interface

    ''' <summary>
    ''' An input field of the page.
    ''' </summary>
    Public Interface HTMLInputElement
        Property value As String
    End Interface

    ''' <summary>
    ''' The events of the page itself. The page raises none of them in this stand-in.
    ''' </summary>
    Public Interface HTMLDocumentEvents2_Event
    End Interface

    ''' <summary>
    ''' The elements of a page. item(name) gives the element whose id or name is name (ignoring
    ''' case), or a collection of them when several have it, or Nothing; item(name, i) gives the
    ''' i-th (0-based) of them; item(i) the i-th element of the collection.
    ''' </summary>
    Public Interface IHTMLElementCollection
        Function item(Optional ByVal name As Object = Nothing, Optional ByVal index As Object = Nothing) As Object
    End Interface

    ''' <summary>
    ''' A loaded page.
    ''' </summary>
    Public Interface HTMLDocument
        ReadOnly Property all As IHTMLElementCollection
    End Interface

    ''' <summary>
    ''' An element of the page that is not an input field.
    ''' </summary>
    Public Class HTMLGenericElementClass
        Friend ReadOnly mTagName As String
        Friend ReadOnly mAttributes As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Friend mText As String = ""

        Friend Sub New(ByVal iTagName As String)
            mTagName = iTagName
        End Sub

        Friend Function GetAttribute(ByVal iName As String) As String
            Dim lValue As String = Nothing
            If mAttributes.TryGetValue(iName, lValue) Then Return lValue
            Return Nothing
        End Function

        ''' <summary>
        ''' True when the element's id or name is iName, ignoring case.
        ''' </summary>
        Friend Function IsNamed(ByVal iName As String) As Boolean
            Return String.Equals(GetAttribute("id"), iName, StringComparison.OrdinalIgnoreCase) _
                OrElse String.Equals(GetAttribute("name"), iName, StringComparison.OrdinalIgnoreCase)
        End Function
    End Class

    ''' <summary>
    ''' An input field (input, textarea or select) with the value it holds.
    ''' </summary>
    Public Class HTMLInputElementClass
        Inherits HTMLGenericElementClass
        Implements HTMLInputElement, HTMLInputTextElementEvents2_Event

        Private mValue As String = ""

        Friend Sub New(ByVal iTagName As String)
            MyBase.New(iTagName)
        End Sub

        Public Property value() As String Implements HTMLInputElement.value
            Get
                Return mValue
            End Get
            Set(ByVal iValue As String)
                If iValue Is Nothing Then iValue = ""
                mValue = iValue
            End Set
        End Property

        Public Event onchange(ByVal pEvtObj As IHTMLEventObj) Implements HTMLInputTextElementEvents2_Event.onchange

        ''' <summary>
        ''' Raises onchange with a fresh event object and returns it, so the page can read the
        ''' handlers' answer.
        ''' </summary>
        Friend Function FireOnChange() As IHTMLEventObj
            Dim lEvent As New HTMLEventObjClass
            RaiseEvent onchange(lEvent)
            Return lEvent
        End Function
    End Class

    ''' <summary>
    ''' The event object of one event.
    ''' </summary>
    Friend Class HTMLEventObjClass
        Implements IHTMLEventObj

        Private mCancelBubble As Boolean
        Private mReturnValue As Object = True

        Public Property cancelBubble() As Boolean Implements IHTMLEventObj.cancelBubble
            Get
                Return mCancelBubble
            End Get
            Set(ByVal iValue As Boolean)
                mCancelBubble = iValue
            End Set
        End Property

        Public Property returnValue() As Object Implements IHTMLEventObj.returnValue
            Get
                Return mReturnValue
            End Get
            Set(ByVal iValue As Object)
                mReturnValue = iValue
            End Set
        End Property
    End Class

    ''' <summary>
    ''' A list of elements in page order.
    ''' </summary>
    Public Class HTMLElementCollectionClass
        Implements IHTMLElementCollection

        Private ReadOnly mElements As List(Of HTMLGenericElementClass)

        Friend Sub New(ByVal iElements As List(Of HTMLGenericElementClass))
            mElements = iElements
        End Sub

        Public Function item(Optional ByVal name As Object = Nothing, Optional ByVal index As Object = Nothing) As Object Implements IHTMLElementCollection.item
            If name Is Nothing OrElse TypeOf name Is Reflection.Missing Then Return Nothing
            If Not TypeOf name Is String Then
                Return ElementAt(mElements, CInt(name))
            End If
            Dim lMatches As New List(Of HTMLGenericElementClass)
            For Each lElement As HTMLGenericElementClass In mElements
                If lElement.IsNamed(CStr(name)) Then lMatches.Add(lElement)
            Next
            If index IsNot Nothing AndAlso Not TypeOf index Is Reflection.Missing Then
                Return ElementAt(lMatches, CInt(index))
            End If
            Select Case lMatches.Count
                Case 0 : Return Nothing
                Case 1 : Return lMatches(0)
                Case Else : Return New HTMLElementCollectionClass(lMatches)
            End Select
        End Function

        Private Shared Function ElementAt(ByVal iList As List(Of HTMLGenericElementClass), ByVal iIndex As Integer) As Object
            If iIndex < 0 OrElse iIndex >= iList.Count Then Return Nothing
            Return iList(iIndex)
        End Function
    End Class

    ''' <summary>
    ''' A loaded page: its elements in page order.
    ''' </summary>
    Public Class HTMLDocumentClass
        Implements HTMLDocument, HTMLDocumentEvents2_Event

        Friend ReadOnly mElements As New List(Of HTMLGenericElementClass)

        Public ReadOnly Property all() As IHTMLElementCollection Implements HTMLDocument.all
            Get
                Return New HTMLElementCollectionClass(mElements)
            End Get
        End Property

        ''' <summary>
        ''' The first input field whose id or name is iName, or Nothing.
        ''' </summary>
        Friend Function InputNamed(ByVal iName As String) As HTMLInputElementClass
            For Each lElement As HTMLGenericElementClass In mElements
                If TypeOf lElement Is HTMLInputElementClass AndAlso lElement.IsNamed(iName) Then
                    Return CType(lElement, HTMLInputElementClass)
                End If
            Next
            Return Nothing
        End Function
    End Class

End Namespace
