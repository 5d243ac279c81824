''' <summary>
''' One step of a conversion: it turns its input text into its output text and logs what it did.
''' </summary>
Public Interface IWADConversionStep

    ''' <summary>
    ''' The state written into a step log row.
    ''' </summary>
    Enum EnumStepState
        OK
    End Enum

    Event StateChanged()

    ReadOnly Property State() As IWADConversion.EnumState
    ReadOnly Property StepNO() As Integer
    ReadOnly Property StepID() As String
    ReadOnly Property StepText() As String
    ReadOnly Property StepTextLong() As String
    Property DtaStepList() As CONVERSIONLOG.CONVERSIONSTEPDataTable
    Property DtvStepList() As System.Data.DataView
    Property TextIN() As String
    ReadOnly Property TextOut() As String

    Function Execute() As Boolean

End Interface
