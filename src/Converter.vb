' Base class for a converter that runs an ordered set of ConversionStep objects over one text,
' with each step's output becoming the next step's input. A subclass fills oOrderSteps and oTypes,
' calls InitArrays and sets TraceSW. Setting TextIN normalizes line ends and calls Reset, and
' Convert then runs the steps in oOrderSteps order through ExecuteStep and DoExec. Steps are
' created lazily by reflection and share one CONVERSIONSTEP table, which the view
' odtvCONVERSIONSTEPS filters to the step just run. A shared hashtable, independent of any
' instance, collects library items between AddLibraryItem and GetLibraryItems.
Option Explicit On
Option Strict On
Imports System.Windows.Forms
Imports com.sap.bi.et.common
Imports com.sap.bi.et.common.appl

Public MustInherit Class Converter
    Implements IWADConversion
    Implements IWADConversionDetails

#Region "ATTRIBUTES"

    ''' <summary>
    ''' Filled by AddLibraryItem and handed out by GetLibraryItems; lReceived marks that the current
    ''' table has been handed out.
    ''' </summary>
    Private Shared lLibraryHashtable As Hashtable
    Private Shared lReceived As Boolean
    Private Shared pContainsRWI As Boolean

    Protected oConversionLabel As String
    Protected oConversionTechname As String
    Protected oSilent As Boolean = False
    Friend oView As WADctlConversionVerbose
    Private oTextIn As String
    Protected oCurrText As String
    ''' <summary>
    ''' -1 means no step has run yet; DoExec calls Reset when it sees it, which sets 0.
    ''' </summary>
    Protected oLastNo As Integer = -1
    Protected oLastState As IWADConversion.EnumState = IWADConversion.EnumState.Executed
    Protected oOrderSteps() As Integer
    Protected oTypes() As System.Type
    Protected Friend oSteps() As IWADConversionStep
    Protected Friend oStepDetailForms() As FrmConversionStepDetail

    Friend WithEvents odtvCONVERSIONSTEPS As DataView
    Protected oDtaCONVERSIONSTEPS As New CONVERSIONLOG.CONVERSIONSTEPDataTable
    Protected odtaCONVERSIONSUMMARY As CONVERSIONLOG.CONVERSIONSUMMARYDataTable

    Public Event StatusBar(ByVal iMsg As String) Implements IWADConversion.StatusBar
    Protected oTraceSW As TraceSwitch
    Protected oTraceDir As String
#End Region

#Region "STATIC METHODS"
    Public Shared Property ContainsRWI() As Boolean
        Get
            Return pContainsRWI
        End Get
        Set(ByVal Value As Boolean)
            pContainsRWI = Value
        End Set
    End Property

    Public Shared Sub AddLibraryItem(ByVal iItemName As String, ByVal iRwiTechnicalName As String)
        Log.Debug.Assert(Not iItemName Is Nothing, "No information provided", "")
        Log.Debug.Assert(Not iItemName Is String.Empty, "No information provided", "")
        Log.Debug.Assert(Not iRwiTechnicalName Is Nothing, "No information provided", "")
        Log.Debug.Assert(Not iRwiTechnicalName Is String.Empty, "No information provided", "")
        ' The first add after GetLibraryItems starts a new table, so a table already returned is
        ' not changed and the next read gets only items added since. Hashtable.Add throws on a
        ' duplicate name within one table.
        If lLibraryHashtable Is Nothing OrElse lReceived Then
            lLibraryHashtable = New Hashtable
            lReceived = False
        End If

        lLibraryHashtable.Add(iItemName, iRwiTechnicalName)
    End Sub

    ''' <summary>
    ''' Returns Nothing when no item was ever added.
    ''' </summary>
    Public Shared Function GetLibraryItems() As Hashtable
        lReceived = True
        Return lLibraryHashtable
    End Function
#End Region

    Protected Sub New(ByVal iLabel As String, ByVal iTechName As String)
        ConversionLabel = iLabel
        ConversionTechname = iTechName
        odtaCONVERSIONSUMMARY = New CONVERSIONLOG.CONVERSIONSUMMARYDataTable
        odtvCONVERSIONSTEPS = New DataView
        ' BeginInit and EndInit bracket the table assignment so the view initializes once, with
        ' its table already set.
        CType(Me.odtvCONVERSIONSTEPS, System.ComponentModel.ISupportInitialize).BeginInit()
        odtvCONVERSIONSTEPS.Table = Me.oDtaCONVERSIONSTEPS
        CType(Me.odtvCONVERSIONSTEPS, System.ComponentModel.ISupportInitialize).EndInit()
    End Sub

    ''' <summary>
    ''' oOrderSteps must be set first; both arrays get one slot per entry of it, while GetConvStep
    ''' indexes oSteps by step number.
    ''' </summary>
    Protected Sub InitArrays()
        oStepDetailForms = CType(Array.CreateInstance(GetType(FrmConversionStepDetail), oOrderSteps.Length), FrmConversionStepDetail())
        oSteps = CType(Array.CreateInstance(GetType(IWADConversionStep), oOrderSteps.Length), IWADConversionStep())
    End Sub

#Region "ATTRIBUTE INTERFACE"
    Public Property ConversionLabel() As String Implements IWADConversion.ConversionLabel
        Get
            Return oConversionLabel
        End Get
        Set(ByVal Value As String)
            oConversionLabel = Value
        End Set
    End Property

    Public Property ConversionTechname() As String Implements IWADConversion.ConversionTechname
        Get
            Return oConversionTechname
        End Get
        Set(ByVal Value As String)
            oConversionTechname = Value
        End Set
    End Property

    WriteOnly Property Silent() As Boolean
        Set(ByVal Value As Boolean)
            oSilent = Value
            ' Not silent uses Info, which also makes DoExec write each step's output to a trace
            ' file. Silent uses Error, so RecordStep still logs rows but without prior and after
            ' text. oTraceSW must be set before this.
            If oSilent = False Then
                oTraceSW.Level = TraceLevel.Info
            Else
                oTraceSW.Level = TraceLevel.Error
            End If
        End Set
    End Property

    Friend WriteOnly Property View() As WADctlConversionVerbose
        Set(ByVal Value As WADctlConversionVerbose)
            oView = Value
        End Set
    End Property

    Public Property TextIN() As String Implements IWADConversion.TextIN
        Get
            Return oTextIn
        End Get
        Set(ByVal Value As String)
            ' CR LF pairs become LF so steps see one kind of line end, and a new text restarts the
            ' step sequence through Reset.
            oTextIn = Value.Replace(Chr(13) & Chr(10), Chr(10))
            oCurrText = oTextIn
            Reset()
        End Set
    End Property

    Public ReadOnly Property TextOut() As String Implements IWADConversion.TextOut
        Get
            Return oCurrText
        End Get
    End Property

    Public ReadOnly Property DtvStepList() As System.Data.DataView Implements IWADConversion.DtvStepList
        Get
            Return odtvCONVERSIONSTEPS
        End Get
    End Property

    Public ReadOnly Property DtaConversionSummary() As CONVERSIONLOG.CONVERSIONSUMMARYDataTable Implements IWADConversion.DtaConversionSummary
        Get
            Return odtaCONVERSIONSUMMARY
        End Get
    End Property

    Public ReadOnly Property DtaStepList() As CONVERSIONLOG.CONVERSIONSTEPDataTable Implements IWADConversionDetails.DtaStepList
        Get
            Return oDtaCONVERSIONSTEPS
        End Get
    End Property
#End Region

#Region "METHODS"

    ''''' <summary>
    ''''' Purpose: Convert the code text (LayoutIN) do target code text (LayoutOUT)
    ''''' </summary>
    Public Function Convert() As IWADConversion.EnumConversionResult Implements IWADConversion.Convert
        Dim lNo As Integer
        Dim lExecute As Boolean = True

        ' Once a step returns False the later ones are skipped, e.g. with order 1, 2, 3 and step 2
        ' failing, step 3 never runs and the result is Aborted.
        For Each lNo In oOrderSteps
            If lExecute Then
                lExecute = ExecuteStep(lNo)
            End If
        Next

        ' If no steps, then just return text "unchanged" 
        If (oOrderSteps.Length = 0) Then oCurrText = TextIN

        If Not lExecute Then Return IWADConversion.EnumConversionResult.Aborted
        Return IWADConversion.EnumConversionResult.Success
    End Function

    Friend Overridable Function ExecuteStep(ByVal iNo As Integer) As Boolean Implements IWADConversionDetails.ExecuteStep

        Dim u As ConversionStep = Nothing

        ' Nothing for a number without a step; DoExec then does nothing and the step counts as
        ' succeeded.
        u = CType(GetConvStep(iNo), ConversionStep)

        DoExec(u)

        If u Is Nothing Then Return True
        Return (u.State = IWADConversion.EnumState.Executed)

    End Function

    Public Sub Reset() Implements IWADConversion.Reset
        oCurrText = TextIN
        ' Set to 0, not -1, so step number 1 follows without a prompt in DoExec.
        oLastNo = 0
        oLastState = IWADConversion.EnumState.Initial
    End Sub

    Protected Sub DoExec(ByVal u As IWADConversionStep)
        If Not (u Is Nothing) Then
            If (oLastNo = -1) Then Reset()

            ' Runs the step without asking when it directly follows the last one run, or when
            ' batch tracing is on; otherwise the user is asked, and only Yes runs it. After Reset
            ' oLastNo is 0, so step 1 runs, then step 2; running step 4 right after step 2
            ' prompts.
            If oLastNo < 0 OrElse oLastNo + 1 = u.StepNO OrElse
                    BExTrace.TrcBatch.TraceError OrElse
                    Message.MsgBox(" Last Step <> Previous Step, Continue anyway? ", MsgBoxStyle.YesNoCancel, Nothing) =
                    MsgBoxResult.Yes Then

                ' Set through the interface, since ConversionStep keeps TextIN private.
                u.TextIN = oCurrText
                u.Execute()

                oLastState = u.State
                RaiseStatusBar("Stepid " & u.StepID & " = " & u.State.ToString())
                ' Shows only the rows of the step just run, ordered by their running number.
                odtvCONVERSIONSTEPS.RowFilter = "STEPID='" & u.StepID & "'"
                odtvCONVERSIONSTEPS.Sort = "NO"
                If TraceSW.TraceInfo Then
                    ' A TraceDir of Nothing also equals an empty string under VB string
                    ' comparison, so the first traced step creates the directory and later steps
                    ' reuse it.
                    If TraceDir = String.Empty Then
                        TraceDir = BExFileServices.GetUniqueTraceDir(u.StepID)
                    End If
                    BExFileServices.StringToFile(TraceDir & "out_" & u.StepID & "_" & u.StepNO & ".txt", u.TextOut)
                End If

                ' Updating these last makes this step's output the next step's input and the
                ' reference for the next order check.
                oLastNo = u.StepNO
                oCurrText = u.TextOut
            End If

        End If
    End Sub

    Friend Sub RaiseStatusBar(ByVal iMsg As String) Implements IWADConversionDetails.RaiseStatusBar
        RaiseEvent StatusBar(iMsg)
    End Sub

    Protected Overridable Function GetConvStep(ByVal iNo As Integer) As IWADConversionStep
        ' A step is built only when iNo is non-negative and below oTypes.Length, and oOrderSteps
        ' holds the value 0; otherwise the error is logged and Nothing is returned.
        If Not (iNo < 0 OrElse Array.IndexOf(oOrderSteps, 0) = -1 OrElse oTypes.Length <= iNo) Then

            ' Created once and cached in oSteps, so later calls reuse the same instance.
            If (oSteps(iNo) Is Nothing) Then
                Dim lCI As System.Reflection.ConstructorInfo
                ' Looks for a non-public instance constructor declared on the type itself that
                ' takes a step number, a step table and a trace switch; every step receives the
                ' shared table and switch.
                lCI = oTypes(iNo).GetConstructor(System.Reflection.BindingFlags.DeclaredOnly Or
                    System.Reflection.BindingFlags.Instance Or
                    System.Reflection.BindingFlags.NonPublic Or
                    System.Reflection.BindingFlags.OptionalParamBinding,
                    Type.DefaultBinder, System.Reflection.CallingConventions.Standard,
                    New Type() {GetType(Integer), GetType(CONVERSIONLOG.CONVERSIONSTEPDataTable), GetType(TraceSwitch)},
                    New System.Reflection.ParameterModifier() {})
                oSteps(iNo) = CType(lCI.Invoke(New Object() {iNo, oDtaCONVERSIONSTEPS, oTraceSW}), IWADConversionStep)
            End If

        Else
            Log.Debug.Assert(False, "Missing Conversion step", "")
            Log.Push(Log.Level.Errors, "$ Missing Conversion Step!", Nothing)
            ' A number without a step gives Nothing, as in the converters with their own lookup.
            Return Nothing
        End If

        ' Because of this cast, each type in oTypes must derive from ConversionStep.
        Return CType(oSteps(iNo), ConversionStep)
    End Function

    Public ReadOnly Property ConvStep(ByVal i As Integer) As IWADConversionStep Implements IWADConversionDetails.ConvStep
        Get
            Return GetConvStep(i)
        End Get
    End Property

    Public Property TextInStep(ByVal i As Integer) As String
        Get
            ' These per-step properties need a number GetConvStep can resolve, since they read a
            ' member of its result.
            Return GetConvStep(i).TextIN
        End Get
        Set(ByVal Value As String)
            GetConvStep(i).TextIN = Value
        End Set
    End Property

    ReadOnly Property TextOutStep(ByVal i As Integer) As String Implements IWADConversionDetails.TextOutStep
        Get
            Return GetConvStep(i).TextOut
        End Get
    End Property

    ReadOnly Property StepText(ByVal i As Integer) As String Implements IWADConversionDetails.StepText
        Get
            Return GetConvStep(i).StepText
        End Get
    End Property

    ReadOnly Property StepTextLong(ByVal i As Integer) As String Implements IWADConversionDetails.StepTextLong
        Get
            Return GetConvStep(i).StepTextLong
        End Get
    End Property

    Public ReadOnly Property NoSteps() As Integer Implements IWADConversionDetails.NoSteps
        Get
            Return oOrderSteps.Length
        End Get
    End Property

    Property TraceSW() As TraceSwitch Implements IWADConversionDetails.TraceSW
        Get
            Return oTraceSW
        End Get
        Set(ByVal Value As TraceSwitch)
            oTraceSW = Value
        End Set
    End Property

    Protected Sub CreateTraceDir() Implements IWADConversionDetails.CreateTraceDir
        ' Named after the converter's technical name, unlike the directory DoExec creates from a
        ' step id when TraceDir is empty.
        Me.TraceDir = BExFileServices.GetUniqueTraceDir(oConversionTechname)
    End Sub

    Property TraceDir() As String Implements IWADConversionDetails.TraceDir
        Get
            Return oTraceDir
        End Get
        Set(ByVal Value As String)
            oTraceDir = Value
        End Set
    End Property
#End Region

End Class
