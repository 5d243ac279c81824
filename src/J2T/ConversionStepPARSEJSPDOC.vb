' Parses the text prepared by the earlier steps into an XML document with JSPDocToTemplate and
' passes that document on through XDocOut, with its indented text as the step's text output. On
' parse failure the output text is empty, XDocOut is Nothing and State is Aborted.
Imports com.sap.bi.et.common.BExXMLServices


Namespace J2T
    Partial Friend Class ConversionStepPARSEJSPDOC
        Inherits ConversionStep

        Friend ocxConversionPane As frmConversionParse
        Protected oXDocOut As BExXMLDoc

        Public Sub New(ByVal iNo As Integer, ByVal idtaSteplist As CONVERSIONLOG.CONVERSIONSTEPDataTable _
                             , ByVal iTraceSW As System.Diagnostics.TraceSwitch)

            Me.Init(iNo, "PARSEJSPDOC", idtaSteplist, iTraceSW)
        End Sub

        Friend Overrides Function Execute() As Boolean
            ' With info tracing on, ExecuteVisual runs instead and its result is returned.
            If oTraceSW.TraceInfo Then
                Return ExecuteVisual()
            End If
            Me.ResetList()
            Dim lXDoc As New BExXMLDoc
            If Not WADctlConversionEditViewRTF.JSPDocToTemplate(oTextIn, lXDoc, Nothing) Then
                oTextOut = ""
                oXDocOut = Nothing
                oState = IWADConversion.EnumState.Aborted
                Return False
            End If
            oTextOut = lXDoc.ToIndentString
            oXDocOut = lXDoc
            oState = IWADConversion.EnumState.Executed
            Return True
        End Function

        Public ReadOnly Property XDocOut() As BExXMLDoc
            Get
                Return oXDocOut
            End Get
        End Property
    End Class

End Namespace
