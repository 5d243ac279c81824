' Stand-in for the host program's backend text pool (com.sap.bi.et.Communication.BExTextPool), which looks up
' message texts on the server. There are no server texts here, so every text is the caller's default.

Namespace com.sap.bi.et.Communication

    ''' <summary>
    ''' Message texts by message class and number.
    ''' </summary>
    Public Class BExTextPool

        ''' <summary>
        ''' Returns the text of message iKey of class iMsgClass: here always iDefault, as no server text exists
        ''' (iOption, which would ask the server for more, has no effect). iArgs (one value or an array) fills the
        ''' placeholders &amp;1, &amp;2, ... in order; with Nothing the placeholders stay for the caller to fill.
        ''' </summary>
        Public Shared Function BWMessage(ByVal iMsgClass As String, ByVal iKey As String, ByVal iDefault As String, _
                                         ByVal iOption As Boolean, ByVal iArgs As Object) As String
            Dim lStrText As String = iDefault
            If lStrText Is Nothing Then lStrText = ""
            If Not iArgs Is Nothing Then
                Dim lArgs() As Object
                If TypeOf iArgs Is Array Then
                    lArgs = New Object(CType(iArgs, Array).Length - 1) {}
                    CType(iArgs, Array).CopyTo(lArgs, 0)
                Else
                    lArgs = New Object() {iArgs}
                End If
                ' Highest number first, so that &1 does not eat the start of &10.
                For lIndex As Integer = lArgs.Length To 1 Step -1
                    lStrText = lStrText.Replace("&" & lIndex.ToString, Convert.ToString(lArgs(lIndex - 1)))
                Next
            End If
            Return lStrText
        End Function

    End Class

End Namespace
