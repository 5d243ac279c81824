Imports Xunit
Imports com.sap.bi.et.wad.conv
Imports com.sap.bi.et.common

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The conversion framework (Converter, ConversionStep and the step log) through the library's own
''' converters.
''' </summary>
Public Class FrameworkTests

    ''' <summary>
    ''' Batch tracing is a shared setting, so each test sets it back to Error; the assembly
    ''' attribute above runs tests one at a time so they do not race on it.
    ''' </summary>
    Public Sub New()
        BExTrace.TrcBatch.Level = TraceLevel.Error
    End Sub

    <Fact>
    Public Sub ConverterWithoutStepsPassesTextWithLineFeeds()
        Dim lConv As New NOOP.NOOPConverter10
        lConv.TextIN = "a" & vbCrLf & "b"
        ' With no steps, Convert still reports Success and turns each CR LF into LF, so "a", CR
        ' LF, "b" comes out as "a", LF, "b".
        Assert.Equal(IWADConversion.EnumConversionResult.Success, lConv.Convert())
        Assert.Equal("a" & vbLf & "b", lConv.TextOut)
    End Sub

    <Fact>
    Public Sub ConvertStopsAtFirstStepNotExecuted()
        Dim lConv As New T2JSP11.T2JSP11ConverterOut10
        lConv.TraceSW.Level = TraceLevel.Error
        lConv.TextIN = "<a>&#160;"
        ' Convert aborts here; step 1 staying Initial shows it does not go on past a step that did
        ' not execute.
        Assert.Equal(IWADConversion.EnumConversionResult.Aborted, lConv.Convert())
        Assert.NotEqual(IWADConversion.EnumState.Executed, lConv.ConvStep(0).State)
        Assert.Equal(IWADConversion.EnumState.Initial, lConv.ConvStep(1).State)
    End Sub

    <Fact>
    Public Sub StepLogRowsAreNumberedAndReplacedOnRerun()
        Dim lConv As New T2JSP11.T2JSP11ConverterOut10
        lConv.TraceSW.Level = TraceLevel.Verbose
        lConv.TextIN = "x&#160;y&#160;"
        ' Step 1 writes one log row per replacement: "x&#160;y&#160;" gives two rows, and the
        ' first row's AFTER has only the first entity replaced.
        Assert.True(lConv.ExecuteStep(1))
        Dim lRows() As DataRow = lConv.DtaStepList.Select("STEPNO = 1", "NO")
        Assert.Equal(2, lRows.Length)
        Assert.Equal("x&#160;y&#160;", lRows(0)("PRIOR"))
        Assert.Equal("x&nbsp;y&#160;", lRows(0)("AFTER"))
        Assert.Equal("x&nbsp;y&nbsp;", lConv.TextOut)

        ' A rerun replaces the step's rows; below Verbose the texts are blanked.
        lConv.TraceSW.Level = TraceLevel.Info
        ' Below Verbose the rerun still writes two rows, but their PRIOR text is blank.
        lConv.TextIN = "x&#160;y&#160;"
        lConv.ExecuteStep(1)
        lRows = lConv.DtaStepList.Select("STEPNO = 1", "NO")
        Assert.Equal(2, lRows.Length)
        Assert.Equal("", lRows(0)("PRIOR"))

        ' Rows are numbered from 1 in recording order.
        Dim lJ2T As New J2T.J2TConverterIn10
        lJ2T.TraceSW.Level = TraceLevel.Info
        lJ2T.TextIN = "<%@ taglib uri=""a"" prefix=""x"" %>" & vbLf & "<%@ taglib uri=""b"" prefix=""y"" %>"
        lJ2T.ExecuteStep(1)
        ' Two taglib directives give log rows numbered 1 and 2.
        Assert.Equal(New Integer() {1, 2}, lJ2T.DtaStepList.Select("", "NO").Select(Function(r) CInt(r("NO"))).ToArray())

        ' A step's run drops the rows of every later step.
        lConv.TextIN = "<a/>"
        ' Running step 0 clears the log rows of step 1.
        lConv.ExecuteStep(0)
        Assert.Empty(lConv.DtaStepList.Select("STEPNO = 1"))
    End Sub

    <Fact>
    Public Sub LibraryItemsStartANewTableOnceHandedOut()
        Converter.AddLibraryItem("ITEM_A", "RWI_A")
        ' GetLibraryItems hands out the current table and starts a new one, so ITEM_B lands only
        ' in the second table.
        Dim lFirst As Hashtable = Converter.GetLibraryItems()
        Converter.AddLibraryItem("ITEM_B", "RWI_B")
        Assert.Equal(1, lFirst.Count)
        Assert.True(lFirst.ContainsKey("ITEM_A"))
        Dim lSecond As Hashtable = Converter.GetLibraryItems()
        Assert.Equal(1, lSecond.Count)
        Assert.True(lSecond.ContainsKey("ITEM_B"))
    End Sub

End Class
