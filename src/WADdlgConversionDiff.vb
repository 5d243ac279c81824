''' <summary>
''' Shows the original, the edited and the parsed text side by side. OK takes the parsed text,
''' Cancel keeps the edited one.
''' </summary>
Public Class WADdlgConversionDiff

    Public sOrig As String
    Public sEdit As String
    Public sParse As String

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub WADdlgConversionDiff_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        txtOrig.Text = sOrig
        txtEdit.Text = sEdit
        txtParse.Text = sParse
    End Sub

End Class
