<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> Partial Class frmConversionParse
    Inherits System.Windows.Forms.Form

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    Private components As System.ComponentModel.IContainer

    Friend WithEvents ocxConversionEdit As WADctlConversionEditViewRTF
    Friend WithEvents ocxParseErrors As WADctlConversionParseErrors
    Friend WithEvents pnlButtons As com.sap.bi.et.wad.ui.Forms.Panel
    Friend WithEvents btnConvert As com.sap.bi.et.wad.ui.Forms.Button
    Friend WithEvents btnXMLTest As com.sap.bi.et.wad.ui.Forms.Button
    Friend WithEvents btnCheckDiff As com.sap.bi.et.wad.ui.Forms.Button
    Friend WithEvents btnRevert As com.sap.bi.et.wad.ui.Forms.Button
    Friend WithEvents btnOK As com.sap.bi.et.wad.ui.Forms.Button
    Friend WithEvents btnCancel As com.sap.bi.et.wad.ui.Forms.Button

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.ocxConversionEdit = New WADctlConversionEditViewRTF()
        Me.ocxParseErrors = New WADctlConversionParseErrors()
        Me.pnlButtons = New com.sap.bi.et.wad.ui.Forms.Panel()
        Me.btnConvert = New com.sap.bi.et.wad.ui.Forms.Button()
        Me.btnXMLTest = New com.sap.bi.et.wad.ui.Forms.Button()
        Me.btnCheckDiff = New com.sap.bi.et.wad.ui.Forms.Button()
        Me.btnRevert = New com.sap.bi.et.wad.ui.Forms.Button()
        Me.btnOK = New com.sap.bi.et.wad.ui.Forms.Button()
        Me.btnCancel = New com.sap.bi.et.wad.ui.Forms.Button()
        Me.pnlButtons.SuspendLayout()
        Me.SuspendLayout()
        '
        'ocxConversionEdit
        '
        Me.ocxConversionEdit.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ocxConversionEdit.Name = "ocxConversionEdit"
        '
        'ocxParseErrors
        '
        Me.ocxParseErrors.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.ocxParseErrors.Name = "ocxParseErrors"
        Me.ocxParseErrors.Size = New System.Drawing.Size(680, 150)
        '
        'btnConvert
        '
        Me.btnConvert.Location = New System.Drawing.Point(10, 6)
        Me.btnConvert.Name = "btnConvert"
        Me.btnConvert.Size = New System.Drawing.Size(100, 24)
        Me.btnConvert.Text = "Convert to XML"
        '
        'btnXMLTest
        '
        Me.btnXMLTest.Location = New System.Drawing.Point(115, 6)
        Me.btnXMLTest.Name = "btnXMLTest"
        Me.btnXMLTest.Size = New System.Drawing.Size(100, 24)
        Me.btnXMLTest.Text = "Test the XML"
        '
        'btnCheckDiff
        '
        Me.btnCheckDiff.Location = New System.Drawing.Point(220, 6)
        Me.btnCheckDiff.Name = "btnCheckDiff"
        Me.btnCheckDiff.Size = New System.Drawing.Size(100, 24)
        Me.btnCheckDiff.Text = "Check && Diff"
        '
        'btnRevert
        '
        Me.btnRevert.Location = New System.Drawing.Point(325, 6)
        Me.btnRevert.Name = "btnRevert"
        Me.btnRevert.Size = New System.Drawing.Size(80, 24)
        Me.btnRevert.Text = "Revert"
        '
        'btnOK
        '
        Me.btnOK.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.btnOK.Enabled = False
        Me.btnOK.Location = New System.Drawing.Point(500, 6)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(80, 24)
        Me.btnOK.Text = "OK"
        '
        'btnCancel
        '
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(590, 6)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(80, 24)
        Me.btnCancel.Text = "Cancel"
        '
        'pnlButtons
        '
        Me.pnlButtons.Controls.Add(Me.btnConvert)
        Me.pnlButtons.Controls.Add(Me.btnXMLTest)
        Me.pnlButtons.Controls.Add(Me.btnCheckDiff)
        Me.pnlButtons.Controls.Add(Me.btnRevert)
        Me.pnlButtons.Controls.Add(Me.btnOK)
        Me.pnlButtons.Controls.Add(Me.btnCancel)
        Me.pnlButtons.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.pnlButtons.Name = "pnlButtons"
        Me.pnlButtons.Size = New System.Drawing.Size(680, 36)
        '
        'frmConversionParse
        '
        Me.AcceptButton = Me.btnOK
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(680, 640)
        Me.Controls.Add(Me.ocxConversionEdit)
        Me.Controls.Add(Me.ocxParseErrors)
        Me.Controls.Add(Me.pnlButtons)
        Me.Name = "frmConversionParse"
        Me.Text = "Template Conversion"
        Me.pnlButtons.ResumeLayout(False)
        Me.ResumeLayout(False)
    End Sub

End Class
