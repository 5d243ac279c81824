' Builds a detailed conversion view with one docked row control for each conversion step of an
' IWADConversion. The control then lets the user run steps individually or up to a point, and view
' per-step diffs. Converter must be assigned before Load, because Load switches on verbose tracing
' and builds the rows from it. Every operation after that goes through mCD, which is the same
' object viewed as IWADConversionDetails.
Option Explicit On

Public Class WADctlConversionVerbose
    Inherits com.sap.bi.et.wad.ui.forms.UserControl
    Protected oConverter As IWADConversion
    Private mCD As IWADConversionDetails
    Public Property Converter() As IWADConversion
        Get
            Return oConverter
        End Get
        Set(ByVal Value As IWADConversion)
            ' mCD receives the same object through an implicit conversion, which fails if the
            ' value does not implement IWADConversionDetails.
            oConverter = Value
            mCD = oConverter
        End Set
    End Property
    Private mButtonRows As ArrayList

    ''' <summary>
    ''' Holds one step and, on construction, adds that step's row control to the form's Panel1.
    ''' </summary>
    Private Class LineRow
        Private mCS As IWADConversionStep
        Friend Sub New(ByVal iCS As IWADConversionStep, ByVal iForm As WADctlConversionVerbose, ByVal i As Integer)
            mCS = iCS
            SetButton(iForm, i)
        End Sub
        Private Sub SetButton(ByVal iForm As WADctlConversionVerbose, ByVal i As Integer)
            Dim lLineCtl As New WADctlConversionLineVerbose
            lLineCtl.ConverterIn = iForm.Converter
            lLineCtl.ConversionStep = lLineCtl.ConverterIn.ConvStep(i)
            iForm.SuspendLayout()
            lLineCtl.Dock = DockStyle.Top
            iForm.Panel1.Controls.Add(lLineCtl)
            ' Index 0 makes the new row dock last, so rows appear below earlier ones in ascending
            ' step order.
            iForm.Panel1.Controls.SetChildIndex(lLineCtl, 0)
            iForm.ResumeLayout(False)
        End Sub
    End Class

    Private Sub BuildForm()
        com.sap.bi.et.common.appl.Log.Debug.Assert(Not mCD Is Nothing, "CD not set", "")

        mButtonRows = New ArrayList()
        Dim i As Integer
        '->Just to check
        For i = 0 To 2 * mCD.NoSteps - 1
            Dim CS As IWADConversionStep = mCD.ConvStep(i)
            If Not CS Is Nothing Then
                mButtonRows.Add(New LineRow(CS, Me, i))
            End If
        Next

    End Sub

    ''' <summary>
    ''' Runs steps 0 to iNo-1 and ignores their results; with iNo = 3 it runs 0, 1 and 2, and with 0
    ''' or less it runs none.
    ''' </summary>
    Friend Sub ExecUpTo(ByVal iNo As Integer)
        Dim i As Integer
        For i = 0 To iNo - 1
            mCD.ExecuteStep(i)
        Next
    End Sub

    Friend Sub ExecNo(ByVal iNo As Integer)
        mCD.ExecuteStep(iNo)
    End Sub

#Region "Event handler"
    Private Sub FrmWadConversionVerbose_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        CType(Converter, IWADConversionDetails).TraceSW.Level = TraceLevel.Verbose
        BuildForm()
    End Sub
    Private Sub btnDiff_Click(ByVal iNO As Integer)
        ShowDiffViewer(mCD.ConvStep(iNO))
    End Sub
    ''' <summary>
    ''' Compares the converter's overall input with this step's output (parse pane) and this step's
    ''' input (edit pane); a missing step shows nothing.
    ''' </summary>
    Private Sub ShowDiffViewer(ByVal imSTE As IWADConversionStep)
        If Not imSTE Is Nothing Then
            Dim imFrmDiff As New com.sap.bi.et.common.BExDiffViewer.frmDiff
            imFrmDiff.Text = imSTE.StepID
            imFrmDiff.TextOrig = oConverter.TextIN
            imFrmDiff.TextParse = imSTE.TextOut
            imFrmDiff.TextEdit = imSTE.TextIN
            imFrmDiff.Diff()
            WADDialogStarter.ShowDialog(imFrmDiff)
        End If
    End Sub
    Private Sub btnShowAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        mCD.DtvStepList.RowFilter = ""
    End Sub
#End Region

    ''' <summary>
    ''' Delegates to the converter's own Reset.
    ''' </summary>
    Private Sub btnReset_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnReset.Click
        mCD.Reset()
    End Sub
End Class
