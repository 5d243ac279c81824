' Defines a step whose constructor only registers it through Init under the ID "NIY".
Namespace T32NIY
Class ConversionStepNIY
    Inherits ConversionStep

    Friend Sub New(ByVal iNo As Integer, ByVal idtaSteplist As CONVERSIONLOG.CONVERSIONSTEPDataTable, ByVal iTraceSW As TraceSwitch)
        Init(iNo, "NIY", idtaSteplist, iTraceSW)
    End Sub

End Class
End Namespace
