' Turns the incoming template text into an XML document by applying the T35Template2BISP rule, and
' keeps the result both as indented text in oTextOut and as the document exposed by XDocOut.
Namespace T32T
Class ConversionStepXMLBIIt
    Inherits ConversionStep

    Friend ocxConversionPane As frmConversionParse
    Protected oXDocOut As com.sap.bi.et.common.BExXMLServices.BExXMLDoc

    Friend Sub New(ByVal iNo As Integer, ByVal idtaSteplist As CONVERSIONLOG.CONVERSIONSTEPDataTable, ByVal iTraceSW As Diagnostics.TraceSwitch)
        Init(iNo, "XMLBIIt", idtaSteplist, iTraceSW)
    End Sub

    Friend Overrides Function Execute() As Boolean
        ResetList()

        'TransformByBISP
        Dim lDoc As New com.sap.bi.et.common.BExXMLServices.BExXMLDoc
        ' load 0_3 Template then execute T9T0_3RevX
        Dim lX As String = oTextIn
        ' Only an exact lowercase "<html>" tag without attributes gets the default namespace
        ' added; any other form of the tag passes through unchanged.
        lX = lX.Replace("<html>", "<html xmlns=""http://www.w3.org/TR/REC-html40"">")
        lDoc.LoadXml(lX)
        lDoc.TransformInplaceByRule(com.sap.bi.et.wad.wadconst.rules.T35Template2BISP, Nothing)
        Dim lX2 As String = lDoc.ToIndentString
        ' Strips the h-prefixed declaration of that namespace from the serialized result, then
        ' reloads it so the document and oTextOut agree.
        lX2 = lX2.Replace(" xmlns:h=""http://www.w3.org/TR/REC-html40""", "")
        lDoc.LoadXml(lX2)

        oTextOut = lDoc.ToIndentString
        oXDocOut = lDoc
        oState = IWADConversion.EnumState.Executed

        Return True
    End Function
    Public ReadOnly Property XDocOut() As com.sap.bi.et.common.BExXMLServices.BExXMLDoc
        Get
            Return oXDocOut
        End Get
    End Property


End Class
End Namespace
