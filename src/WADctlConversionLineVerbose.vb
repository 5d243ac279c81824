#Region "Imports"
Imports System.Windows.Forms

Imports com.sap.bi.et.common
Imports com.sap.bi.et.wad.wadconst
Imports com.sap.bi.et.wad.wadconst.WADconst
Imports com.sap.bi.et.wad.ui
Imports com.sap.bi.et.wad.wadpageobjects
Imports com.sap.bi.et.wad.ui.Forms
#End Region
''' <summary>
'''Repräsentiert eine Zeile des LogTree im Konvertierer
''' </summary>
''' <remarks></remarks>
Friend Class WADctlConversionLineVerbose
    Inherits com.sap.bi.et.wad.ui.Forms.UserControl

    ''' <summary>
    '''Referenz auf den Konverter;nötig, um Details nachladen zu können
    ''' </summary>
    ''' <remarks></remarks>
    Protected oConverterIn As com.sap.bi.et.wad.conv.IWADConversionDetails

    ''' <summary>
    '''Shows detail info for the step
    ''' </summary>
    ''' <remarks></remarks>
    Private WithEvents mConversionStep As com.sap.bi.et.wad.conv.IWADConversionStep

    ''' <summary>
    '''Readback for Conversion Step
    ''' </summary>
    ''' <remarks></remarks>
    Public Property ConversionStep() As com.sap.bi.et.wad.conv.IWADConversionStep
        Get
            Return mConversionStep
        End Get
        Set(ByVal Value As com.sap.bi.et.wad.conv.IWADConversionStep)
            ' The field is WithEvents, so assigning moves the StateChanged subscription to the new
            ' step; the old step no longer updates this row.
            mConversionStep = Value
        End Set
    End Property

    ''' <summary>
    '''form used to display details
    ''' </summary>
    ''' <remarks></remarks>
    Private mfrmConvStepDetail As FrmConversionStepDetail

    ''' <summary>
    '''Property to read/write reference to converter
    ''' </summary>
    ''' <remarks></remarks>
    Public Property ConverterIn() As com.sap.bi.et.wad.conv.IWADConversionDetails
        Get
            Return oConverterIn
        End Get
        Set(ByVal Value As com.sap.bi.et.wad.conv.IWADConversionDetails)
            oConverterIn = Value
        End Set
    End Property

    ''' <summary>
    '''Executes details Step of the Conversion
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub btnExec_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnExec.Click
        lblRes.ImageList = BExSharedImageList.SmallImageList
        ' Refresh paints at once, so the running icon is visible while ExecuteStep runs inside
        ' this click handler. Executing uses the same index in mConversionStep_StateChanged.
        lblRes.ImageIndex = 559 'running
        lblRes.Refresh()
        Me.Refresh()
        oConverterIn.ExecuteStep(mConversionStep.StepNO)
        ' The icon is set by the StateChanged handler; only the tooltip is refreshed here, from
        ' the state after ExecuteStep returns.
        ToolTip1.SetToolTip(lblRes, mConversionStep.State.ToString)
    End Sub

    ''' <summary>
    '''Creates a forms instance with information as supplied
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub MakeDetailedForm(ByRef iFrm As FrmConversionStepDetail, ByVal iConversion As com.sap.bi.et.wad.conv.IWADConversionStep)
        ' ByRef replaces the field, so each click opens another window and earlier ones stay open.
        ' ParentForm must not be Nothing.
        iFrm = New FrmConversionStepDetail
        ' Owned windows close and minimize with the owning form.
        Me.ParentForm.AddOwnedForm(iFrm)
        iFrm.TheStep = iConversion
        iFrm.Show()
    End Sub

    ''' <summary>
    '''display details
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub btnDetail_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDetail.Click
        Me.MakeDetailedForm(mfrmConvStepDetail, mConversionStep)
    End Sub

    ''' <summary>
    '''handles load event
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub FrmWadConversionVerbose_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        init()
    End Sub

    ''' <summary>
    '''Executes init functionality
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub init()
        ' Runs on Load, so ConverterIn and ConversionStep must be assigned before the control is
        ' shown. The level is set on the converter's switch, not just for this row.
        ConverterIn.TraceSW.Level = TraceLevel.Verbose
        ' Step 3 with ID "X" shows as "3 X " followed by the short and long text.
        lblText.Text = mConversionStep.StepNO & " " & mConversionStep.StepID & " " & mConversionStep.StepText & " " & mConversionStep.StepTextLong

    End Sub

    ''' <summary>
    '''shows all details
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub btnShowAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        oConverterIn.DtvStepList.RowFilter = ""
    End Sub

    ''' <summary>
    '''shows diff-viewer
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub btnDiffOutInStage_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDiffOutInStage.Click
        Call ShowDiffViewer(mConversionStep)
    End Sub

    ''' <summary>
    '''initializes and shows diff-viewer
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ShowDiffViewer(ByVal imSTE As com.sap.bi.et.wad.conv.IWADConversionStep)
        Dim iFRM As BExDiffViewer.frmDiff
        If Not imSTE Is Nothing Then
            iFRM = New BExDiffViewer.frmDiff
            iFRM.Text = imSTE.StepID
            ' Compares the converter's overall input with this step's output and input.
            iFRM.TextOrig = oConverterIn.TextIN
            iFRM.TextParse = imSTE.TextOut
            iFRM.TextEdit = imSTE.TextIN
            iFRM.Diff()
            WADDialogStarter.ShowDialog(iFRM)
        End If
    End Sub

    ''' <summary>
    '''handles state change of converionstep
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub mConversionStep_StateChanged() Handles mConversionStep.StateChanged
        ToolTip1.SetToolTip(lblRes, mConversionStep.State.ToString)

        lblRes.ImageList = BExSharedImageList.SmallImageList

        Select Case mConversionStep.State
            Case IWADConversion.EnumState.Aborted
                lblRes.ImageIndex = 560
            Case IWADConversion.EnumState.Initial
                lblRes.ImageIndex = 41
            Case IWADConversion.EnumState.Rewound
                lblRes.ImageIndex = 144
            Case IWADConversion.EnumState.Executed
                lblRes.ImageIndex = 556
            Case IWADConversion.EnumState.Executing
                lblRes.ImageIndex = 559
            Case Else
                ' Any state not listed above gets this fallback icon.
                lblRes.ImageIndex = 96
        End Select
    End Sub

    ''' <summary>
    '''edits step
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub btnEdit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnEdit.Click
        ' The dialog works on the same converter and step as this row.
        Dim oFRMEdit As New WADdlgConversionEdit
        oFRMEdit.ConverterIn = Me.ConverterIn
        oFRMEdit.ConversionStep = Me.ConversionStep
        WADDialogStarter.ShowDialog(oFRMEdit)

    End Sub

End Class
