Imports System.IO
Imports System.Text
Imports Xunit
Imports com.sap.bi.et.wad.conv
Imports com.sap.bi.et.common

''' <summary>
''' Writing a template out: WADConverterFactory.OutputConvert and WADOutputFormat.ConvertToFile.
''' </summary>
Public Class OutputTests

    ''' <summary>
    ''' The template has a single-quoted namespace declaration and a numeric character reference
    ''' inside a comment. A converter that reparses the XML visibly changes both, while NOOP must
    ''' return the text unchanged.
    ''' </summary>
    Private Const cTemplate As String = "<bi:bisp xmlns:bi='urn:t'><p>a<!--&#160;--></p></bi:bisp>"

    Public Sub New()
        ' xUnit builds a new instance for each test, so the shared batch trace level is lowered to
        ' Error before every test; being static, the level also holds for whatever runs
        ' afterwards.
        BExTrace.TrcBatch.Level = TraceLevel.Error
    End Sub

    <Fact>
    Public Sub NoopReturnsTheTextUnchanged()
        Dim lOut As String = Nothing
        Assert.True(WADConverterFactory.OutputConvert(WADConverterFactory.EnumWADOutputConversions.NOOP, cTemplate, lOut))
        Assert.Equal(cTemplate, lOut)
        ' Two calls for NOOP must return the very same converter object, so the factory hands out
        ' one cached default converter for NOOP rather than building a new one each time.
        Assert.Same(WADConverterFactory.GetDefaultOutputConverter(WADConverterFactory.EnumWADOutputConversions.NOOP),
                    WADConverterFactory.GetDefaultOutputConverter(WADConverterFactory.EnumWADOutputConversions.NOOP))
    End Sub

    <Fact>
    Public Sub T2JSP11RewritesTheXmlAndMapsTheSpaceEntity()
        Dim lOut As String = Nothing
        Assert.True(WADConverterFactory.OutputConvert(WADConverterFactory.EnumWADOutputConversions.T2JSP11, cTemplate, lOut))
        ' Worked example: xmlns:bi='urn:t' comes back as xmlns:bi="urn:t", and &#160; inside the
        ' comment comes back as &nbsp;, while the element structure and text stay as they were.
        Assert.Equal("<bi:bisp xmlns:bi=""urn:t""><p>a<!--&nbsp;--></p></bi:bisp>", lOut)
    End Sub

    <Fact>
    Public Sub NIYFailsAndLeavesTheOutText()
        Dim lOut As String = "before"
        ' The out parameter is passed ByRef. A failing conversion returns False and leaves
        ' "before" untouched rather than writing Nothing or an empty string into it.
        Assert.False(WADConverterFactory.OutputConvert(WADConverterFactory.EnumWADOutputConversions.NIY, cTemplate, lOut))
        Assert.Equal("before", lOut)
    End Sub

    <Fact>
    Public Sub ConvertToFileWritesInTheFormatsEncodingAndOverwrites()
        Dim lFile As String = Path.GetTempFileName()
        Assert.True(WADOutputFormat.ConvertToFile(WADOutputFormat.EnumFormats.BISPUTF8, "<a>ä</a>", lFile))
        ' Only the first three bytes are checked. EF BB BF is the UTF-8 byte order mark, which
        ' BISPUTF8 writes before the text.
        Assert.Equal(New Byte() {&HEF, &HBB, &HBF}, File.ReadAllBytes(lFile).Take(3).ToArray())
        Assert.True(WADOutputFormat.ConvertToFile(WADOutputFormat.EnumFormats.BISPLENC, "<b>ö</b>", lFile))
        ' The whole file is compared with the local encoding's preamble followed by the encoded
        ' text, so the earlier UTF-8 content must have been replaced, not kept or appended.
        Assert.Equal(Encoding.Default.GetPreamble().Concat(Encoding.Default.GetBytes("<b>ö</b>")).ToArray(), File.ReadAllBytes(lFile))
        File.Delete(lFile)
    End Sub

    <Fact>
    Public Sub ConvertToFileFailures()
        ' A missing folder becomes a status bar message.
        Dim lLog As New StringWriter
        Dim lListener As New TextWriterTraceListener(lLog)
        ' The listener collects whatever is written through Trace during the failing call. It is
        ' removed before the asserts, so a failed assert cannot leave it attached for later tests.
        Trace.Listeners.Add(lListener)
        ' A fresh GUID folder name under the temp path makes sure the folder does not exist, so
        ' the write has to fail.
        Dim lMissing As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid.ToString("N"), "t.bisp")
        Assert.False(WADOutputFormat.ConvertToFile(WADOutputFormat.EnumFormats.BISPUTF8, "<a/>", lMissing))
        Trace.Listeners.Remove(lListener)
        Assert.Contains("STATUSBAR Error_method", lLog.ToString)
        Assert.Contains(lMissing, lLog.ToString)

        ' A failed conversion writes nothing and leaves the existing file.
        Dim lField As Reflection.FieldInfo = GetType(WADOutputFormat).GetField("smOutputConverterEnums", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static)
        ' Reflection returns the class's own array, so writing into it changes the
        ' format-to-conversion table that ConvertToFile reads. Index 0 is the entry used by
        ' BISPUTF8, as the failing call below shows.
        Dim lEnums() As WADConverterFactory.EnumWADOutputConversions = CType(lField.GetValue(Nothing), WADConverterFactory.EnumWADOutputConversions())
        Dim lFile As String = Path.GetTempFileName()
        File.WriteAllText(lFile, "old")
        lEnums(0) = WADConverterFactory.EnumWADOutputConversions.NIY
        Try
            Assert.False(WADOutputFormat.ConvertToFile(WADOutputFormat.EnumFormats.BISPUTF8, "<a/>", lFile))
        Finally
            ' This is restored in Finally because the table is shared; leaving NIY in it would
            ' make every later BISPUTF8 write in the run fail.
            lEnums(0) = WADConverterFactory.EnumWADOutputConversions.NOOP
        End Try
        Assert.Equal("old", File.ReadAllText(lFile))
        File.Delete(lFile)
    End Sub

    <Fact>
    Public Sub FilterListAndUndefinedIndexFallBack()
        ' Each format contributes a label|pattern pair, giving two entries. Filter index 1 maps to
        ' BISPLENC, and an index past the list, such as 7, falls back to BISPUTF8.
        Assert.Equal("Bisp (UTF-8) |*.bisp|Bisp (Local Encoding) |*.bisp", WADOutputFormat.FilterStrings())
        Assert.Equal(WADOutputFormat.EnumFormats.BISPLENC, WADOutputFormat.FilterIndex2OutputFormat(1))
        Assert.Equal(WADOutputFormat.EnumFormats.BISPUTF8, WADOutputFormat.FilterIndex2OutputFormat(7))
    End Sub

    <Fact>
    Public Sub DefaultOutputFormatSurvivesAFreshRead()
        WADOutputFormat.DefaultOutputFormat = WADOutputFormat.EnumFormats.BISPLENC
        ' Rerunning the shared constructor rebuilds the class's static state as on a fresh start,
        ' so the default must be read back from where the setter stored it.
        GetType(WADOutputFormat).TypeInitializer.Invoke(Nothing, Nothing)
        Assert.Equal(WADOutputFormat.EnumFormats.BISPLENC, WADOutputFormat.DefaultOutputFormat)
        ' The default is put back so that later tests start from BISPUTF8.
        WADOutputFormat.DefaultOutputFormat = WADOutputFormat.EnumFormats.BISPUTF8
    End Sub

    <Fact>
    Public Sub FormatsWithoutATableEntryFailOrFallBack()
        Dim lFile As String = Path.GetTempFileName()
        ' HTMLUTF8 has no entry in the conversion table, so ConvertToFile returns False instead of
        ' writing.
        Assert.False(WADOutputFormat.ConvertToFile(WADOutputFormat.EnumFormats.HTMLUTF8, "<a/>", lFile))
        File.Delete(lFile)
        ' Index 2 is one past the two filter entries and takes the same BISPUTF8 fallback as 7.
        Assert.Equal(WADOutputFormat.EnumFormats.BISPUTF8, WADOutputFormat.FilterIndex2OutputFormat(2))
        WADOutputFormat.DefaultOutputFormat = WADOutputFormat.EnumFormats.JSP11UTF8
        GetType(WADOutputFormat).TypeInitializer.Invoke(Nothing, Nothing)
        ' JSP11UTF8 is stored as the default, but it has no table entry, so BISPUTF8 replaces it
        ' when the static state is rebuilt.
        Assert.Equal(WADOutputFormat.EnumFormats.BISPUTF8, WADOutputFormat.DefaultOutputFormat)
        WADOutputFormat.DefaultOutputFormat = WADOutputFormat.EnumFormats.BISPUTF8
    End Sub

End Class
