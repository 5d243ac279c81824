' Stand-in for the host program's message box and dialog starter
' (com.sap.bi.et.wad.Message, com.sap.bi.et.wad.WADDialogStarter).

Namespace com.sap.bi.et.wad

    ''' <summary>
    ''' The host's message box. In a batch run (BExTrace.TrcBatch.TraceError) no window is shown:
    ''' the text is logged and the first button of the style is the answer.
    ''' </summary>
    Public Class Message

        ''' <summary>Shows the message box and returns the button chosen.</summary>
        Public Shared Function MsgBox(ByVal iPrompt As Object, Optional ByVal iButtons As MsgBoxStyle = MsgBoxStyle.OkOnly, _
                                      Optional ByVal iTitle As Object = Nothing) As MsgBoxResult
            Dim lPrompt As String = If(iPrompt Is Nothing, String.Empty, iPrompt.ToString)
            If com.sap.bi.et.common.BExTrace.TrcBatch.TraceError Then
                Dim lAnswer As MsgBoxResult = FirstButton(iButtons)
                Dim lTitle As String = If(iTitle Is Nothing, String.Empty, iTitle.ToString & ": ")
                com.sap.bi.et.common.appl.Log.Push("MESSAGE " & lTitle & lPrompt & " -> " & lAnswer.ToString & " (batch)")
                Return lAnswer
            End If
            Return Interaction.MsgBox(lPrompt, iButtons, iTitle)
        End Function

        ''' <summary>The first button of the button group of a style.</summary>
        Private Shared Function FirstButton(ByVal iButtons As MsgBoxStyle) As MsgBoxResult
            Select Case CInt(iButtons) And 7
                Case MsgBoxStyle.OkCancel : Return MsgBoxResult.Ok
                Case MsgBoxStyle.AbortRetryIgnore : Return MsgBoxResult.Abort
                Case MsgBoxStyle.YesNoCancel : Return MsgBoxResult.Yes
                Case MsgBoxStyle.YesNo : Return MsgBoxResult.Yes
                Case MsgBoxStyle.RetryCancel : Return MsgBoxResult.Retry
                Case Else : Return MsgBoxResult.Ok
            End Select
        End Function

    End Class

    ''' <summary>
    ''' Starts the library's dialogs. In a batch run (BExTrace.TrcBatch.TraceError) no window is
    ''' shown: the dialog is logged and ends as if closed by the user (its preset DialogResult, or
    ''' Cancel).
    ''' </summary>
    Public Class WADDialogStarter

        ''' <summary>
        ''' Shows iForm as a modal dialog in front of iOwner (a window or a control on one) and returns
        ''' its result. iArg3 and iArg4 are not used by this stand-in.
        ''' </summary>
        Public Shared Function ShowDialog(ByVal iForm As Form, Optional ByVal iOwner As Object = Nothing, _
                                          Optional ByVal iArg3 As Object = Nothing, Optional ByVal iArg4 As Object = Nothing) As DialogResult
            If iForm Is Nothing Then Throw New ArgumentNullException("iForm")
            If com.sap.bi.et.common.BExTrace.TrcBatch.TraceError Then
                Dim lResult As DialogResult = If(iForm.DialogResult = DialogResult.None, DialogResult.Cancel, iForm.DialogResult)
                com.sap.bi.et.common.appl.Log.Push("DIALOG " & iForm.Text & " -> " & lResult.ToString & " (batch, not shown)")
                Return lResult
            End If
            Dim lOwner As IWin32Window = Nothing
            If TypeOf iOwner Is Control Then
                lOwner = CType(iOwner, Control).FindForm
                If lOwner Is Nothing Then lOwner = CType(iOwner, Control)
            ElseIf TypeOf iOwner Is IWin32Window Then
                lOwner = CType(iOwner, IWin32Window)
            End If
            If lOwner Is Nothing Then Return iForm.ShowDialog()
            Return iForm.ShowDialog(lOwner)
        End Function

    End Class

End Namespace
