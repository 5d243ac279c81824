' Stand-in for the host program's common library: the difference viewer
' (com.sap.bi.et.common.BExDiffViewer.frmDiff). The line differences come from DiffPlex.
Imports System.Collections.Generic
Imports System.Text
Imports DiffPlex
Imports DiffPlex.DiffBuilder
Imports DiffPlex.DiffBuilder.Model

Namespace com.sap.bi.et.common.BExDiffViewer

    ''' <summary>
    ''' A window comparing texts line by line. TextOrig is the first text of a run, TextParse a
    ''' result and TextEdit an editable text (shown on its own page, where it can be changed). Diff
    ''' shows the line differences TextOrig → TextParse and TextEdit → TextParse: removed lines
    ''' are led by "- " (red), added ones by "+ " (green), unchanged ones by two blanks.
    ''' </summary>
    Public Class frmDiff
        Inherits Form

        Private ReadOnly mTabs As New TabControl
        Private ReadOnly mRtbOrigParse As New RichTextBox
        Private ReadOnly mRtbEditParse As New RichTextBox
        Private ReadOnly mTxtEdit As New TextBox
        Private ReadOnly mLblSummary As New Label
        Private mTextOrig As String = String.Empty
        Private mTextParse As String = String.Empty

        Public Sub New()
            MyBase.New()
            Me.Text = "Differences"
            Me.Size = New Size(800, 600)
            Me.StartPosition = FormStartPosition.CenterParent

            For Each lRtb As RichTextBox In New RichTextBox() {mRtbOrigParse, mRtbEditParse}
                lRtb.ReadOnly = True
                lRtb.WordWrap = False
                lRtb.Dock = DockStyle.Fill
                lRtb.Font = New Font(FontFamily.GenericMonospace, 9.0F)
            Next
            mTxtEdit.Multiline = True
            mTxtEdit.ScrollBars = ScrollBars.Both
            mTxtEdit.WordWrap = False
            mTxtEdit.Dock = DockStyle.Fill
            mTxtEdit.Font = New Font(FontFamily.GenericMonospace, 9.0F)

            AddPage("Original → Result", mRtbOrigParse)
            AddPage("Edited → Result", mRtbEditParse)
            AddPage("Edit", mTxtEdit)
            mTabs.Dock = DockStyle.Fill
            mLblSummary.Dock = DockStyle.Bottom
            mLblSummary.Height = 20
            Me.Controls.Add(mTabs)
            Me.Controls.Add(mLblSummary)
        End Sub

        Private Sub AddPage(ByVal iTitle As String, ByVal iContent As Control)
            Dim lPage As New TabPage(iTitle)
            lPage.Controls.Add(iContent)
            mTabs.TabPages.Add(lPage)
        End Sub

        ''' <summary>The first text of the run.</summary>
        Public Property TextOrig() As String
            Get
                Return mTextOrig
            End Get
            Set(ByVal Value As String)
                mTextOrig = If(Value, String.Empty)
            End Set
        End Property

        ''' <summary>The result text.</summary>
        Public Property TextParse() As String
            Get
                Return mTextParse
            End Get
            Set(ByVal Value As String)
                mTextParse = If(Value, String.Empty)
            End Set
        End Property

        ''' <summary>The editable text; reading it gives what the user has made of it.</summary>
        Public Property TextEdit() As String
            Get
                Return mTxtEdit.Text
            End Get
            Set(ByVal Value As String)
                mTxtEdit.Text = If(Value, String.Empty)
            End Set
        End Property

        ''' <summary>Computes the line differences and shows them on the two comparison pages.</summary>
        Public Sub Diff()
            Dim lAdded1, lRemoved1, lAdded2, lRemoved2 As Integer
            ShowDiff(mRtbOrigParse, mTextOrig, mTextParse, lAdded1, lRemoved1)
            ShowDiff(mRtbEditParse, TextEdit, mTextParse, lAdded2, lRemoved2)
            mLblSummary.Text = String.Format("Original → Result: {0} lines removed, {1} added.   Edited → Result: {2} removed, {3} added.", _
                                             lRemoved1, lAdded1, lRemoved2, lAdded2)
        End Sub

        ''' <summary>The line differences of two texts, as the lines the viewer shows.</summary>
        Friend Shared Function DiffLines(ByVal iOld As String, ByVal iNew As String) As List(Of KeyValuePair(Of ChangeType, String))
            Dim lResult As New List(Of KeyValuePair(Of ChangeType, String))
            Dim lModel As DiffPaneModel = New InlineDiffBuilder(New Differ).BuildDiffModel(If(iOld, String.Empty), If(iNew, String.Empty))
            For Each lPiece As DiffPiece In lModel.Lines
                lResult.Add(New KeyValuePair(Of ChangeType, String)(lPiece.Type, lPiece.Text))
            Next
            Return lResult
        End Function

        Private Shared Sub ShowDiff(ByVal iTarget As RichTextBox, ByVal iOld As String, ByVal iNew As String, ByRef eAdded As Integer, ByRef eRemoved As Integer)
            eAdded = 0
            eRemoved = 0
            iTarget.Clear()
            For Each lLine As KeyValuePair(Of ChangeType, String) In DiffLines(iOld, iNew)
                Dim lPrefix As String = "  "
                Dim lColor As Color = iTarget.ForeColor
                Select Case lLine.Key
                    Case ChangeType.Inserted
                        lPrefix = "+ " : lColor = Color.DarkGreen : eAdded += 1
                    Case ChangeType.Deleted
                        lPrefix = "- " : lColor = Color.DarkRed : eRemoved += 1
                End Select
                iTarget.SelectionStart = iTarget.TextLength
                iTarget.SelectionLength = 0
                iTarget.SelectionColor = lColor
                iTarget.AppendText(lPrefix & lLine.Value & vbLf)
            Next
            iTarget.SelectionStart = 0
        End Sub

    End Class

End Namespace
