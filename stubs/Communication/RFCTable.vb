' Stand-in for the host program's backend server connector: the typed tables and the message table its function
' proxies exchange (com.sap.bi.et.Communication). The real connector generates one table class per structure;
' here they share one small base.

Namespace com.sap.bi.et.Communication

    ''' <summary>
    ''' Typed table of structure rows: Add, Count, IndexOf, the default Item and For Each. IndexOf finds the
    ''' very row object that was added.
    ''' </summary>
    Public MustInherit Class RFCTable(Of TRow As Class)
        Inherits System.Collections.ObjectModel.Collection(Of TRow)
    End Class

    ''' <summary>
    ''' One message of a server call (type S, I, W, E or A, the message class and number, and the text).
    ''' </summary>
    Public Class BICS_PROV_S_MESSAGE
        Public TYPE As String = ""
        Public ID As String = ""
        Public NUMBER As String = ""
        Public MESSAGE As String = ""

        ''' <summary>
        ''' The message as one line: type, class, number and text.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return TYPE & " " & ID & " " & NUMBER & ": " & MESSAGE
        End Function
    End Class

    ''' <summary>
    ''' Messages of one server call and its return code; 0 means success. The two function groups' message
    ''' tables (RZX2.BICS_PROV_T_MESSAGE, RSWAD.BICS_PROV_T_MESSAGE) derive from it.
    ''' </summary>
    Public MustInherit Class BICSMessageTable
        Inherits RFCTable(Of BICS_PROV_S_MESSAGE)

        ''' <summary>Return code of the call; a field, so that it can be passed ByRef next to the table.</summary>
        Public RETCODE As Integer

        ''' <summary>
        ''' Adds one message row.
        ''' </summary>
        Friend Sub AddMessage(ByVal iType As String, ByVal iNumber As String, ByVal iText As String)
            Dim lMsg As New BICS_PROV_S_MESSAGE
            lMsg.TYPE = iType
            lMsg.ID = "WADSTANDIN"
            lMsg.NUMBER = iNumber
            lMsg.MESSAGE = iText
            Add(lMsg)
        End Sub
    End Class

End Namespace
