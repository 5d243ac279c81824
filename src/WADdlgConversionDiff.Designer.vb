<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> Partial Class WADdlgConversionDiff
    Inherits System.Windows.Forms.Form

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    Private components As System.ComponentModel.IContainer

    Friend WithEvents txtOrig As com.sap.bi.et.wad.ui.Forms.TextBox
    Friend WithEvents txtEdit As com.sap.bi.et.wad.ui.Forms.TextBox
    Friend WithEvents txtParse As com.sap.bi.et.wad.ui.Forms.TextBox
    Friend WithEvents btnOK As com.sap.bi.et.wad.ui.Forms.Button
    Friend WithEvents btnCancel As com.sap.bi.et.wad.ui.Forms.Button

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.txtOrig = New com.sap.bi.et.wad.ui.Forms.TextBox()
        Me.txtEdit = New com.sap.bi.et.wad.ui.Forms.TextBox()
        Me.txtParse = New com.sap.bi.et.wad.ui.Forms.TextBox()
        Me.btnOK = New com.sap.bi.et.wad.ui.Forms.Button()
        Me.btnCancel = New com.sap.bi.et.wad.ui.Forms.Button()
        Me.SuspendLayout()
        '
        'txtOrig
        '
        Me.txtOrig.Location = New System.Drawing.Point(0, 0)
        Me.txtOrig.Multiline = True
        Me.txtOrig.Name = "txtOrig"
        Me.txtOrig.ReadOnly = True
        Me.txtOrig.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.txtOrig.Size = New System.Drawing.Size(300, 400)
        '
        'txtEdit
        '
        Me.txtEdit.Location = New System.Drawing.Point(300, 0)
        Me.txtEdit.Multiline = True
        Me.txtEdit.Name = "txtEdit"
        Me.txtEdit.ReadOnly = True
        Me.txtEdit.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.txtEdit.Size = New System.Drawing.Size(300, 400)
        '
        'txtParse
        '
        Me.txtParse.Location = New System.Drawing.Point(600, 0)
        Me.txtParse.Multiline = True
        Me.txtParse.Name = "txtParse"
        Me.txtParse.ReadOnly = True
        Me.txtParse.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.txtParse.Size = New System.Drawing.Size(300, 400)
        '
        'btnOK
        '
        Me.btnOK.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.btnOK.Location = New System.Drawing.Point(720, 408)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(80, 24)
        Me.btnOK.Text = "OK"
        '
        'btnCancel
        '
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(810, 408)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(80, 24)
        Me.btnCancel.Text = "Cancel"
        '
        'WADdlgConversionDiff
        '
        Me.AcceptButton = Me.btnOK
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(900, 440)
        Me.Controls.Add(Me.txtOrig)
        Me.Controls.Add(Me.txtEdit)
        Me.Controls.Add(Me.txtParse)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.btnCancel)
        Me.Name = "WADdlgConversionDiff"
        Me.Text = "Original / Edited / Parsed"
        Me.ResumeLayout(False)
        Me.PerformLayout()
    End Sub

End Class
