''' <summary>
''' The step by step view of a conversion, as the verbose controls use it: single steps, their
''' texts, the trace switch and the trace folder.
''' </summary>
Public Interface IWADConversionDetails
    Inherits IWADConversion

    ReadOnly Property DtaStepList() As CONVERSIONLOG.CONVERSIONSTEPDataTable
    ReadOnly Property TextOutStep(ByVal i As Integer) As String
    ReadOnly Property StepText(ByVal i As Integer) As String
    ReadOnly Property StepTextLong(ByVal i As Integer) As String
    ReadOnly Property NoSteps() As Integer
    ReadOnly Property ConvStep(ByVal i As Integer) As IWADConversionStep
    Property TraceSW() As TraceSwitch
    Property TraceDir() As String

    Function ExecuteStep(ByVal iNo As Integer) As Boolean
    Sub RaiseStatusBar(ByVal iMsg As String)
    Sub CreateTraceDir()

End Interface
