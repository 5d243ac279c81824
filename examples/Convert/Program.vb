Imports System.IO
Imports System.Windows.Forms
Imports com.sap.bi.et.wad.conv
Imports com.sap.bi.et.common

''' <summary>
''' Does the host's part of a conversion: reads a file, converts it, and writes the template.
''' Convert [--show] &lt;t3x|jsp&gt; &lt;input file&gt; &lt;output file&gt;
''' </summary>
Module Program

    Function Main(ByVal iArgs() As String) As Integer
        Dim lShow As Boolean = iArgs.Length = 4 AndAlso iArgs(0) = "--show"
        If lShow Then iArgs = iArgs.Skip(1).ToArray()
        If iArgs.Length <> 3 OrElse (iArgs(0) <> "t3x" AndAlso iArgs(0) <> "jsp") Then
            Console.Error.WriteLine("usage: Convert [--show] <t3x|jsp> <input file> <output file>")
            Return 2
        End If
        Dim lText As String = File.ReadAllText(iArgs(1))
        Dim lOut As String
        If lShow Then
            lOut = ShowDialog(iArgs(0), lText)
        Else
            lOut = RunBatch(iArgs(0), lText)
        End If
        If lOut Is Nothing Then Return 1
        If Not WADOutputFormat.ConvertToFile(WADOutputFormat.DefaultOutputFormat, lOut, iArgs(2)) Then Return 1
        Console.WriteLine("written: " & iArgs(2))
        Return 0
    End Function

    ''' <summary>
    ''' Runs the conversion with batch tracing on, so no step asks. Returns the converted text, or
    ''' Nothing when the conversion is aborted.
    ''' </summary>
    Private Function RunBatch(ByVal iKind As String, ByVal iText As String) As String
        BExTrace.TrcBatch.Level = TraceLevel.Error
        Dim lConv As IWADConversionDetails
        If iKind = "t3x" Then lConv = New T32T.T32TConverterIn10 Else lConv = New J2T.J2TConverterIn10
        If Converted(lConv, iText) Then Return lConv.TextOut
        Return Nothing
    End Function

    ''' <summary>
    ''' Converts the text and prints each step's number, id and state, then the result.
    ''' </summary>
    Private Function Converted(ByVal iConv As IWADConversionDetails, ByVal iText As String) As Boolean
        iConv.TextIN = iText
        Dim lResult As IWADConversion.EnumConversionResult = iConv.Convert()
        For i As Integer = 0 To 2 * iConv.NoSteps - 1
            Dim lStep As IWADConversionStep = iConv.ConvStep(i)
            If lStep IsNot Nothing Then Console.WriteLine(lStep.StepNO & " " & lStep.StepID & " " & lStep.State.ToString)
        Next
        Console.WriteLine(lResult.ToString)
        Return lResult = IWADConversion.EnumConversionResult.Success
    End Function

    ''' <summary>
    ''' Opens the conversion dialog as the host does and returns the converted text once the user
    ''' has converted and closed it with OK.
    ''' </summary>
    Private Function ShowDialog(ByVal iKind As String, ByVal iText As String) As String
        Application.EnableVisualStyles()
        Dim lForm As New Form With {.Text = "Convert", .Size = New Drawing.Size(900, 700)}
        If iKind = "t3x" Then
            Dim lConv As New T32T.T32TConverterIn10
            Dim lShort As New CtlConversionShort With {.Dock = DockStyle.Top}
            Dim lVerbose As New WADctlConversionVerbose With {.Dock = DockStyle.Fill}
            Dim lConvert As New Button With {.Text = "Convert", .Dock = DockStyle.Bottom}
            lShort.Converter = lConv
            lShort.TextIn = iText
            lVerbose.Converter = lConv
            AddHandler lConvert.Click, Sub()
                                           If lShort.Execute() Then lForm.DialogResult = DialogResult.OK
                                       End Sub
            lForm.Controls.AddRange(New Control() {lVerbose, lShort, lConvert})
            If lForm.ShowDialog() <> DialogResult.OK Then Return Nothing
            Return lShort.TextOut
        End If
        Dim lConvJ As New J2T.J2TConverterIn10
        Dim lShortJ As New CtlWadConversionShort With {.Dock = DockStyle.Top}
        Dim lVerboseJ As New WADctlConversionInVerbose With {.Dock = DockStyle.Fill}
        lShortJ.ConverterIn10 = lConvJ
        lShortJ.TextIn = iText
        lVerboseJ.ConverterIn10 = lConvJ
        lForm.Controls.AddRange(New Control() {lVerboseJ, lShortJ})
        If lForm.ShowDialog() <> DialogResult.OK Then Return Nothing
        Return lShortJ.TextOut
    End Function

End Module
