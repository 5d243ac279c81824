''' <summary>
''' A conversion of one text into another: its label, its input and output text, its step log and
''' the run of all its steps.
''' </summary>
Public Interface IWADConversion

    Enum EnumState
        Initial
        Executing
        Executed
        Aborted
        Rewound
    End Enum

    Enum EnumConversionResult
        Success
        Aborted
    End Enum

    ''' <summary>
    ''' A status text for the host's status bar, such as the state a step ended in.
    ''' </summary>
    Event StatusBar(ByVal iMsg As String)

    Property ConversionLabel() As String
    Property ConversionTechname() As String
    Property TextIN() As String
    ReadOnly Property TextOut() As String
    ReadOnly Property DtvStepList() As System.Data.DataView
    ReadOnly Property DtaConversionSummary() As CONVERSIONLOG.CONVERSIONSUMMARYDataTable

    Function Convert() As EnumConversionResult
    Sub Reset()

End Interface
