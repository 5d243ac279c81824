Imports com.sap.bi.et.common.BExTextServices
Imports System.ComponentModel.TypeConverter
Imports com.sap.bi.et.common.BExControls.TreeViewCached
Imports com.sap.bi.et.common.BExXMLServices
Imports System.Drawing.Drawing2D
Imports com.sap.bi.et.wad.conv.NOOP

Namespace NOOP
    ''' <summary>
    ''' Has no steps, so TextOut returns the current text unchanged and XDocOut is always Nothing.
    ''' </summary>
    Public Class NOOPConverter10
        Inherits Converter
        Public Enum EnumSteps
            NOOP = 1
            NOOPNONE = 111
        End Enum

        Public Sub New()
            MyBase.New("NOOP No Operation", "NOOPCONVERTER10")
            ' The step order and type lists are both set to empty arrays before InitArrays runs,
            ' so the converter is set up with no steps at all.
            oOrderSteps = New Integer() {}
            oTypes = New System.Type() {}
            ' Trace output for this converter is controlled by the "WADNOOPConversion" switch.
            oTraceSW = New TraceSwitch("WADNOOPConversion", "Wad Dummy Conversion")
            InitArrays()
        End Sub
        Public ReadOnly Property TextOut() As String
            Get
                Return Me.oCurrText
            End Get
        End Property
        Public ReadOnly Property XDocOut() As com.sap.bi.et.common.BExXMLServices.BExXMLDoc
            Get
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' Reading this property reports "Not Relevant" through the debug log's Fail call. No value
        ''' is assigned, so under Visual Basic rules the getter yields Nothing.
        ''' </summary>
        Public ReadOnly Property TextPriorParser() As String
            Get
                com.sap.bi.et.common.appl.Log.Debug.Fail("Not Relevant", "")
            End Get
        End Property

    End Class
End Namespace
