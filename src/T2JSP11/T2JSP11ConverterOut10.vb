' Sets up the template to JSP 1.1 conversion as two steps, XSLT and then ENTITYMAP, and exposes
' the current text of the chain as TextOut. oOrderSteps and oTypes list the step numbers and step
' classes in the same order. InitArrays is called only after both of them and the trace switch are
' set. No XML document is produced, so XDocOut is always Nothing.
Imports com.sap.bi.et.common.BExTextServices
Imports System.ComponentModel.TypeConverter
Imports com.sap.bi.et.common.BExControls.TreeViewCached
Imports com.sap.bi.et.common.BExXMLServices
Imports System.Drawing.Drawing2D


Namespace T2JSP11
    Public Class T2JSP11ConverterOut10

        Inherits Converter
        Public Enum EnumSteps
            XSLT = 0
            ENTITYMAP = 1
        End Enum

        Public Sub New()
            MyBase.New("Template BISP to JSP11 Conversion  1.0", "CONVERTEROUT10")
            oOrderSteps = New Integer() {EnumSteps.XSLT, EnumSteps.ENTITYMAP}
            oTypes = New System.Type() {GetType(ConversionStepXSLT), GetType(ConversionStepEntityMap)}
            oTraceSW = New TraceSwitch("WADT2JSP11Conversion", "Wad T2JSP11Conversion10 ")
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
        ''' Reports a debug failure and returns Nothing, the String default, as neither of this
        ''' converter's two steps is a parser.
        ''' </summary>
        Public ReadOnly Property TextPriorParser() As String
            Get
                com.sap.bi.et.common.appl.Log.Debug.Fail("Not Relevant", "")
            End Get
        End Property

        ''' <summary>
        ''' Runs u on the current text only if no step has run yet, u follows the last one by
        ''' number, batch mode is on, or the user answers Yes. XSLT is 0 and ENTITYMAP is 1, so
        ''' ENTITYMAP right after XSLT needs no prompt.
        ''' </summary>
        Private Sub DoExecxx(ByVal u As IWADConversionStep)
            If u Is Nothing Then
            Else
                If oLastNo = -1 Then
                    Me.Reset()
                End If

                If oLastNo < 0 OrElse oLastNo + 1 = u.StepNO OrElse com.sap.bi.et.common.BExTrace.TrcBatch.TraceError OrElse (Message.MsgBox(" Last Step <> Previous Step, Continue anyway? ", MsgBoxStyle.YesNoCancel) = MsgBoxResult.Yes) Then
                    u.TextIN = oCurrText
                    u.Execute()
                    Me.oLastState = u.State
                    RaiseStatusBar("Stepid " & u.StepID & " = " & u.State.ToString)
                    Me.odtvCONVERSIONSTEPS.RowFilter = "STEPID='" & u.StepID & "'"
                    Me.odtvCONVERSIONSTEPS.Sort = "NO"
                    oLastNo = u.StepNO
                    oCurrText = u.TextOut
                End If
            End If
        End Sub

        Dim mfrmENTITYMAP As FrmConversionStepDetail

        Public mHashJSPPREFIXES As System.Collections.Hashtable

    End Class
End Namespace
