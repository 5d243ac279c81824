' Stand-in for the host program's common library: the application log and the server-call state
' (com.sap.bi.et.common.appl.Log, com.sap.bi.et.common.appl.State).

Namespace com.sap.bi.et.common.appl

    ''' <summary>
    ''' The application log. Every entry goes to the trace output (BExTrace); nothing here ever shows
    ''' a window, so failed assertions in batch runs and tests are logged and the run goes on.
    ''' </summary>
    Public Class Log

        ''' <summary>Severity of a pushed log entry. Error and Errors are the same level.</summary>
        Public Enum Level
            Info = 0
            Warning = 1
            [Error] = 2
            Errors = 2
        End Enum

        ''' <summary>Logs an information text.</summary>
        Public Shared Sub Push(ByVal iText As String)
            BExTrace.WriteLine("LOG", iText)
        End Sub

        ''' <summary>Logs a text at the given level; iArg, when given, is appended.</summary>
        Public Shared Sub Push(ByVal iLevel As Level, ByVal iText As String, Optional ByVal iArg As Object = Nothing)
            Dim lText As String = iText
            If iArg IsNot Nothing Then lText &= " [" & iArg.ToString & "]"
            BExTrace.WriteLine("LOG " & LevelName(iLevel), lText)
        End Sub

        Private Shared Function LevelName(ByVal iLevel As Level) As String
            Select Case iLevel
                Case Level.Error : Return "ERROR"
                Case Level.Warning : Return "WARNING"
                Case Else : Return "INFO"
            End Select
        End Function

        ''' <summary>Developer checks: failures are written to the trace output.</summary>
        Public Class Debug

            ''' <summary>Logs iMsg and iDetail when iCondition is False.</summary>
            Public Shared Sub Assert(ByVal iCondition As Boolean, ByVal iMsg As String, ByVal iDetail As String)
                If Not iCondition Then BExTrace.WriteLine("DEBUG ASSERT", Join2(iMsg, iDetail))
            End Sub

            ''' <summary>Logs a failure.</summary>
            Public Shared Sub Fail(ByVal iMsg As String, Optional ByVal iDetail As String = "")
                BExTrace.WriteLine("DEBUG FAIL", Join2(iMsg, iDetail))
            End Sub

            ''' <summary>Logs an exception with a leading message.</summary>
            Public Shared Sub Exception(ByVal iMsg As String, ByVal iEx As System.Exception)
                BExTrace.WriteLine("DEBUG EXCEPTION", Join2(iMsg, ExceptionText(iEx)))
            End Sub

            ''' <summary>Logs an exception.</summary>
            Public Shared Sub Exception(ByVal iEx As System.Exception)
                BExTrace.WriteLine("DEBUG EXCEPTION", ExceptionText(iEx))
            End Sub
        End Class

        ''' <summary>Release-time checks: failures are written to the trace output.</summary>
        Public Class Trace

            ''' <summary>Logs iMsg when iCondition is False.</summary>
            Public Shared Sub Assert(ByVal iCondition As Boolean, ByVal iMsg As String)
                If Not iCondition Then BExTrace.WriteLine("TRACE ASSERT", iMsg)
            End Sub

            ''' <summary>Logs a failure.</summary>
            Public Shared Sub Fail(ByVal iMsg As String, ByVal iDetail As String)
                BExTrace.WriteLine("TRACE FAIL", Join2(iMsg, iDetail))
            End Sub

            ''' <summary>Logs an exception; the exception comes first here.</summary>
            Public Shared Sub Exception(ByVal iEx As System.Exception, ByVal iMsg As String)
                BExTrace.WriteLine("TRACE EXCEPTION", Join2(iMsg, ExceptionText(iEx)))
            End Sub
        End Class

        Private Shared Function Join2(ByVal iMsg As String, ByVal iDetail As String) As String
            If String.IsNullOrEmpty(iDetail) Then Return If(iMsg, String.Empty)
            Return If(iMsg, String.Empty) & " " & iDetail
        End Function

        ''' <summary>Type and message of the exception and of every inner exception.</summary>
        Private Shared Function ExceptionText(ByVal iEx As System.Exception) As String
            If iEx Is Nothing Then Return "(no exception)"
            Dim lText As String = iEx.GetType.FullName & ": " & iEx.Message
            Dim lInner As System.Exception = iEx.InnerException
            While lInner IsNot Nothing
                lText &= " ---> " & lInner.GetType.FullName & ": " & lInner.Message
                lInner = lInner.InnerException
            End While
            Return lText
        End Function

    End Class

    ''' <summary>
    ''' The bracket around a call to the server: ServerCall names the call, Free ends it. Both are
    ''' logged; the name of the open call is kept until Free.
    ''' </summary>
    Public Class State

        Private Shared sCurrentCall As String

        ''' <summary>Starts a server call; iArg, when given, is logged with it.</summary>
        Public Shared Sub ServerCall(ByVal iFunctionName As String, Optional ByVal iArg As Object = Nothing)
            sCurrentCall = iFunctionName
            Dim lText As String = "server call " & iFunctionName
            If iArg IsNot Nothing Then lText &= " (" & iArg.ToString & ")"
            BExTrace.WriteLine("STATE", lText)
        End Sub

        ''' <summary>Ends the current server call.</summary>
        Public Shared Sub Free()
            BExTrace.WriteLine("STATE", "server call ended " & If(sCurrentCall, "(none open)"))
            sCurrentCall = Nothing
        End Sub

    End Class

End Namespace
