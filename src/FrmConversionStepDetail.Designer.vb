<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> Partial Class FrmConversionStepDetail
    Inherits System.Windows.Forms.Form

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    Private components As System.ComponentModel.IContainer

    Friend WithEvents lblStep As com.sap.bi.et.wad.ui.Forms.Label
    Friend WithEvents txtIn As com.sap.bi.et.wad.ui.Forms.TextBox
    Friend WithEvents txtOut As com.sap.bi.et.wad.ui.Forms.TextBox
    Friend WithEvents dtgRows As com.sap.bi.et.wad.ui.Forms.DataGrid

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.lblStep = New com.sap.bi.et.wad.ui.Forms.Label()
        Me.txtIn = New com.sap.bi.et.wad.ui.Forms.TextBox()
        Me.txtOut = New com.sap.bi.et.wad.ui.Forms.TextBox()
        Me.dtgRows = New com.sap.bi.et.wad.ui.Forms.DataGrid()
        CType(Me.dtgRows, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'lblStep
        '
        Me.lblStep.Dock = System.Windows.Forms.DockStyle.Top
        Me.lblStep.Name = "lblStep"
        Me.lblStep.Size = New System.Drawing.Size(640, 24)
        '
        'txtIn
        '
        Me.txtIn.Location = New System.Drawing.Point(0, 24)
        Me.txtIn.Multiline = True
        Me.txtIn.Name = "txtIn"
        Me.txtIn.ReadOnly = True
        Me.txtIn.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.txtIn.Size = New System.Drawing.Size(320, 200)
        '
        'txtOut
        '
        Me.txtOut.Location = New System.Drawing.Point(320, 24)
        Me.txtOut.Multiline = True
        Me.txtOut.Name = "txtOut"
        Me.txtOut.ReadOnly = True
        Me.txtOut.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.txtOut.Size = New System.Drawing.Size(320, 200)
        '
        'dtgRows
        '
        Me.dtgRows.DataMember = ""
        Me.dtgRows.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.dtgRows.Name = "dtgRows"
        Me.dtgRows.ReadOnly = True
        Me.dtgRows.Size = New System.Drawing.Size(640, 200)
        '
        'FrmConversionStepDetail
        '
        Me.ClientSize = New System.Drawing.Size(640, 424)
        Me.Controls.Add(Me.txtOut)
        Me.Controls.Add(Me.txtIn)
        Me.Controls.Add(Me.dtgRows)
        Me.Controls.Add(Me.lblStep)
        Me.Name = "FrmConversionStepDetail"
        Me.Text = "Conversion Step"
        CType(Me.dtgRows, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()
    End Sub

End Class
