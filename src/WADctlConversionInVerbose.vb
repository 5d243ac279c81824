' Provides a step-by-step debugging panel for a conversion run by a shared converter object. Each
' "Exec" button runs one named stage through ExecuteStep. Each "Detail" button opens a step-detail
' window for that stage's step object, and each "Diff" button passes the same step object to
' ShowDiffViewer. A grid stays bound to the converter's conversion-steps view as the protocol of
' what ran. The converter must be assigned through ConverterIn10 before the control loads, because
' the Load handler and every button handler dereference it without checking for Nothing.
Imports com.sap.bi.et.wad.dialogs
Imports com.sap.bi.et.wad.wadconst
Imports com.sap.bi.et.wad.logging
Imports com.sap.bi.et.wad.ui.Forms

''' <summary>
''' ctlConversionInVerbose
''' </summary>
Partial Public Class WADctlConversionInVerbose
    Inherits com.sap.bi.et.wad.ui.Forms.UserControl

    Public Sub New()
        InitializeComponent()
    End Sub

#Region "Members"
    ''' <summary>
    ''' Single converter instance shared by all handlers; the property and btnReset_Click reach the
    ''' same object, one through the property and one through this field directly.
    ''' </summary>
    Protected oConverterIn10 As J2T.J2TConverterIn10
    Private lste As ConversionStep
#End Region ' Members

#Region "Properties"
    ''' <summary>
    ''' Assigning a converter also rebinds the protocol grid to that converter's steps view, so the
    ''' value must not be Nothing, since the setter reads from it immediately.
    ''' </summary>
    Public Property ConverterIn10() As J2T.J2TConverterIn10
        Get
            Return Me.oConverterIn10
        End Get
        Set(ByVal Value As J2T.J2TConverterIn10)
            Me.oConverterIn10 = Value
            Me.dtgProtocoll.DataSource = Me.oConverterIn10.odtvCONVERSIONSTEPS
        End Set
    End Property
#End Region 'Properties

#Region "JSPTaglib"
    Private Sub btnExecJSPTaglib_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnExecJSPTaglib.Click
        ' Runs the taglib stage first so the converter's prefix table is filled before the combo
        ' is rebuilt from it.
        ConverterIn10.ExecuteStep(J2T.J2TConverterIn10.EnumSteps.JSPTAGLIB)
        ' The data source is detached before Items.Clear because Windows Forms does not allow the
        ' Items collection to be changed while a DataSource is bound.
        cmbJSPPREFIXES.DataSource = Nothing
        cmbJSPPREFIXES.Items.Clear()
        ' Copies the prefix keys into a String array sized to the key count, so the combo binds to
        ' a fixed snapshot; for example, three prefixes give a three-element array.
        Dim mArrPreFixes As System.Array = System.Array.CreateInstance("".GetType(), ConverterIn10.mHashJSPPREFIXES.Keys.Count)
        ConverterIn10.mHashJSPPREFIXES.Keys.CopyTo(mArrPreFixes, 0)
        cmbJSPPREFIXES.DataSource = mArrPreFixes
    End Sub

    Private Sub btnExecAttrib_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles bntExecAttrib.Click
        ConverterIn10.ExecuteStep(J2T.J2TConverterIn10.EnumSteps.ATTRIBSWRAP)
    End Sub

    Private mfrmJSPTaglib As FrmConversionStepDetail
    Private Sub btnJSPDetailed_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnJSPDetailed.Click
        MakeDetailedForm(mfrmJSPTaglib, ConverterIn10.mSteJSPTagLib)
    End Sub

    ''' <summary>
    ''' Creates a new detail window on every call and writes it back to the caller's field through
    ''' ByRef, so the field holds only the latest window while earlier ones stay open. The window is
    ''' owned by the hosting form, which requires the control to sit on a form, since ParentForm is
    ''' used directly.
    ''' </summary>
    Private Sub MakeDetailedForm(ByRef iFrm As FrmConversionStepDetail, ByVal iConversion As IWADConversionStep)
        iFrm = New FrmConversionStepDetail
        Me.ParentForm.AddOwnedForm(iFrm)
        iFrm.TheStep = iConversion
        iFrm.Show()
    End Sub

    Private mfrmJSPATTRIBSWRAP As FrmConversionStepDetail
    Private Sub btnDetailJSPATTRIB_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDetailJSPATTRIB.Click
        MakeDetailedForm(mfrmJSPATTRIBSWRAP, ConverterIn10.mSteJSPATTRIBSWRAP)
    End Sub

    Private Sub FrmWadConversionVerbose_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Switches the converter's trace switch to Verbose before any step is run from this panel,
        ' then binds the grid again so it shows the converter's steps view.
        ConverterIn10.TraceSW.Level = System.Diagnostics.TraceLevel.Verbose
        Me.dtgProtocoll.DataSource = ConverterIn10.odtvCONVERSIONSTEPS
    End Sub
#End Region 'JSPTaglib

#Region "Directives"
    Private Sub btnExecJSPDIRECTIVES_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnExecJSPDIRECTIVES.Click
        ConverterIn10.ExecuteStep(J2T.J2TConverterIn10.EnumSteps.JSPDIRECTIVES)
    End Sub

    Private mfrmJSPDIRECTIVES As FrmConversionStepDetail
    Private Sub btnDetailJSDIRECTIVES_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDetailJSPDirectives.Click
        MakeDetailedForm(mfrmJSPDIRECTIVES, ConverterIn10.mSteJSPDIRECTIVES)
    End Sub
#End Region 'Directives

#Region "Comments"
    Private Sub btnExecJSPCOMMENTS_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnExecJSPCOMMENTS.Click
        ConverterIn10.ExecuteStep(J2T.J2TConverterIn10.EnumSteps.JSPCOMMENTS)
    End Sub

    Private mfrmJSPCOMMENTS As FrmConversionStepDetail
    Private Sub btnDetailJSCOMMENTS_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDetailJSPCOMMENTS.Click
        MakeDetailedForm(mfrmJSPCOMMENTS, ConverterIn10.mSteJSPCOMMENTS)
    End Sub
#End Region 'Comments

#Region "ScriptingElements"
    Private Sub btnExecJSPSCRIPTINGELEMENTS_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnExecJSPSCRIPTINGELEMENTS.Click
        ConverterIn10.ExecuteStep(J2T.J2TConverterIn10.EnumSteps.JSPSCRIPTINGELEMENTS)
    End Sub

    Private mfrmJSPSCRIPTINGELEMENTS As FrmConversionStepDetail
    Private Sub btnDetailJSPSCRIPTINGELEMENTS_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDetailJSPSCRIPTINGELEMENTS.Click
        MakeDetailedForm(mfrmJSPSCRIPTINGELEMENTS, ConverterIn10.mSteJSPSCRIPTINGELEMENTS)
    End Sub
#End Region 'ScriptingElements

#Region "InsertRoot"
    Private Sub btnExecINSERTROOT_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnExecInsertRoot.Click
        ConverterIn10.ExecuteStep(J2T.J2TConverterIn10.EnumSteps.INSERTROOT)
    End Sub

    Private mfrmINSERTROOT As FrmConversionStepDetail
    Private Sub btnDetailINSERTROOT_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDetailInsertROOT.Click
        MakeDetailedForm(mfrmINSERTROOT, ConverterIn10.mSteINSERTROOT)
    End Sub

#End Region 'InsertRoot

    Private Sub btnShowAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnShowAll.Click
        ' Resets the row filter on the steps view that the grid is bound to, so the grid reflects
        ' the change at once.
        ConverterIn10.odtvCONVERSIONSTEPS.RowFilter = ""

    End Sub

#Region "Parse"
    Private Sub btnEXECParse_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnEXECParse.Click
        ' The parse stage produces the step object that btnDiffXML_Click later hands to the diff
        ' viewer.
        ConverterIn10.ExecuteStep(J2T.J2TConverterIn10.EnumSteps.PARSEJSPDOC)
    End Sub
#End Region

    Private Sub btnDiffJSPTaglib_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDiffJSPTaglib.Click
        ' Each diff handler shows the step object that belongs to its stage, so a stage should be
        ' executed before its diff is opened.
        ShowDiffViewer(ConverterIn10.mSteJSPTagLib)
    End Sub

    Private Sub btnDiffJSPDirectives_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDiffJSPDirectives.Click
        ShowDiffViewer(ConverterIn10.mSteJSPDIRECTIVES)
    End Sub

    Private Sub btnDiffINSERTROOT_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDiffINSERTROOT.Click
        ShowDiffViewer(ConverterIn10.mSteINSERTROOT)
    End Sub

    Private Sub btnDIFFJSPCOMMENTS_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDIFFJSPCOMMENTS.Click
        ShowDiffViewer(ConverterIn10.mSteJSPCOMMENTS)
    End Sub

    Private Sub btnDiffATTRIBS_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDiffATTRIBS.Click
        ShowDiffViewer(ConverterIn10.mSteJSPATTRIBSWRAP)
    End Sub

    Private Sub btnDiffSCRIPTINGELEMENTS_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDiffSCRIPTINGELEMENTS.Click
        ShowDiffViewer(ConverterIn10.mSteJSPSCRIPTINGELEMENTS)
    End Sub

    Private Sub btnDiffXML_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDiffXML.Click
        ShowDiffViewer(ConverterIn10.mStePARSEJSPDOC)
    End Sub

    Private Sub btnReset_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnReset.Click
        ' Reset is called through the field rather than the property; both refer to the same
        ' converter, so the grid binding is unaffected.
        oConverterIn10.Reset()
    End Sub
End Class
