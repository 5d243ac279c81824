''' <summary>
''' Shows one conversion step: its number, id and state, its input and output text and its log rows.
''' </summary>
Public Class FrmConversionStepDetail

    Private mStep As IWADConversionStep

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' The step shown. Its log view is created on the step table when the step has none, and is
    ''' filtered to the step's id and sorted by row number, as the converter filters after a run.
    ''' </summary>
    Public Property TheStep() As IWADConversionStep
        Get
            Return mStep
        End Get
        Set(ByVal Value As IWADConversionStep)
            mStep = Value
            Text = mStep.StepID
            lblStep.Text = mStep.StepNO & " " & mStep.StepID & " " & mStep.State.ToString
            txtIn.Text = mStep.TextIN
            txtOut.Text = mStep.TextOut
            If mStep.DtvStepList Is Nothing Then mStep.DtvStepList = New DataView(mStep.DtaStepList)
            mStep.DtvStepList.RowFilter = "STEPID='" & mStep.StepID & "'"
            mStep.DtvStepList.Sort = "NO"
            dtgRows.DataSource = mStep.DtvStepList
        End Set
    End Property

End Class
