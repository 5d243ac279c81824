' Stand-in for the host program's common library: global helpers
' (com.sap.bi.et.common: BExGUID, BExGlobal, BExSharedImageList, BExXThree).
Imports System.IO

Namespace com.sap.bi.et.common

    ''' <summary>Short unique ids.</summary>
    Public Class BExGUID

        Private Const cDigits As String = "0123456789ABCDEFGHIJKLMNOPQRSTUVWXYZ"

        ''' <summary>
        ''' A new GUID written in base 36 (digits and capital letters), always 25 characters long,
        ''' so it can be part of a script variable name.
        ''' </summary>
        Public Shared Function GetGuid25() As String
            Dim lBytes() As Byte = Guid.NewGuid.ToByteArray
            ' the 16 bytes as one big-endian number, divided by 36 digit by digit
            Array.Reverse(lBytes)
            Dim lChars(24) As Char
            For i As Integer = 24 To 0 Step -1
                Dim lRem As Integer = 0
                For j As Integer = 0 To lBytes.Length - 1
                    Dim lCur As Integer = lRem * 256 + lBytes(j)
                    lBytes(j) = CByte(lCur \ 36)
                    lRem = lCur Mod 36
                Next
                lChars(i) = cDigits(lRem)
            Next
            Return New String(lChars)
        End Function

    End Class

    ''' <summary>Dialog set-up shared by the host's dialogs and controls.</summary>
    Public Class BExGlobal

        ''' <summary>
        ''' Applies the standard dialog font to iControl (its children inherit it unless they set
        ''' their own). iHelp, when it is a HelpProvider, is shown on iControl. With iWithChildren
        ''' True, children that set their own font get the standard family too (size and style kept).
        ''' The last two flags (iSizable, iCenter) apply only to a Form: a sizable border and a
        ''' place in the middle of its parent.
        ''' </summary>
        Public Shared Sub InitDialog(ByVal iControl As Control, ByVal iHelp As Object, ByVal iFont As Boolean, _
                                     ByVal iWithChildren As Boolean, ByVal iSizable As Boolean, ByVal iCenter As Boolean)
            If iControl Is Nothing Then Return
            Dim lFont As Font = SystemFonts.DialogFont
            If iFont AndAlso lFont IsNot Nothing Then
                iControl.Font = lFont
                If iWithChildren Then ApplyFamily(iControl, lFont.FontFamily)
            End If
            Dim lHelp As HelpProvider = TryCast(iHelp, HelpProvider)
            If lHelp IsNot Nothing Then lHelp.SetShowHelp(iControl, True)
            Dim lForm As Form = TryCast(iControl, Form)
            If lForm IsNot Nothing Then
                If iSizable Then lForm.FormBorderStyle = FormBorderStyle.Sizable
                If iCenter Then lForm.StartPosition = FormStartPosition.CenterParent
            End If
        End Sub

        Private Shared Sub ApplyFamily(ByVal iParent As Control, ByVal iFamily As FontFamily)
            For Each lChild As Control In iParent.Controls
                If lChild.Font.FontFamily.Name <> iFamily.Name Then
                    lChild.Font = New Font(iFamily, lChild.Font.Size, lChild.Font.Style)
                End If
                ApplyFamily(lChild, iFamily)
            Next
        End Sub

    End Class

    ''' <summary>The host's shared image lists.</summary>
    Public Class BExSharedImageList

        ''' <summary>Highest image index the files use.</summary>
        Private Const cLastIndex As Integer = 560
        Private Shared sSmall As ImageList
        Private Shared ReadOnly sLock As New Object

        ''' <summary>
        ''' The 16 x 16 image list. The host's icons are not available, so every index up to 560
        ''' holds a blank (transparent) placeholder.
        ''' </summary>
        Public Shared ReadOnly Property SmallImageList() As ImageList
            Get
                SyncLock sLock
                    If sSmall Is Nothing Then
                        Dim lList As New ImageList
                        lList.ImageSize = New Size(16, 16)
                        lList.ColorDepth = ColorDepth.Depth32Bit
                        Dim lBlank As New Bitmap(16, 16)
                        For i As Integer = 0 To cLastIndex
                            lList.Images.Add(lBlank)
                        Next
                        sSmall = lList
                    End If
                    Return sSmall
                End SyncLock
            End Get
        End Property

    End Class

    ''' <summary>Pages of the host's browser panes.</summary>
    Public Class BExXThree

        ''' <summary>
        ''' The file: URL of a local page that says the error list could not be shown. The page is
        ''' written below the trace root.
        ''' </summary>
        Public Shared Function ErrorURL() As String
            Dim lFile As String = BExFileServices.GetTraceDirFullRoot() & "errorlist_unavailable.html"
            BExFileServices.StringToFileFN(lFile, _
                "<html><head><meta charset=""utf-8""/><title>Errors</title></head>" & _
                "<body><p>The error list could not be shown.</p></body></html>")
            Return New Uri(lFile).AbsoluteUri
        End Function

    End Class

End Namespace
