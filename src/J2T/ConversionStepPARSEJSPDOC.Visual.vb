Imports com.sap.bi.et.common.BExXMLServices


Namespace J2T
    Partial Friend Class ConversionStepPARSEJSPDOC

        ''' <summary>
        ''' The visual parse: frmConversionParse shows the step's input, and the user corrects it
        ''' until it converts. OK takes the template document and the editor's text it was loaded
        ''' from. Cancel, or OK without a document, clears both outputs and ends Aborted.
        ''' </summary>
        ''' <remarks>Each run has its own dialog: its document becomes the step's output, and a
        ''' reused dialog would load the next text into that same document.</remarks>
        Private Function ExecuteVisual() As Boolean
            Me.ResetList()
            Dim lFrm As New frmConversionParse
            ocxConversionPane = lFrm
            Try
                lFrm.TextIn = oTextIn
                If com.sap.bi.et.wad.WADDialogStarter.ShowDialog(lFrm) = System.Windows.Forms.DialogResult.OK _
                        AndAlso Not lFrm.XDocOut Is Nothing Then
                    oXDocOut = lFrm.XDocOut
                    oTextOut = lFrm.TextOut
                    oState = IWADConversion.EnumState.Executed
                    Return True
                End If
            Finally
                ocxConversionPane = Nothing
                lFrm.Dispose()
            End Try
            oTextOut = ""
            oXDocOut = Nothing
            oState = IWADConversion.EnumState.Aborted
            Return False
        End Function

    End Class

End Namespace
