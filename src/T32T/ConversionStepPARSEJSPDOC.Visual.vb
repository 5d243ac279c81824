Imports com.sap.bi.et.common.BExXMLServices

Namespace T32T

    Partial Friend Class ConversionStepPARSEJSPDOC

        ''' <summary>
        ''' The visual execution, run instead of the direct one while info tracing is on. The parse
        ''' dialog shows the step's input text so the user can correct it until it converts. On OK
        ''' the dialog's text is parsed as Execute parses the input, and the step ends as Execute
        ''' does with the parsed text as output. On Cancel, or when the text still does not parse,
        ''' the step ends Aborted with an empty output.
        ''' </summary>
        ''' <returns>True if the step reached Executed</returns>
        ''' <remarks>The dialog is kept in ocxConversionPane and reused on the next run.</remarks>
        Private Function ExecuteVisual() As Boolean
            Dim sOut As String = ""

            ResetList()
            fXMLErr = New BExXMLDoc

            If ocxConversionPane Is Nothing Then ocxConversionPane = New Forms.frmConversionParse
            ocxConversionPane.TextIn = oTextIn

            If com.sap.bi.et.wad.WADDialogStarter.ShowDialog(ocxConversionPane) = DialogResult.OK AndAlso _
                    Forms.WADctlConversionEditViewRTF.JSPDocToTemplate1(ocxConversionPane.TextOut, sOut, fXMLErr, Nothing) Then
                oTextOut = sOut
                oXDocOut = Nothing
                oState = IWADConversion.EnumState.Executed
                Return True
            End If

            oTextOut = ""
            oXDocOut = Nothing
            oState = IWADConversion.EnumState.Aborted
            Return False
        End Function

    End Class

End Namespace
