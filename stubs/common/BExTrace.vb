' Stand-in for the host program's common library: trace switches and trace output
' (com.sap.bi.et.common.BExTrace).
Imports System.Text

Namespace com.sap.bi.et.common

    ''' <summary>
    ''' The common library's trace switches and the trace writer. Both switches start at Off; a host
    ''' (or a test) sets their Level. TrcBatch at Error or above means a batch run: no window may
    ''' block it. Trace text goes to the listeners of System.Diagnostics.Trace.
    ''' </summary>
    Public Class BExTrace

        ''' <summary>Batch tracing; TraceError = True marks an unattended run.</summary>
        Public Shared TrcBatch As New TraceSwitch("BExTrcBatch", "Batch run tracing of the common library")

        ''' <summary>Application tracing; TraceVerbose = True writes trace files and texts.</summary>
        Public Shared TrcApp As New TraceSwitch("BExTrcApp", "Application tracing of the common library")

        Private Shared ReadOnly sLock As New Object

        ''' <summary>Writes the text to every trace listener as it is, without a line end.</summary>
        Public Shared Sub Write(ByVal iText As String)
            SyncLock sLock
                For Each lListener As TraceListener In Trace.Listeners
                    lListener.Write(iText)
                Next
                If Trace.AutoFlush Then Trace.Flush()
            End SyncLock
        End Sub

        ''' <summary>
        ''' Writes the text line by line, each line led by its 1-based number ("   1: ..."), when
        ''' TrcApp is at iLevel or above.
        ''' </summary>
        Public Shared Sub WriteLineNumber(ByVal iText As String, ByVal iLevel As TraceLevel)
            If TrcApp.Level < iLevel Then Return
            Dim lLines() As String = If(iText, String.Empty).Replace(vbCrLf, vbLf).Replace(vbCr, vbLf).Split(ChrW(10))
            Dim lOut As New StringBuilder
            Dim lWidth As Integer = Math.Max(4, lLines.Length.ToString.Length)
            For i As Integer = 0 To lLines.Length - 1
                lOut.Append((i + 1).ToString.PadLeft(lWidth)).Append(": ").Append(lLines(i)).Append(vbLf)
            Next
            Write(lOut.ToString)
        End Sub

        ''' <summary>Writes one line, led by the time of day and a category.</summary>
        Friend Shared Sub WriteLine(ByVal iCategory As String, ByVal iText As String)
            Write(DateTime.Now.ToString("HH:mm:ss.fff") & " " & iCategory & ": " & iText & vbLf)
        End Sub

    End Class

End Namespace
