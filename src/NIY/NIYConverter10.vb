Imports com.sap.bi.et.common.BExTextServices
Imports System.ComponentModel.TypeConverter
Imports com.sap.bi.et.common.BExControls.TreeViewCached
Imports com.sap.bi.et.common.BExXMLServices
Imports System.Drawing.Drawing2D
Imports com.sap.bi.et.wad.conv.NIY

Namespace NIY
    ''' <summary>
    ''' A converter that is not implemented: its one step, NIY (see NIYConverter10.Steps.vb), passes
    ''' the text through, and ExecuteStep returns False, so a run ends Aborted.
    ''' </summary>
    Partial Public Class NIYConverter10
        Inherits Converter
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

        Public ReadOnly Property TextPriorParser() As String
            Get
                ' Reports a debug failure and yields Nothing.
                com.sap.bi.et.common.appl.Log.Debug.Fail("Not Relevant", "")
            End Get
        End Property

        ''' <summary>
        ''' Always shows the message and returns Aborted, whatever the input.
        ''' </summary>
        Public Function Convert() As IWADConversion.EnumConversionResult
            Message.MsgBox("This Conversion is not Implemented Yet and will therefore fail now!", , "NIY")
            Return IWADConversion.EnumConversionResult.Aborted
        End Function

    End Class
End Namespace
