''' <summary>
''' User control that, when loaded, preselects the first code-style entry and the second
''' comment-style entry.
''' </summary>
Public Class WADctlConversionSetting
    Inherits Global.com.sap.bi.et.wad.ui.Forms.UserControl


    Private Sub ctlSettingConversion_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        cmbJAVACODESTYLE.SelectedIndex = 0
        cmbJAVACOMMENTSTYLE.SelectedIndex = 1
    End Sub
End Class
