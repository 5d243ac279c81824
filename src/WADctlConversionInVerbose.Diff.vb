Partial Public Class WADctlConversionInVerbose

    ''' <summary>
    ''' Compares the converter's overall input with the step's output and input.
    ''' </summary>
    Private Sub ShowDiffViewer(ByVal imSTE As IWADConversionStep)
        If Not imSTE Is Nothing Then
            Dim imFrmDiff As New com.sap.bi.et.common.BExDiffViewer.frmDiff
            imFrmDiff.Text = imSTE.StepID
            imFrmDiff.TextOrig = oConverterIn10.TextIN
            imFrmDiff.TextParse = imSTE.TextOut
            imFrmDiff.TextEdit = imSTE.TextIN
            imFrmDiff.Diff()
            WADDialogStarter.ShowDialog(imFrmDiff)
        End If
    End Sub

End Class
