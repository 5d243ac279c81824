' Runs a converter with one step: the constructor takes the step order from every value of
' EnumSteps, GetConvStep creates the step object on first request and reuses it, and ExecuteStep
' hands the resolved step to the inherited DoExec.
Imports com.sap.bi.et.wad.conv.T32NIY
Namespace NIY
Partial Public Class NIYConverter10
    Inherits Converter

#Region "Steps"
    Friend mSteNIY As ConversionStep
    Friend mSteLogCOPY As ConversionStep

#End Region

    Public Enum EnumSteps
        NIY = 1
    End Enum
    Sub New()
        MyBase.New(
            "NonImplemented Yet", "T3NIY")
        ' EnumSteps has only NIY = 1, so the step order is {1}.
        oOrderSteps = CType(System.Enum.GetValues(GetType(EnumSteps)), System.Int32())
        oTraceSW = New TraceSwitch("WADT3NIYCONVERTER10IN", "Wad NIYConverter10 ( NotImplementedYet) ")
    End Sub
    Friend Overrides Function ExecuteStep(ByVal iNo As Integer) As Boolean
        Dim lStep As IWADConversionStep = Nothing
        lStep = GetConvStep(iNo)
        DoExec(lStep)
    End Function
    Protected Overrides Function GetConvStep(ByVal iNo As Integer) As IWADConversionStep
        Dim lStep As ConversionStep = Nothing
        Select Case iNo
            Case EnumSteps.NIY
                ' Created once per converter instance; later calls reuse the same step object.
                If mSteNIY Is Nothing Then mSteNIY = New ConversionStepNIY(EnumSteps.NIY, oDtaCONVERSIONSTEPS, oTraceSW)
                lStep = mSteNIY


        End Select
        Return lStep
    End Function

End Class
End Namespace
