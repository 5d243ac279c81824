' Stand-in for the host program's backend server function group RSWAD (com.sap.bi.et.Communication.RSWAD): the
' proxy of RSWAD_WEBPUB_CALL_SERVICE. The local repository offers no web publishing service, so the call answers
' as a server without that service does.

Namespace com.sap.bi.et.Communication.RSWAD

    ''' <summary>
    ''' Proxy of the function group RSWAD.
    ''' </summary>
    Public Class RSWADProxy

        ''' <summary>State returned when the service or the connection is missing.</summary>
        Friend Const StateServiceMissing As Integer = 1

        ''' <summary>
        ''' Calls the web publishing service for StartAction with the document DocByB64. There is no such service
        ''' here: State is non-zero, ReturnStatus "E", the three message parameters and Msgs carry the reason, and
        ''' no document comes back (XmpOut and DocName empty).
        ''' </summary>
        Public Sub RSWAD_WEBPUB_CALL_SERVICE(ByRef StartAction As String, ByRef ReturnStatus As String, _
                                             ByRef Mesg As String, ByRef ReturnCode As String, _
                                             ByRef DocByB64 As String, ByRef Msg As String, _
                                             ByRef Parametered As String, ByRef DocName As String, _
                                             ByRef XmpOut As String, ByRef State As Integer, _
                                             ByRef Msgs As BICS_PROV_T_MESSAGE)
            If Msgs Is Nothing Then Msgs = New BICS_PROV_T_MESSAGE
            Msgs.Clear()
            Dim lStrText As String
            If CommunicationFactory.Connected Then
                lStrText = "Web publishing service '" & StartAction & "' is not available on this server."
            Else
                lStrText = "No server connection: " & CommunicationFactory.RepositorySetting & " names no repository folder."
            End If
            State = StateServiceMissing
            ReturnStatus = "E"
            ReturnCode = StateServiceMissing.ToString
            Mesg = lStrText
            Msg = lStrText
            Parametered = lStrText
            DocName = ""
            XmpOut = ""
            Msgs.AddMessage("E", "002", lStrText)
            Msgs.RETCODE = State
        End Sub

    End Class

    ''' <summary>Messages and return code of an RSWAD call.</summary>
    Public Class BICS_PROV_T_MESSAGE
        Inherits BICSMessageTable
    End Class

End Namespace
