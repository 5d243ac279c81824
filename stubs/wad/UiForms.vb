' Stand-in for the host program's control wrappers (namespace com.sap.bi.et.wad.ui.Forms).
' Each wrapper is the Windows Forms control of the same name. Button also carries the three
' properties the designers set on the host's button (Appearance, ComboEditBackColor,
' UseVisualStyle); they are kept and turn into the plain button's look where it has one.

Namespace com.sap.bi.et.wad.ui.Forms

    ''' <summary>Base of the library's controls: a Windows Forms UserControl.</summary>
    Public Class UserControl
        Inherits System.Windows.Forms.UserControl
    End Class

    ''' <summary>A Windows Forms Button with the host button's designer properties.</summary>
    Public Class Button
        Inherits System.Windows.Forms.Button

        Private mAppearance As Syncfusion.Windows.Forms.ButtonAppearance = Syncfusion.Windows.Forms.ButtonAppearance.Classic
        Private mComboEditBackColor As System.Drawing.Color = System.Drawing.Color.Empty
        Private mUseVisualStyle As Boolean = True

        ''' <summary>
        ''' Drawing style. Classic draws the standard button; the others draw it flat, as the
        ''' plain button has no other looks.
        ''' </summary>
        Public Property Appearance() As Syncfusion.Windows.Forms.ButtonAppearance
            Get
                Return mAppearance
            End Get
            Set(ByVal Value As Syncfusion.Windows.Forms.ButtonAppearance)
                mAppearance = Value
                If Value <> Syncfusion.Windows.Forms.ButtonAppearance.Classic AndAlso Me.FlatStyle = FlatStyle.Standard Then
                    Me.FlatStyle = FlatStyle.Flat
                End If
            End Set
        End Property

        ''' <summary>Back colour of the button when it is part of a combo edit; kept only.</summary>
        Public Property ComboEditBackColor() As System.Drawing.Color
            Get
                Return mComboEditBackColor
            End Get
            Set(ByVal Value As System.Drawing.Color)
                mComboEditBackColor = Value
            End Set
        End Property

        ''' <summary>Whether the button is drawn with the system's visual styles.</summary>
        Public Property UseVisualStyle() As Boolean
            Get
                Return mUseVisualStyle
            End Get
            Set(ByVal Value As Boolean)
                mUseVisualStyle = Value
                Me.UseVisualStyleBackColor = Value
            End Set
        End Property
    End Class

    ''' <summary>A Windows Forms Label.</summary>
    Public Class Label
        Inherits System.Windows.Forms.Label
    End Class

    ''' <summary>A label whose text is also its accessible name.</summary>
    Public Class AccessibleLabel
        Inherits Label

        Protected Overrides Sub OnTextChanged(ByVal e As System.EventArgs)
            Me.AccessibleName = Me.Text
            MyBase.OnTextChanged(e)
        End Sub
    End Class

    ''' <summary>A Windows Forms TextBox.</summary>
    Public Class TextBox
        Inherits System.Windows.Forms.TextBox
    End Class

    ''' <summary>A Windows Forms Panel.</summary>
    Public Class Panel
        Inherits System.Windows.Forms.Panel
    End Class

    ''' <summary>A Windows Forms ComboBox.</summary>
    Public Class ComboBox
        Inherits System.Windows.Forms.ComboBox
    End Class

    ''' <summary>A Windows Forms CheckBox.</summary>
    Public Class CheckBox
        Inherits System.Windows.Forms.CheckBox
    End Class

    ''' <summary>A Windows Forms Timer (raises Tick on the UI thread).</summary>
    Public Class Timer
        Inherits System.Windows.Forms.Timer

        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>Creates the timer and adds it to the container, which disposes it.</summary>
        Public Sub New(ByVal iContainer As System.ComponentModel.IContainer)
            MyBase.New(iContainer)
        End Sub
    End Class

    ''' <summary>A Windows Forms RichTextBox.</summary>
    Public Class RichTextBox
        Inherits System.Windows.Forms.RichTextBox
    End Class

    ''' <summary>A Windows Forms GroupBox.</summary>
    Public Class GroupBox
        Inherits System.Windows.Forms.GroupBox
    End Class

    ''' <summary>A Windows Forms DataGrid.</summary>
    Public Class DataGrid
        Inherits System.Windows.Forms.DataGrid
    End Class

End Namespace
