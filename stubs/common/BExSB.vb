' Stand-in for the host program's common library: the status bar messages
' (com.sap.bi.et.common.BExSB: BExSBMgr, BExSBMsg, BExSBMsgFileIOError).

Namespace com.sap.bi.et.common.BExSB

    ''' <summary>
    ''' The host's status bar. The current message is kept (what the host would show) and every
    ''' new message is logged.
    ''' </summary>
    Public Class BExSBMgr

        Private Shared sCurrent As BExSBMsg
        Private Shared sFocusBehaviour As BExSBMsg.EnumBEXSBFocusBehaviour

        ''' <summary>Shows the message in the status bar.</summary>
        Public Shared Sub SetSBMessage(ByVal iMsg As BExSBMsg)
            sCurrent = iMsg
            If iMsg Is Nothing Then
                BExTrace.WriteLine("STATUSBAR", "(cleared)")
            Else
                BExTrace.WriteLine("STATUSBAR " & iMsg.State.ToString, iMsg.Text)
            End If
        End Sub

        ''' <summary>Shows a text with a state in the status bar, with the given focus behaviour.</summary>
        Public Shared Sub SetStatusBarWAD(ByVal iState As BExSBMsg.EnumBEXSBState, ByVal iText As String, ByVal iFocus As BExSBMsg.EnumBEXSBFocusBehaviour)
            sFocusBehaviour = iFocus
            SetSBMessage(New BExSBMsg(iState, iText))
        End Sub

        ''' <summary>The message the status bar shows now (Nothing when none).</summary>
        Friend Shared ReadOnly Property Current() As BExSBMsg
            Get
                Return sCurrent
            End Get
        End Property

    End Class

    ''' <summary>A status bar message: a state and a text.</summary>
    Public Class BExSBMsg

        ''' <summary>State of the status bar message (decides the icon the host shows).</summary>
        Public Enum EnumBEXSBState
            ready
            busy
            convert3
            Error_method
        End Enum

        ''' <summary>Whether the status bar may take the focus to show the message.</summary>
        Public Enum EnumBEXSBFocusBehaviour
            focuscontrol_keep
            focuscontrol_flexible
        End Enum

        Private ReadOnly mState As EnumBEXSBState
        Private ReadOnly mText As String

        Public Sub New(ByVal iState As EnumBEXSBState, ByVal iText As String)
            mState = iState
            mText = If(iText, String.Empty)
        End Sub

        Friend ReadOnly Property State() As EnumBEXSBState
            Get
                Return mState
            End Get
        End Property

        Friend ReadOnly Property Text() As String
            Get
                Return mText
            End Get
        End Property

    End Class

    ''' <summary>A status bar error message for a failed file read or write.</summary>
    Public Class BExSBMsgFileIOError
        Inherits BExSBMsg

        Public Sub New(ByVal iFileName As String, ByVal iEx As Exception)
            MyBase.New(EnumBEXSBState.Error_method, FileErrorText(iFileName, iEx))
        End Sub

        Private Shared Function FileErrorText(ByVal iFileName As String, ByVal iEx As Exception) As String
            Dim lReason As String
            If TypeOf iEx Is System.IO.DirectoryNotFoundException Then
                lReason = "the folder does not exist"
            ElseIf TypeOf iEx Is System.IO.PathTooLongException Then
                lReason = "the path is too long"
            ElseIf TypeOf iEx Is UnauthorizedAccessException Then
                lReason = "access is denied"
            ElseIf TypeOf iEx Is System.IO.IOException Then
                lReason = "input/output error"
            Else
                lReason = "error"
            End If
            Dim lText As String = "File " & If(iFileName, String.Empty) & ": " & lReason
            If iEx IsNot Nothing Then lText &= " (" & iEx.Message & ")"
            Return lText
        End Function

    End Class

End Namespace
