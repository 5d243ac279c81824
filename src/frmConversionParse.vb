Imports com.sap.bi.et.common.BExXMLServices

''' <summary>
''' Lets the user correct a text in the editor until it converts into a template document. OK is
''' enabled while the editor reports well-formed text, and closes only when the text loads as the
''' template document.
''' </summary>
Public Class frmConversionParse

    Public Sub New()
        InitializeComponent()
        ocxConversionEdit.ctlConvParseErrors = ocxParseErrors
        ocxConversionEdit.oMyTemplate = New BExXMLDoc
    End Sub

    ''' <summary>
    ''' The text given to the editor; Revert restores it.
    ''' </summary>
    Public Property TextIn() As String
        Get
            Return ocxConversionEdit.TextIn
        End Get
        Set(ByVal Value As String)
            ocxConversionEdit.TextIn = Value
            ocxConversionEdit.SetRTF(Value)
        End Set
    End Property

    ''' <summary>
    ''' The editor's text.
    ''' </summary>
    Public ReadOnly Property TextOut() As String
        Get
            Return ocxConversionEdit.TextOut
        End Get
    End Property

    ''' <summary>
    ''' The template document loaded from the editor's text on OK.
    ''' </summary>
    Public ReadOnly Property XDocOut() As BExXMLDoc
        Get
            Return ocxConversionEdit.oMyTemplate
        End Get
    End Property

    Private Sub ocxConversionEdit_IsOK(ByVal iState As Boolean) Handles ocxConversionEdit.IsOK
        btnOK.Enabled = iState
    End Sub

    ''' <summary>
    ''' The editor keeps its own buttons hidden; the dialog's buttons run its handlers.
    ''' </summary>
    Private Sub btnConvert_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnConvert.Click
        ocxConversionEdit.btnExec_Click(sender, e)
    End Sub

    Private Sub btnXMLTest_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnXMLTest.Click
        ocxConversionEdit.btnXMLTest_Click(sender, e)
    End Sub

    Private Sub btnCheckDiff_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCheckDiff.Click
        ocxConversionEdit.btnCheckEdits_Click(sender, e)
    End Sub

    Private Sub btnRevert_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRevert.Click
        ocxConversionEdit.btnRevertEdits_Click(sender, e)
    End Sub

    ''' <summary>
    ''' A text that does not load keeps the dialog open; the editor shows where it fails.
    ''' </summary>
    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        If ocxConversionEdit.oMyTemplate Is Nothing Then ocxConversionEdit.oMyTemplate = New BExXMLDoc
        If Not ocxConversionEdit.RTFToXMLDocTemplate() Then DialogResult = System.Windows.Forms.DialogResult.None
    End Sub

End Class
