''' <summary>
''' Lets the user edit a step's input text and run the step again on it, showing its output.
''' </summary>
Public Class WADdlgConversionEdit

    Private mConverterIn As IWADConversionDetails
    Private mStep As IWADConversionStep

    Public Sub New()
        InitializeComponent()
    End Sub

    Public Property ConverterIn() As IWADConversionDetails
        Get
            Return mConverterIn
        End Get
        Set(ByVal Value As IWADConversionDetails)
            mConverterIn = Value
        End Set
    End Property

    ''' <summary>
    ''' The step edited; the boxes show its input and output text.
    ''' </summary>
    Public Property ConversionStep() As IWADConversionStep
        Get
            Return mStep
        End Get
        Set(ByVal Value As IWADConversionStep)
            mStep = Value
            Text = mStep.StepID
            txtIn.Text = mStep.TextIN
            txtOut.Text = mStep.TextOut
        End Set
    End Property

    ''' <summary>
    ''' Runs the step on the edited text and reports its state through the converter.
    ''' </summary>
    Private Sub btnExec_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnExec.Click
        mStep.TextIN = txtIn.Text
        mStep.Execute()
        txtOut.Text = mStep.TextOut
        mConverterIn.RaiseStatusBar("Stepid " & mStep.StepID & " = " & mStep.State.ToString())
    End Sub

End Class
