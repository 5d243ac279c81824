' Defines a step whose constructor only registers it through Init under the ID "LOGCOPY".
Namespace T32NIY
Class ConversionStepLogCopy
    Inherits ConversionStep

    Friend Sub New(ByVal iNo As Integer, ByVal idtaSteplist As CONVERSIONLOG.CONVERSIONSTEPDataTable, ByVal iTraceSW As TraceSwitch)
        Init(iNo, "LOGCOPY", idtaSteplist, iTraceSW)
    End Sub

End Class
End Namespace
