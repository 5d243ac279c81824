<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> Partial Class WADdlgConversionEdit
    Inherits System.Windows.Forms.Form

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    Private components As System.ComponentModel.IContainer

    Friend WithEvents txtIn As com.sap.bi.et.wad.ui.Forms.TextBox
    Friend WithEvents txtOut As com.sap.bi.et.wad.ui.Forms.TextBox
    Friend WithEvents btnExec As com.sap.bi.et.wad.ui.Forms.Button
    Friend WithEvents btnClose As com.sap.bi.et.wad.ui.Forms.Button

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.txtIn = New com.sap.bi.et.wad.ui.Forms.TextBox()
        Me.txtOut = New com.sap.bi.et.wad.ui.Forms.TextBox()
        Me.btnExec = New com.sap.bi.et.wad.ui.Forms.Button()
        Me.btnClose = New com.sap.bi.et.wad.ui.Forms.Button()
        Me.SuspendLayout()
        '
        'txtIn
        '
        Me.txtIn.Location = New System.Drawing.Point(0, 0)
        Me.txtIn.Multiline = True
        Me.txtIn.Name = "txtIn"
        Me.txtIn.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.txtIn.Size = New System.Drawing.Size(360, 400)
        '
        'txtOut
        '
        Me.txtOut.Location = New System.Drawing.Point(360, 0)
        Me.txtOut.Multiline = True
        Me.txtOut.Name = "txtOut"
        Me.txtOut.ReadOnly = True
        Me.txtOut.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.txtOut.Size = New System.Drawing.Size(360, 400)
        '
        'btnExec
        '
        Me.btnExec.Location = New System.Drawing.Point(540, 408)
        Me.btnExec.Name = "btnExec"
        Me.btnExec.Size = New System.Drawing.Size(80, 24)
        Me.btnExec.Text = "Execute"
        '
        'btnClose
        '
        Me.btnClose.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.btnClose.Location = New System.Drawing.Point(630, 408)
        Me.btnClose.Name = "btnClose"
        Me.btnClose.Size = New System.Drawing.Size(80, 24)
        Me.btnClose.Text = "Close"
        '
        'WADdlgConversionEdit
        '
        Me.CancelButton = Me.btnClose
        Me.ClientSize = New System.Drawing.Size(720, 440)
        Me.Controls.Add(Me.txtIn)
        Me.Controls.Add(Me.txtOut)
        Me.Controls.Add(Me.btnExec)
        Me.Controls.Add(Me.btnClose)
        Me.Name = "WADdlgConversionEdit"
        Me.Text = "Edit Input"
        Me.ResumeLayout(False)
        Me.PerformLayout()
    End Sub

End Class
