' Hosts a compact progress view for a template conversion driven by an IWADConversionDetails
' object that is assigned through Converter before use. Execute runs the converter's steps in
' index order, advancing a progress bar, and stops calling further steps after the first failure.
' A successful run raises Success; a failed run reports the step and the trace directory in both
' the status bar and a message box. The converter's StatusBar event rewrites the step label, and
' the diff viewer compares the converter's whole input with its output.
Option Explicit On
Imports System.Windows.Forms

Imports com.Sap.BI.ET.Wad.UI.Forms
Imports com.Sap.BI.ET.Common.BExDiffViewer
Imports com.Sap.BI.ET.Common.BExSB
Imports com.Sap.BI.ET.Wad.WADConst

Public Class CtlConversionShort
    Inherits com.sap.bi.et.wad.ui.Forms.UserControl

    Public Shared mCbPrepareXMLAuto As Boolean = False
    Public Shared mCbShowConversionInput As Boolean = False
    Public Shared mInputXML As String = ""
    Public Shared mInputXSLT As String = ""
    Protected WithEvents oConverter As IWADConversionDetails
    Private mCurrText As String
    Private mLastNo As Int32 = -1
    Private mLastState As IWADConversion.EnumState = IWADConversion.EnumState.Executed
    Private lste As ConversionStep

    ''' <summary>
    ''' Setting a non-Nothing converter also shows its conversion label; setting Nothing leaves the
    ''' label text unchanged.
    ''' </summary>
    Public Property Converter() As IWADConversionDetails
        Get
            Return oConverter
        End Get
        Set(ByVal Value As IWADConversionDetails)
            oConverter = Value
            If Not Value Is Nothing Then
                lblStep.Text = Value.ConversionLabel()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Getter and setter go straight to oConverter, so Converter must be set first or a
    ''' NullReferenceException follows.
    ''' </summary>
    Public Property TextIn() As String
        Get
            Return oConverter.TextIN()
        End Get
        Set(ByVal Value As String)
            oConverter.TextIN() = Value   'Must use property an not UColl directly => class is shared
            Reset()
        End Set
    End Property

    Public ReadOnly Property TextOut() As String
        Get
            Return oConverter.TextOut()
        End Get
    End Property

    ''' <summary>
    ''' The new form is owned by the parent form, so it stays in front of it and closes and
    ''' minimizes with it; the caller receives it through iFrm.
    ''' </summary>
    Private Sub MakeDetailedForm(ByRef iFrm As FrmConversionStepDetail, ByVal iConversion As IWADConversionStep)
        iFrm = New FrmConversionStepDetail()
        ParentForm.AddOwnedForm(iFrm)
        iFrm.TheStep = iConversion
        iFrm.Show()
    End Sub

    ''' <summary>
    ''' Switches lblStep2 between a highlighted, bordered look and a flat inactive look.
    ''' </summary>
    Public Sub setActive(ByVal iActive As Boolean)
        If iActive Then
            lblStep2.BackColor = SystemColors.Info
            lblStep2.ForeColor = SystemColors.InfoText
            lblStep2.BorderStyle = BorderStyle.FixedSingle
        Else
            lblStep2.BackColor = SystemColors.InactiveCaption
            lblStep2.ForeColor = SystemColors.HighlightText
            lblStep2.BorderStyle = BorderStyle.None
        End If
    End Sub

    Public Function Execute() As Boolean
        Dim lbRet As Boolean = True

        ' Verbose tracing and a fresh trace directory come first, so that the failure message can
        ' point to a log for this run.
        Me.Converter.TraceSW.Level = Diagnostics.TraceLevel.Verbose
        Me.Converter.CreateTraceDir()
        'Assuming the steps are always, there is no need to build workflow

        pgbProgress.Value = 0
        pgbProgress.Minimum = 0
        pgbProgress.Maximum = 100
        ' Integer division: with 4 steps each PerformStep adds 25; with 0 steps this throws
        ' DivideByZeroException. PerformStep stops at Maximum, so the extra step before the loop
        ' cannot overflow the bar.
        pgbProgress.Step = 100 \ (Converter.NoSteps)
        pgbProgress.PerformStep()

        Dim lnRow As Int32

        Dim lnCurrPos As Integer = 0   ' remember current position, when failed

        ' Always makes 31 passes. Once a step fails, lbRet stays False, so no later step runs, but
        ' DoEvents still keeps the UI responsive.
        For lnRow = 0 To 30
            If lbRet Then
                pgbProgress.PerformStep()
                ' Records the zero-based index of the step about to run; after a failure it holds
                ' the failing step, which the message reports.
                lnCurrPos = lnRow
                'In order to pick up the order in the list, use the index 
                lbRet = lbRet And Converter.ExecuteStep(lnRow)
            End If
            Application.DoEvents()
        Next

        If lbRet Then
            Converter.RaiseStatusBar(WADText("193", "Template Conversion successfull"))
            RaiseEvent Success()
        Else
            ' The same text goes to the status bar and to a message box: the failing index, the
            ' step count and the full trace path.
            BExSBMgr.SetSBMessage(New BExSBMsg(BExSBMsg.EnumBEXSBState.Error_method, WADText("191", "Template conversion failed at Step &1 of &2", lnCurrPos.ToString(), Converter.NoSteps.ToString()) + ControlChars.NewLine +
                            WADText("192", "Log in &1", com.sap.bi.et.common.BExFileServices.GetTraceDirFullRoot() + System.IO.Path.DirectorySeparatorChar + Converter.TraceDir)))
            Message.MsgBox(WADText("191", "Template conversion failed at Step &1 of &2", lnCurrPos.ToString(), Converter.NoSteps.ToString()) + ControlChars.NewLine +
                            WADText("192", "Log in &1", com.sap.bi.et.common.BExFileServices.GetTraceDirFullRoot() + System.IO.Path.DirectorySeparatorChar + Converter.TraceDir))
            Return False
        End If
        ' The step list filter is cleared only on success; a failed run returns before this.
        Converter.DtvStepList.RowFilter = ""
        Return True
    End Function

    Friend Event Success()

    '---------------------------------------------------------
    'Diff-Function
    '============================================================
    Private Sub ShowDiffViewer()
        ' Shows the converter's original input against its final output; both the parse and edit
        ' panes receive TextOut.
        Dim imFrmDiff As New frmDiff
        imFrmDiff.Text = Me.Text()
        imFrmDiff.TextOrig = oConverter.TextIN()
        imFrmDiff.TextParse = oConverter.TextOut()
        imFrmDiff.TextEdit = oConverter.TextOut()
        imFrmDiff.Diff()
        WADDialogStarter.ShowDialog(imFrmDiff)
    End Sub

#Region "Event handler oConverter"
    '------------------------------------------------------------------------
    'EventHandler for Conversion, controls,
    '========================================================================
    Private Sub btnDiffXML_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        ShowDiffViewer()
    End Sub

    ''' <summary>
    ''' Raised by the converter during conversion; each message replaces the step label.
    ''' </summary>
    Private Sub oConverter_StatusBar(ByVal iMsg As String) Handles oConverter.StatusBar
        lblStep.Text = iMsg
    End Sub

    ''' <summary>
    ''' Starts in the inactive look until setActive(True) is called.
    ''' </summary>
    Private Sub CtlConversionShort_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        lblStepDescription.Text = WADText("857", "Conversion Progress")
        setActive(False)
    End Sub
    Private Sub btnEditPrior_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub
#End Region


End Class
