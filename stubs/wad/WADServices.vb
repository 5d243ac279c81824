' Stand-in for the host program's services (namespace com.sap.bi.et.wad.WADServices):
' WADsBIXDoc.GetOrCreateMatchingParamNode and WADRFCMessageDisplay (server call results).

Imports System.Xml

Namespace com.sap.bi.et.wad.WADServices

    ''' <summary>Services on template (bi:) documents.</summary>
    Public NotInheritable Class WADsBIXDoc
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Returns the bi:param child of iParent that matches iParam: same name, and the same index
        ''' attribute (or none on both). With none found and iCreate set, iParam is added below
        ''' iParent (imported into its document, or cloned if it already has a parent) and the
        ''' added node is returned; with iCreate not set, Nothing.
        ''' </summary>
        Public Shared Function GetOrCreateMatchingParamNode(ByVal iParent As XmlElement, ByVal iParam As XmlElement, ByVal iCreate As Boolean) As XmlElement
            If iParent Is Nothing OrElse iParam Is Nothing Then Return Nothing
            Dim lName As String = iParam.GetAttribute("name")
            Dim lIndex As String = iParam.GetAttribute("index")
            For Each lChild As XmlNode In iParent.ChildNodes
                Dim lElem As XmlElement = TryCast(lChild, XmlElement)
                If lElem IsNot Nothing AndAlso lElem.LocalName = iParam.LocalName AndAlso lElem.NamespaceURI = iParam.NamespaceURI _
                   AndAlso lElem.GetAttribute("name") = lName AndAlso lElem.GetAttribute("index") = lIndex Then
                    Return lElem
                End If
            Next
            If Not iCreate Then Return Nothing
            Dim lNew As XmlElement
            If iParam.OwnerDocument IsNot iParent.OwnerDocument Then
                lNew = CType(iParent.OwnerDocument.ImportNode(iParam, True), XmlElement)
            ElseIf iParam.ParentNode IsNot Nothing Then
                lNew = CType(iParam.CloneNode(True), XmlElement)
            Else
                lNew = iParam
            End If
            iParent.AppendChild(lNew)
            Return lNew
        End Function
    End Class

    ''' <summary>Shows (here: traces) the outcome of server calls.</summary>
    Public NotInheritable Class WADRFCMessageDisplay
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Traces the server's messages (each entry of iMsgs, if it is a list, else iMsgs itself),
        ''' the message text and the return code of function iFunction; as errors when the code
        ''' is not 0.
        ''' </summary>
        Public Shared Sub processRFCResult(ByVal iMsgs As Object, ByVal iRetCode As Integer, ByVal iMsg As String, ByVal iFunction As String)
            Dim lHead As String = iFunction & " returned " & iRetCode.ToString
            If Not String.IsNullOrEmpty(iMsg) Then lHead &= ": " & iMsg
            Write(iRetCode, lHead)
            Dim lList As IEnumerable = TryCast(iMsgs, IEnumerable)
            If lList IsNot Nothing AndAlso Not TypeOf iMsgs Is String Then
                For Each lEntry As Object In lList
                    If lEntry IsNot Nothing Then Write(iRetCode, iFunction & ": " & lEntry.ToString)
                Next
            End If
        End Sub

        ''' <summary>
        ''' Traces an exception from calling iFunction and returns the return code: iRetCode if it
        ''' already tells of an error, else 8.
        ''' </summary>
        Public Shared Function ProcessRFCException(ByVal iEx As Exception, ByVal iRetCode As Integer, ByVal iFunction As String) As Integer
            Dim lCode As Integer = iRetCode
            If lCode = 0 Then lCode = 8
            Dim lText As String = iFunction & " failed"
            If iEx IsNot Nothing Then lText &= ": " & iEx.GetType.Name & ": " & iEx.Message
            Write(lCode, lText & " (code " & lCode.ToString & ")")
            Return lCode
        End Function

        Private Shared Sub Write(ByVal iRetCode As Integer, ByVal iText As String)
            If iRetCode = 0 Then
                Trace.TraceInformation(iText)
            Else
                Trace.TraceError(iText)
            End If
        End Sub
    End Class

End Namespace
