' A user control that runs a template conversion through the J2TConverterIn10 assigned to
' ConverterIn10, which must be set before any property or button is used. Input goes in through
' TextIn, and the Execute button runs the converter's steps 0 to 30 in order, stopping at the
' first failure. Afterwards it fills the prefix dropdown from the converter's keys and reports
' success or failure. The diff viewer compares the original input with the parser input and the
' indented output document.
Imports com.sap.bi.et.wad.conv.J2T
Imports com.sap.bi.et.wad.conv.parser
Imports com.sap.bi.et.wad.wadconst
Imports com.sap.bi.et.wad.wadconst.ContextObjects.XDoc
Imports System.Collections.Generic
Imports System.ComponentModel
Imports com.sap.bi.et.wad.wadbispparse.Checking
Imports com.sap.bi.et.wad.wadbispparse.Mapping.J2TRuleSet
Public Class CtlWadConversionShort
    Inherits com.sap.bi.et.wad.ui.Forms.UserControl

    Protected oConverterIn10 As J2TConverterIn10

    Property ConverterIn10() As J2TConverterIn10
        Get
            Return oConverterIn10
        End Get
        Set(ByVal Value As J2TConverterIn10)
            oConverterIn10 = Value
        End Set
    End Property

    Property TextIn() As String
        Get
            Return oConverterIn10.TextIN
        End Get

        Set(ByVal Value As String)
            oConverterIn10.TextIN = Value
            Reset()
        End Set
    End Property

    Public ReadOnly Property TextOut() As String
        Get
            Return oConverterIn10.TextOut
        End Get
    End Property


#Region " Initialization and hook - up "


    Private Sub FillTagLibDD()


        ' DataSource is cleared before Items.Clear, because WinForms refuses to change Items while
        ' a data source is bound.
        cmbJSPPREFIXES.DataSource = Nothing
        cmbJSPPREFIXES.Items.Clear()
        ' Copies the prefix keys into a String array of the same size, so the combo binds to a
        ' fixed list rather than the live key collection.
        Dim i As Array = System.Array.CreateInstance("".GetType, ConverterIn10.mHashJSPPREFIXES.Keys.Count)
        ConverterIn10.mHashJSPPREFIXES.Keys.CopyTo(i, 0)

        cmbJSPPREFIXES.DataSource = i

    End Sub

#End Region

#Region " Execute "

    Private Sub MakeDetailedForm(ByRef iFrm As FrmConversionStepDetail, ByVal iConversion As IWADConversionStep)
        ' The new form is returned through iFrm. Because it is owned by the parent form, it stays
        ' above the parent and closes along with it.
        iFrm = New FrmConversionStepDetail()
        Me.ParentForm.AddOwnedForm(iFrm)
        iFrm.TheStep = iConversion
        iFrm.Show()
    End Sub

    Private mCurrText As String

    Private mLastNo As Integer = -1

    Private mLastState As IWADConversion.EnumState = IWADConversion.EnumState.Executed
    Private lste As ConversionStep


    ''' <summary>
    ''' Execute
    ''' </summary>
    ''' <remarks>
    ''' Execute Step depending on user selection
    ''' </remarks>
    Private Sub btnEXEC_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnEXECParse.Click
        Dim i As Integer
        Dim ok As Boolean = True


        ' Tracing is switched off for the whole run.
        ConverterIn10.TraceSW.Level = TraceLevel.Off
        btnEXECParse.Enabled = False
        btnExit.Enabled = False
        ' The loop always makes 31 passes, but ExecuteStep is called only while every earlier step
        ' has succeeded. If step 4 returns False, steps 5 to 30 are skipped, and the loop still
        ' calls DoEvents.
        For i = 0 To 30
            If ok Then
                ok = ok And ConverterIn10.ExecuteStep(i)
            End If
            ' Lets the form repaint and handle input between steps. Execute and Exit are disabled
            ' meanwhile, so a click neither restarts the steps nor closes the form under them.
            Application.DoEvents()
        Next
        btnEXECParse.Enabled = True
        btnExit.Enabled = True
        FillTagLibDD()

        If ok Then
            ConverterIn10.RaiseStatusBar("Template Conversion successfull")
            btnExit.Visible = True
        Else
            Message.MsgBox("Template conversion Failed CTRL-D for analysis ", MsgBoxStyle.OkOnly, Nothing)
        End If
        ' Clears the step view's filter so all steps are listed again.
        ConverterIn10.odtvCONVERSIONSTEPS.RowFilter = ""
    End Sub

#End Region


#Region " DiffFrm "

    ''' <summary>
    ''' DiffViewer
    ''' </summary>
    Private Sub ShowDiffViewer()
        Dim oFrm As New com.sap.bi.et.common.BExDiffViewer.frmDiff
        oFrm.Text = Me.Text

        ' The viewer opens only when the input has non-blank text. A missing output document is
        ' shown as "No result yet".
        If oConverterIn10.TextIN.Trim <> "" Then
            oFrm.TextOrig = oConverterIn10.TextIN
            If oConverterIn10.XDocOut Is Nothing Then
                oFrm.TextParse = "No result yet"
            Else
                oFrm.TextParse = oConverterIn10.XDocOut.ToIndentString
            End If
            oFrm.TextEdit = oConverterIn10.TextPriorParser
            oFrm.Diff()
            WADDialogStarter.ShowDialog(oFrm, Nothing, Nothing, Nothing)
        End If

    End Sub

    Private Sub btnDiffXML_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDiffXML.Click
        ShowDiffViewer()
    End Sub

#End Region

    Private Sub btnExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnExit.Click
        ' DialogResult is set before Close, so whoever showed the parent form with ShowDialog
        ' receives OK.
        Me.ParentForm.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.ParentForm.Close()

    End Sub
End Class
