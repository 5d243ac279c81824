' Base class for one step of a text conversion. A step reads its input from oTextIn, writes its
' result to oTextOut, and logs what it did as rows of a CONVERSIONSTEP table shared with the other
' steps. Subclasses call Init from their constructor. Each Execute starts with ResetList, which
' drops this step's earlier rows and the rows of every later step, then records rows through
' RecordStep and finally sets the state to Executed. Each change of state raises StateChanged, so
' listeners see Executing and then Executed during one run.
Option Strict On


Friend MustInherit Class ConversionStep
    Implements IWADConversionStep

#Region "ATTRIBUTES"

    ''' <summary>
    ''' Caps the replace-one-match loops in subclasses, so a pattern that keeps matching its own
    ''' replacement stops after 100 rounds.
    ''' </summary>
    Protected Const cEndlesslimit As Integer = 100

    Private mState As IWADConversion.EnumState
    ''' <summary>
    ''' Running row number within this step: ResetList sets it to 0 and RecordStep increments it
    ''' before writing NO, so a step's rows are numbered from 1.
    ''' </summary>
    Protected oCount As Integer
    Friend oTraceSW As TraceSwitch
    Protected oStepText As String
    Protected oStepNo As Integer
    Protected oStepId As String
    Protected odtaStepList As CONVERSIONLOG.CONVERSIONSTEPDataTable
    Protected odtvStepList As DataView
    Protected oTextIn As String
    Protected oTextOut As String
    Public Event StateChanged() Implements IWADConversionStep.StateChanged

#End Region

#Region "PROPERTIES"

    ''' <summary>
    ''' Raises StateChanged only when the value differs, so setting the same state twice notifies
    ''' once.
    ''' </summary>
    Protected Property oState() As IWADConversion.EnumState
        Get
            Return mState
        End Get
        Set(ByVal Value As IWADConversion.EnumState)
            If mState <> Value Then
                mState = Value
                RaiseEvent StateChanged()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Each subclass constructor must call this before Execute. The step text starts as the id, and
    ''' the table given here is the one ResetList and RecordStep write to.
    ''' </summary>
    Protected Sub Init(ByVal iNo As Integer, ByVal iID As String, ByVal idtasteps As CONVERSIONLOG.CONVERSIONSTEPDataTable, ByVal iTraceSW As TraceSwitch)
        odtaStepList = idtasteps
        oStepNo = iNo
        oStepId = iID
        oStepText = iID
        oTraceSW = iTraceSW
    End Sub

    Friend ReadOnly Property StepText() As String Implements IWADConversionStep.StepText
        Get
            Return oStepText
        End Get
    End Property

    Friend ReadOnly Property StepTextLong() As String Implements IWADConversionStep.StepTextLong
        Get
            Return oStepText
        End Get
    End Property

#End Region

    Friend Sub ResetList()
        oCount = 0

        'delete all entries corresponding to this stepno and later entries
        Dim csrCONVCONNECTIONS_del() As DataRow = odtaStepList.Select("STEPID= '" & oStepId & "'")

        Dim dtr As DataRow
        ' Select returns a separate array, so removing rows inside the loop does not disturb the
        ' iteration.
        For Each dtr In csrCONVCONNECTIONS_del
            odtaStepList.Rows.Remove(dtr)
        Next

        'Das ganze geht auch mit der Select Methode
        csrCONVCONNECTIONS_del = odtaStepList.Select("STEPNO >= " & oStepNo.ToString())
        ' This second pass drops rows of this and every higher step number, e.g. with oStepNo 3
        ' the rows of steps 3, 4 and 5 go, so rows of later steps do not outlive a rerun of an
        ' earlier one.
        If Not (csrCONVCONNECTIONS_del Is Nothing) Then
            For Each dtr In csrCONVCONNECTIONS_del
                odtaStepList.Rows.Remove(dtr)
            Next
        End If

        ' Executing marks the step as running; the subclass sets Executed once its text is done.
        oState = IWADConversion.EnumState.Executing
    End Sub

    ''' <summary>
    ''' The base step resets its log rows and passes its input through unchanged.
    ''' </summary>
    Friend Overridable Function Execute() As Boolean Implements IWADConversionStep.Execute
        ResetList()
        oTextOut = oTextIn
        oState = IWADConversion.EnumState.Executed
        Return True
    End Function

#Region "ATTRIBUTE INTERFACE"
    Public ReadOnly Property State() As IWADConversion.EnumState Implements IWADConversionStep.State
        Get
            Return oState
        End Get
    End Property

    Public ReadOnly Property StepNO() As Integer Implements IWADConversionStep.StepNO
        Get
            Return oStepNo
        End Get
    End Property

    Public ReadOnly Property StepID() As String Implements IWADConversionStep.StepID
        Get
            Return oStepId
        End Get
    End Property

    Public Property DtaStepList() As CONVERSIONLOG.CONVERSIONSTEPDataTable Implements IWADConversionStep.DtaStepList
        Get
            Return odtaStepList
        End Get
        Set(ByVal Value As CONVERSIONLOG.CONVERSIONSTEPDataTable)
            odtaStepList = Value
        End Set
    End Property

    Public Property DtvStepList() As DataView Implements IWADConversionStep.DtvStepList
        Get
            Return odtvStepList
        End Get
        Set(ByVal Value As DataView)
            odtvStepList = Value
        End Set
    End Property

    ''' <summary>
    ''' Private, so it is reached only through IWADConversionStep, as Converter does before calling
    ''' Execute.
    ''' </summary>
    Private Property TextIN() As String Implements IWADConversionStep.TextIN
        Get
            Return oTextIn
        End Get
        Set(ByVal Value As String)
            oTextIn = Value
        End Set
    End Property

    Public ReadOnly Property TextOut() As String Implements IWADConversionStep.TextOut
        Get
            Return oTextOut
        End Get
    End Property
#End Region

    ''' <summary>
    ''' Writes nothing when the switch is Nothing or below Error level. Below Verbose the prior and
    ''' after texts are blanked, so the full texts are stored only at Verbose.
    ''' </summary>
    Protected Sub RecordStep(ByVal iTraceSW As TraceSwitch, ByVal iState As IWADConversionStep.EnumStepState, ByVal iComment As String, Optional ByVal iIndex As Integer = -1, Optional ByVal iLine As Integer = -1, Optional ByVal iPos As Integer = -1, Optional ByVal ilen As Integer = -1, Optional ByVal iPrior As String = "", Optional ByVal iAfter As String = "", Optional ByVal iMatchValue As String = "")
        If Not iTraceSW Is Nothing Then
            If iTraceSW.TraceError Then

                If Not iTraceSW.TraceVerbose Then iAfter = "" : iPrior = ""

                Dim rReportrow As CONVERSIONLOG.CONVERSIONSTEPRow
                rReportrow = odtaStepList.NewCONVERSIONSTEPRow
                rReportrow.STEPID = oStepId
                rReportrow.STEPNO = oStepNo
                oCount += 1 : rReportrow.NO = oCount

                rReportrow.APOS = iIndex
                rReportrow.LINE = iLine
                rReportrow.POS = iPos
                rReportrow.COMMENT = iComment
                rReportrow.STATE = iState.ToString
                rReportrow.LEN = ilen
                rReportrow.MATCHVALUE = iMatchValue
                rReportrow.AFTER = iAfter
                rReportrow.PRIOR = iPrior
                odtaStepList.Rows.Add(rReportrow)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Writes one log row of the given kind for the whole step, such as its completion.
    ''' </summary>
    Protected Sub Append2List(ByVal iType As CONVSTEP_LISTENTRY_TYPE, ByVal iComment As String, ByVal iLine As Integer, ByVal iPos As Integer, ByVal iLen As Integer, ByVal iIndex As Integer, ByVal iPrior As String, ByVal iAfter As String)
        ' iType is not passed on to the row, whose state is always OK.
        RecordStep(oTraceSW, IWADConversionStep.EnumStepState.OK, iComment, iIndex, iLine, iPos, iLen, iPrior, iAfter)
    End Sub
End Class

''' <summary>
''' The kind of a log row written through Append2List.
''' </summary>
Friend Enum CONVSTEP_LISTENTRY_TYPE
    ceINFO
End Enum
