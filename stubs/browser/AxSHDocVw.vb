' Stand-in for the ActiveX wrapper of the embedded web browser (AxSHDocVw): the argument of the
' browser's DocumentComplete event, which BExHTMLBrowser.BExHTMLBrowser4 raises.

Namespace AxSHDocVw

    ''' <summary>
    ''' Handler of the browser's DocumentComplete event.
    ''' </summary>
    Public Delegate Sub DWebBrowserEvents2_DocumentCompleteEventHandler(ByVal sender As Object, ByVal e As DWebBrowserEvents2_DocumentCompleteEvent)

    ''' <summary>
    ''' Tells that a page finished loading: pDisp is the browser that loaded it, uRL the address it
    ''' loaded.
    ''' </summary>
    Public Class DWebBrowserEvents2_DocumentCompleteEvent
        Public pDisp As Object
        Public uRL As Object

        Public Sub New(ByVal pDisp As Object, ByVal uRL As Object)
            Me.pDisp = pDisp
            Me.uRL = uRL
        End Sub
    End Class

End Namespace
