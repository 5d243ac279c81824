Imports System.Xml
Imports Xunit
Imports com.sap.bi.et.wad.conv
Imports com.sap.bi.et.common

''' <summary>
''' The 3.x template conversion (T32T.T32TConverterIn10) against the server stand-in's repository
''' (template WADTEST_3X: library item LIB_TABLE_1, chart customizing of CHART_1).
''' </summary>
Public Class T32TTests

    ''' <summary>
    ''' These are the namespace URIs of the bi tags and of the HTML elements. Load binds them to the
    ''' prefixes bi and h, and Bisp declares them on its root.
    ''' </summary>
    Private Const cBI As String = "http://xml.sap.com/2005/01/bi/wad/bisp"
    Private Const cH As String = "http://www.w3.org/TR/REC-html40"

    ''' <summary>
    ''' CodeBase is a file URI, so Uri.LocalPath turns it into a plain path. The repository is the
    ''' data/repository folder next to the assembly that holds CommunicationFactory.
    ''' </summary>
    Private Shared ReadOnly sRepository As String = IO.Path.Combine(IO.Path.GetDirectoryName(New Uri(
        GetType(com.sap.bi.et.Communication.CommunicationFactory).Assembly.CodeBase).LocalPath), "data", "repository")

    Public Sub New()
        BExTrace.TrcBatch.Level = TraceLevel.Error
        ' This is set on each test instance, because xUnit creates one per test and
        ' ChartCustomizingAfterLeadingZeroBytesIsTakenWhole points the variable elsewhere for its
        ' own run.
        Environment.SetEnvironmentVariable("WAD_SERVER_REPOSITORY", sRepository)
        ' library items recorded by an earlier conversion are handed out, so this one starts anew
        Converter.GetLibraryItems()
    End Sub

    ''' <summary>An older template with all the object blocks, tags and paths the conversion treats.</summary>
    Private Const cTemplate As String =
        "<!DOCTYPE HTML PUBLIC ""-//W3C//DTD HTML 4.0 Transitional//EN"">" & vbCrLf &
        "<HTML><HEAD><TITLE>Sales</TITLE></HEAD><BODY>" & vbCrLf &
        "<object><param name=""OWNER"" value=""SAP_BW""><param name=""CMD"" value=""SET_DATA_PROVIDER"">" &
        "<param name=""NAME"" value=""DP_1""><param name=""QUERY"" value=""Q1"">" &
        "<param name=""FILTER_IOBJNM_1"" value=""0CALYEAR""><param name=""FILTER_VALUE_1"" value=""2004"">DATA_PROVIDER: DP_1</object>" & vbCrLf &
        "<object><param name=""OWNER"" value=""SAP_BW""><param name=""CMD"" value=""SET_PROPERTIES"">" &
        "<param name=""TEMPLATE_ID"" value=""WADTEST_3X"">TEMPLATE PROPERTIES</object>" & vbCrLf &
        "<object><param name=""OWNER"" value=""SAP_BW""><param name=""CMD"" value=""GET_ITEM""><param name=""NAME"" value=""TABLE_1"">" &
        "<param name=""ITEM_CLASS"" value=""CL_RSR_WWW_ITEM_GRID""><param name=""DATA_PROVIDER"" value=""DP_1"">ITEM: TABLE_1</object>" & vbCrLf &
        "<object><param name=""OWNER"" value=""SAP_BW""><param name=""CMD"" value=""GET_ITEM""><param name=""NAME"" value=""LIB_1"">" &
        "<param name=""ITEM_ID"" value=""LIB_TABLE_1"">ITEM: LIB_1</object>" & vbCrLf &
        "<object><param name=""OWNER"" value=""SAP_BW""><param name=""CMD"" value=""GET_ITEM""><param name=""NAME"" value=""CHART_1"">" &
        "<param name=""ITEM_CLASS"" value=""CL_RSR_WWW_ITEM_CHART""><param name=""DATA_PROVIDER"" value=""DP_1"">ITEM: CHART_1</object>" & vbCrLf &
        "<p><img src=""/sap/bw/mime/BEx/Icons/logo.gif""><a href=""<SAP_BW_URL DATA_PROVIDER=""DP_1"" CMD=""RESET"">"">Reset</a></p>" & vbCrLf &
        "<p><SAP_BW_TEXT PROGRAM=""ZPROG"" KEY=""ZKEY""></p>" & vbCrLf &
        "</BODY></HTML>"

    ''' <summary>
    ''' Only TextIN is set and no step has run yet, so each test chooses whether to call Convert,
    ''' ExecuteStep or a step's own Execute.
    ''' </summary>
    Private Shared Function NewConverter(ByVal iText As String) As T32T.T32TConverterIn10
        Dim lConv As New T32T.T32TConverterIn10
        lConv.TextIN = iText
        Return lConv
    End Function

    ''' <summary>Runs one step alone on the given text and returns its output.</summary>
    Private Shared Function RunStep(ByVal iNo As Integer, ByVal iText As String) As String
        Dim lConv As T32T.T32TConverterIn10 = NewConverter(iText)
        ' A step executed without its predecessors works on the converter's TextIN. That is what
        ' lets a single step be tested on hand-written input.
        Assert.True(lConv.ExecuteStep(iNo))
        Return lConv.ConvStep(iNo).TextOut
    End Function

    ''' <summary>
    ''' XPath 1.0 has no default namespace. The HTML elements, which sit in the default namespace
    ''' that Bisp declares, can only be selected through the h prefix registered here; cc serves the
    ''' chart customizing element.
    ''' </summary>
    Private Shared Function Load(ByVal iText As String, ByRef eNs As XmlNamespaceManager) As XmlDocument
        Dim lDoc As New XmlDocument
        lDoc.LoadXml(iText)
        eNs = New XmlNamespaceManager(lDoc.NameTable)
        eNs.AddNamespace("bi", cBI)
        eNs.AddNamespace("h", cH)
        eNs.AddNamespace("cc", "http://xml.sap.com/2005/01/graphics/chartengine/cu")
        Return lDoc
    End Function

    Private Shared Function Bisp(ByVal iBody As String) As String
        ' The html, head and body wrapper gives the steps a body to insert comments and variables
        ' into. The default namespace puts every unprefixed element under cH.
        Return "<bi:bisp xmlns:bi=""" & cBI & """ xmlns=""" & cH & """><html><head/><body>" & iBody & "</body></html></bi:bisp>"
    End Function

    <Fact>
    Public Sub ConvertTurnsAnOlderTemplateIntoTheTemplateXml()
        Dim lConv As T32T.T32TConverterIn10 = NewConverter(cTemplate)
        ' Convert runs the step chain and reports Success only when no step aborted.
        Assert.Equal(IWADConversion.EnumConversionResult.Success, lConv.Convert())

        ' READXML's document stays the converter's document; the result is the last step's text.
        Assert.NotNull(lConv.XDocOut)
        ' Convert leaves UNFOLDTEXTBWURL unrun, so the URL markers made by masking stay in the
        ' output, as the href check further down shows.
        Assert.Equal(IWADConversion.EnumState.Initial, lConv.ConvStep(T32T.T32TConverterIn10.EnumSteps.UNFOLDTEXTBWURL).State)
        Dim lNs As XmlNamespaceManager = Nothing
        ' TextOut is read through IWADConversion, the interface the converter implements.
        Dim lDoc As XmlDocument = Load(CType(lConv, IWADConversion).TextOut, lNs)

        Assert.Equal("bi:bisp", lDoc.DocumentElement.Name)
        Assert.Equal(cH, lDoc.DocumentElement.GetAttribute("xmlns"))
        Assert.NotNull(lDoc.SelectSingleNode("/bi:bisp/h:html/h:head/h:meta[@http-equiv='Content-Type']", lNs))
        ' The data provider's FILTER_IOBJNM_1 object parameter is folded into entry 1 of
        ' FILTER_COLLECTION, with the suffix moved into the index attribute.
        Assert.Equal("0CALYEAR", lDoc.SelectSingleNode("//bi:data_provider[@name='DP_1']/bi:param[@name='FILTER_COLLECTION']" &
            "/bi:param[@name='FILTER'][@index='1']/bi:param[@name='FILTER_IOBJNM']/@value", lNs).Value)
        ' The SET_PROPERTIES object becomes an item of type CL_RSR_WWW_TEMPLATE_PROPERTIES that
        ' keeps its TEMPLATE_ID.
        Assert.Equal("WADTEST_3X", lDoc.SelectSingleNode("//bi:item[@type='CL_RSR_WWW_TEMPLATE_PROPERTIES']/bi:param[@name='TEMPLATE_ID']/@value", lNs).Value)
        Assert.NotNull(lDoc.SelectSingleNode("//bi:item[@name='TABLE_1'][@type='CL_RSR_WWW_ITEM_GRID']/bi:param[@name='DATA_PROVIDER'][@value='DP_1']", lNs))

        ' the library item is typed from the server and recorded as reusable item
        Dim lLib As XmlElement = CType(lDoc.SelectSingleNode("//bi:item[@name='LIB_1']", lNs), XmlElement)
        ' LIB_1 names no ITEM_CLASS. Its type is looked up for LIB_TABLE_1 in the repository, and
        ' the ITEM_ID value is kept as the webitem attribute.
        Assert.Equal("CL_RSR_WWW_ITEM_GRID", lLib.GetAttribute("type"))
        Assert.Equal("LIB_TABLE_1", lLib.GetAttribute("webitem"))
        ' ContainsRWI is shared state on Converter, and it is set once a reusable item has been
        ' met.
        Assert.True(Converter.ContainsRWI)

        Assert.NotNull(lDoc.SelectSingleNode("//bi:item[@name='CHART_1']/bi:param[@name='CHART_CUSTOMIZING']/cc:SAPChartCustomizing", lNs))
        Assert.NotNull(lDoc.SelectSingleNode("//h:img[@src='bwmimerep:///sap/bw/mime/BEx/Icons/logo.gif']", lNs))
        ' The href still holds the masked marker because the unfolding step did not run.
        Assert.StartsWith("[SAP_BW_URL:", lDoc.SelectSingleNode("//h:a/@href", lNs).Value)
        ' Step 1's own output is checked because the DOCTYPE is removed there, before the text is
        ' parsed as XML.
        Assert.DoesNotContain("DOCTYPE", lConv.ConvStep(1).TextOut)
        ' No object block survives, since each one was turned into a data_provider or item tag.
        Assert.Empty(lDoc.SelectNodes("//h:object", lNs))
    End Sub

    <Fact>
    Public Sub StepsRunByNumberAlsoUnfoldUrlsAndTexts()
        Dim lConv As T32T.T32TConverterIn10 = NewConverter(cTemplate)
        ' Running steps 1 to 14 one after another feeds each step the previous step's output.
        ' Unlike Convert, this includes the step that unfolds URL and text markers.
        For lNo As Integer = 1 To 14
            Assert.True(lConv.ExecuteStep(lNo), "step " & lNo)
        Next
        Dim lNs As XmlNamespaceManager = Nothing
        Dim lDoc As XmlDocument = Load(CType(lConv, IWADConversion).TextOut, lNs)

        ' The unfolded href becomes a bi:attribute named href. It holds a command typed by the
        ' URL's CMD value, RESET, with DATA_PROVIDER DP_1 as its parameter.
        Dim lCmd As XmlElement = CType(lDoc.SelectSingleNode("//h:a/bi:attribute[@name='href']/bi:command", lNs), XmlElement)
        Assert.Equal("RESET", lCmd.GetAttribute("type"))
        Assert.Equal("DP_1", lCmd.SelectSingleNode("bi:param[@name='DATA_PROVIDER']/@value", lNs).Value)
        ' The original href attribute is removed once its value has moved into bi:attribute.
        Assert.Empty(lDoc.SelectNodes("//h:a/@href", lNs))
        ' SAP_BW_TEXT becomes a bi:text element whose attribute names are lower case.
        Dim lText As XmlElement = CType(lDoc.SelectSingleNode("//h:p/bi:text", lNs), XmlElement)
        Assert.Equal("ZPROG", lText.GetAttribute("program"))
        Assert.Equal("ZKEY", lText.GetAttribute("key"))
    End Sub

    <Fact>
    Public Sub MaskingHidesUrlAndTextTagsAndDropsTheDoctype()
        ' The DOCTYPE line goes, but the line break after it stays, which is why the expected text
        ' starts with vbLf.
        Dim lOut As String = RunStep(1,
            "<!DOCTYPE html PUBLIC ""x"">" & vbLf &
            "<a href=""<SAP_BW_URL DATA_PROVIDER=""DP"" CMD=""RESET"">"">r</a>" & vbLf &
            "<td><SAP_BW_TEXT program=ZP key=ZK/> </td>")
        ' Each tag is replaced by its name in brackets around an escaped copy of its attributes.
        ' Attribute names are upper-cased, unquoted values such as ZP gain quotes, and the
        ' self-closing slash stays inside the marker.
        Assert.Equal(vbLf & "<a href=""[SAP_BW_URL:_x0020_DATA_PROVIDER_x003D__x0022_DP_x0022__x0020_CMD_x003D__x0022_RESET_x0022_:SAP_BW_URL]"">r</a>" & vbLf &
            "<td>[SAP_BW_TEXT:_x0020_PROGRAM_x003D__x0022_ZP_x0022__x0020_KEY_x003D__x0022_ZK_x0022__x002F_:SAP_BW_TEXT] </td>", lOut)

        ' mime paths get the mime repository prefix, once
        Assert.Equal("<img src=""bwmimerep:///sap/bw/mime/a.gif""/><img src='bwmimerep:///sap/bw/mime/b.gif'/>",
            RunStep(2, "<img src=""/sap/bw/mime/a.gif""/><img src='/mime/b.gif'/>"))
    End Sub

    <Fact>
    Public Sub NamespaceStepPrefixesBiTagsAndClosesMetaTags()
        ' Step 4 lowercases HTML and gives it the HTML default namespace. It turns the open META
        ' into a self-closed meta, leaves the already closed one as it is, and puts the bi prefix
        ' on both tags of the unknown CWWorksetPage element.
        Assert.Equal("<html xmlns=""http://www.w3.org/TR/REC-html40"" ><head><meta name=""a"" content=""b""/><meta name=""c""/></head>" &
            "<bi:CWWorksetPage x=""1""></bi:CWWorksetPage></html>",
            RunStep(4, "<HTML><head><META name=""a"" content=""b""><meta name=""c""/></head><CWWorksetPage x=""1""></CWWorksetPage></html>"))
    End Sub

    <Fact>
    Public Sub FoldingFollowsTheParameterMapCategories()
        ' Step 10 folds suffixed parameter names. One data provider and two items cover each
        ' category of the parameter map.
        Dim lOut As String = RunStep(10, Bisp(
            "<bi:data_provider name=""DP""><bi:param name=""FILTER_IOBJNM_1"" value=""A""/><bi:param name=""FILTER_VALUE_1"" value=""1""/>" &
            "<bi:param name=""FILTER_IOBJNM_2"" value=""B""/><bi:param name=""QUERY_3"" value=""Q""/></bi:data_provider>" &
            "<bi:item name=""NB"" type=""CL_RSR_WWW_ITEM_NAV_BLOCK""><bi:param name=""IOBJNM_1"" value=""X""/><bi:param name=""IOBJNM_2"" value=""Y""/>" &
            "<bi:param name=""MYPARAM_4"" value=""M""/></bi:item>" &
            "<bi:item name=""DD"" basetype=""CL_RSR_WWW_ITEM_FILTER_DDOWN"" type=""Z""><bi:param name=""IOBJNM_1"" value=""X""/></bi:item>"))
        Dim lNs As XmlNamespaceManager = Nothing
        Dim lDoc As XmlDocument = Load(lOut, lNs)

        ' compound collection: parameters with one suffix share one indexed entry
        Dim lFilters As XmlNodeList = lDoc.SelectNodes("//bi:data_provider/bi:param[@name='FILTER_COLLECTION'][@type='UNORDEREDLIST']/bi:param[@name='FILTER']", lNs)
        ' FILTER_IOBJNM_1=A and FILTER_VALUE_1=1 share suffix 1 and form one FILTER entry with
        ' index 1. FILTER_IOBJNM_2=B forms a second entry with index 2 on its own, so two entries
        ' result.
        Assert.Equal(2, lFilters.Count)
        Assert.Equal("1", CType(lFilters(0), XmlElement).GetAttribute("index"))
        Assert.Equal("A|1", lFilters(0).SelectSingleNode("bi:param[@name='FILTER_IOBJNM']/@value", lNs).Value & "|" &
            lFilters(0).SelectSingleNode("bi:param[@name='FILTER_VALUE']/@value", lNs).Value)
        ' The second entry's index comes from suffix 2, not from the entry's position.
        Assert.Equal("2", CType(lFilters(1), XmlElement).GetAttribute("index"))
        ' atomic: the suffix is dropped without an index
        Assert.Equal("", CType(lDoc.SelectSingleNode("//bi:data_provider/bi:param[@name='QUERY'][@value='Q']", lNs), XmlElement).GetAttribute("index"))
        ' collection of the item's own type: one indexed entry each
        Assert.Equal(2, lDoc.SelectNodes("//bi:item[@name='NB']/bi:param[@name='CHARACTERISTICS_LIST']/bi:param[@name='IOBJNM'][@index]", lNs).Count)
        ' an unknown suffixed name goes into an ordered list of its own
        Assert.NotNull(lDoc.SelectSingleNode("//bi:item[@name='NB']/bi:param[@name='MYPARAM_LIST'][@type='ORDEREDLIST']/bi:param[@name='MYPARAM'][@index='4']", lNs))
        ' the basetype decides over the type
        Assert.NotNull(lDoc.SelectSingleNode("//bi:item[@name='DD']/bi:param[@name='IOBJNM'][@value='X'][not(@index)]", lNs))
    End Sub

    <Fact>
    Public Sub CommandsAreUnfoldedFromUrlsAndHandmadeLinks()
        Dim lNs As XmlNamespaceManager = Nothing
        ' Step 12 turns masked SAP_BW_URL markers into commands. The first href is nothing but a
        ' marker, the second has text before its marker, and the bisp also holds a
        ' bi:templateproperties element.
        Dim lDoc As XmlDocument = Load(RunStep(12, Bisp(
            "<a href=""[SAP_BW_URL:_x0020_CMD_x003D__x0022_LDOC_x0022__x0020_TEMPLATE_ID_x003D_T2:SAP_BW_URL]"">a</a>" &
            "<a href=""x.htm?[SAP_BW_URL:_x0020_DATA_PROVIDER_x003D_DP:SAP_BW_URL]"">b</a>" &
            "<bi:templateproperties><bi:param name=""TEMPLATE_ID"" value=""T""/></bi:templateproperties>")), lNs)
        Dim lLinks As XmlNodeList = lDoc.SelectNodes("//h:a", lNs)

        ' a whole URL becomes a typed command, and the attribute goes
        Dim lCmd As XmlElement = CType(lLinks(0).SelectSingleNode("bi:attribute[@name='href']/bi:command", lNs), XmlElement)
        Assert.Equal("LDOC", lCmd.GetAttribute("type"))
        Assert.Equal("T2", lCmd.SelectSingleNode("bi:param[@name='TEMPLATE_ID']/@value", lNs).Value)
        Assert.Empty(lCmd.SelectNodes("bi:param[@name='CMD']", lNs))
        ' GetAttribute returns an empty string for an attribute that no longer exists, so this
        ' confirms the href was removed.
        Assert.Equal("", CType(lLinks(0), XmlElement).GetAttribute("href"))
        ' a URL inside other text keeps the attribute and asks for manual work
        Assert.StartsWith("x.htm?", CType(lLinks(1), XmlElement).GetAttribute("href"))
        Assert.Contains("MANUALWORK", lLinks(1).SelectSingleNode("comment()").Value)
        ' Even so, the command is built from the marker and sits in a bi:attribute of the second
        ' link.
        Assert.Equal("DP", lLinks(1).SelectSingleNode("bi:attribute/bi:command/bi:param[@name='DATA_PROVIDER']/@value", lNs).Value)
        ' The bi:templateproperties element is replaced by an item of type
        ' CL_RSR_WWW_TEMPLATE_PROPERTIES that keeps the same TEMPLATE_ID.
        Assert.NotNull(lDoc.SelectSingleNode("//bi:item[@type='CL_RSR_WWW_TEMPLATE_PROPERTIES']/bi:param[@name='TEMPLATE_ID']", lNs))

        ' handmade links: name=value pairs after cmd= become the command's params
        lDoc = Load(RunStep(11, Bisp("<a href=""/b?cmd=ldoc&amp;template_id='a&amp;b'&amp;x=1"">c</a>")), lNs)
        ' Step 11 reads the query after cmd=. For example, cmd=ldoc gives the type LDOC and names
        ' are upper-cased. The quoted 'a&b' keeps its ampersand without being split into a pair,
        ' and loses its quotes.
        lCmd = CType(lDoc.SelectSingleNode("//h:a/bi:attribute[@name='href']/bi:command", lNs), XmlElement)
        Assert.Equal("LDOC", lCmd.GetAttribute("type"))
        Assert.Equal("a&b", lCmd.SelectSingleNode("bi:param[@name='TEMPLATE_ID']/@value", lNs).Value)
        Assert.Equal("1", lCmd.SelectSingleNode("bi:param[@name='X']/@value", lNs).Value)
        ' a value may begin with cmd=, and an empty value keeps the pairs after it
        lDoc = Load(RunStep(11, Bisp("<a href=""cmd=ldoc&amp;x=&amp;y=2"">c</a>")), lNs)
        Dim lPath As String = "//h:a/bi:attribute[@name='href']/bi:command[@type='LDOC']/bi:param[@name='{0}']/@value"
        ' x= gives an empty X value, and y=2 after it is still read as Y.
        Assert.Equal("", lDoc.SelectSingleNode(String.Format(lPath, "X"), lNs).Value)
        Assert.Equal("2", lDoc.SelectSingleNode(String.Format(lPath, "Y"), lNs).Value)
    End Sub

    <Fact>
    Public Sub LibraryItemsAreTypedFromTheServer()
        ' The template properties item names WADTEST_3X, the repository template whose library
        ' items step 13 looks up.
        Dim lConv As T32T.T32TConverterIn10 = NewConverter(Bisp(
            "<bi:item type=""CL_RSR_WWW_TEMPLATE_PROPERTIES""><bi:param name=""TEMPLATE_ID"" value=""WADTEST_3X""/></bi:item>" &
            "<bi:item name=""LIB_1""><bi:param name=""ITEM_ID"" value=""lib_table_1""/></bi:item>" &
            "<bi:item name=""LIB_2""><bi:param name=""ITEM_ID"" value=""NOT_STORED""/></bi:item>" &
            "<bi:item name=""__ANCHORID__1""><bi:param name=""ITEM_ID"" value=""LIB_TABLE_1""/></bi:item>"))
        Assert.True(lConv.ExecuteStep(13))
        Dim lNs As XmlNamespaceManager = Nothing
        Dim lDoc As XmlDocument = Load(lConv.ConvStep(13).TextOut, lNs)

        ' The ITEM_ID was written in lower case, yet LIB_TABLE_1 is found and its grid type
        ' applied.
        Assert.Equal("CL_RSR_WWW_ITEM_GRID", lDoc.SelectSingleNode("//bi:item[@name='LIB_1']/@type", lNs).Value)
        ' an item the server does not know stays untyped and is commented out
        Assert.Empty(lDoc.SelectNodes("//bi:item[@name='LIB_2']", lNs))
        ' The comment that replaces LIB_2 is the first comment in the body and holds the item's
        ' name.
        Assert.Contains("LIB_2", lDoc.SelectSingleNode("//h:body/comment()", lNs).Value)
        ' anchor items are neither registered nor typed
        Dim lLibs As Hashtable = Converter.GetLibraryItems()
        ' The keys are sorted before comparing because a Hashtable has no order. LIB_2 is
        ' registered even though it could not be typed.
        Assert.Equal(New String() {"LIB_1", "LIB_2"}, lLibs.Keys.Cast(Of String).OrderBy(Function(s) s).ToArray())
        ' The anchor item's name shows up in the second body comment rather than as an item.
        Assert.Contains("__ANCHORID__1", lDoc.SelectSingleNode("//h:body/comment()[2]", lNs).Value)
        Assert.True(Converter.ContainsRWI)
    End Sub

    <Fact>
    Public Sub ChartItemsGetTheirCustomizingReassembledFromTheBlobLines()
        Dim lConv As T32T.T32TConverterIn10 = NewConverter(Bisp(
            "<bi:item type=""CL_RSR_WWW_TEMPLATE_PROPERTIES""><bi:param name=""TEMPLATE_ID"" value=""WADTEST_3X""/></bi:item>" &
            "<bi:item name=""CHART_1"" type=""CL_RSR_WWW_ITEM_CHART""/>" &
            "<bi:item name=""CHART_2"" type=""cl_rsr_www_item_chart""><bi:param name=""CHART_CUSTOMIZING"" value=""old""/></bi:item>"))
        ' Step 13 needs the template id to find the blob folder templates/WADTEST_3X/blobs in the
        ' repository, where CHART_1.xml holds the stored customizing.
        Assert.True(lConv.ExecuteStep(13))
        Dim lNs As XmlNamespaceManager = Nothing
        Dim lDoc As XmlDocument = Load(lConv.ConvStep(13).TextOut, lNs)

        ' the blob spans several 255 byte lines; all of it comes back, below the cc element
        Dim lBlob As New XmlDocument
        lBlob.Load(IO.Path.Combine(sRepository, "templates", "WADTEST_3X", "blobs", "CHART_1.xml"))
        Dim lCC As XmlElement = CType(lDoc.SelectSingleNode("//bi:item[@name='CHART_1']/bi:param[@name='CHART_CUSTOMIZING']/cc:SAPChartCustomizing", lNs), XmlElement)
        ' The blob is longer than 255 characters, so the check covers reassembly across more than
        ' one stored line.
        Assert.True(lBlob.OuterXml.Length > 255)
        Assert.Equal(lBlob.DocumentElement.GetAttribute("version"), lCC.GetAttribute("version"))
        ' The blob's children carry no namespace, so under the cc element they serialize with
        ' xmlns="". That is stripped before comparing.
        Assert.Equal(lBlob.DocumentElement.InnerXml, lCC.InnerXml.Replace(" xmlns=""""", ""))
        ' an item that already has a customizing keeps it
        Assert.Equal("old", lDoc.SelectSingleNode("//bi:item[@name='CHART_2']/bi:param[@name='CHART_CUSTOMIZING']/@value", lNs).Value)
        ' No cc element is added to CHART_2, so its existing value is not merged with a stored
        ' one.
        Assert.Empty(lDoc.SelectNodes("//bi:item[@name='CHART_2']//cc:SAPChartCustomizing", lNs))
    End Sub

    <Fact>
    Public Sub AFailingStepAbortsTheRun()
        ' an undeclared prefix does not parse, so PARSEJSPDOC aborts and nothing after it runs
        Dim lConv As T32T.T32TConverterIn10 = NewConverter("<html><body><zz:thing/></body></html>")
        ' The unparseable prefix makes PARSEJSPDOC abort, and Convert then reports Aborted for the
        ' whole run.
        Assert.Equal(IWADConversion.EnumConversionResult.Aborted, lConv.Convert())
        Assert.Equal(IWADConversion.EnumState.Aborted, lConv.ConvStep(T32T.T32TConverterIn10.EnumSteps.PARSEJSPDOC).State)
        ' An aborted step leaves TextOut empty. READXML stays Initial because the run stopped
        ' before reaching it.
        Assert.Equal("", lConv.ConvStep(T32T.T32TConverterIn10.EnumSteps.PARSEJSPDOC).TextOut)
        Assert.Equal(IWADConversion.EnumState.Initial, lConv.ConvStep(T32T.T32TConverterIn10.EnumSteps.READXML).State)
        ' Since READXML never ran, the converter holds no document.
        Assert.Null(lConv.XDocOut)
    End Sub

    <Fact>
    Public Sub WithInfoTracingTheParseStepGoesThroughTheParseDialog()
        Dim lConv As T32T.T32TConverterIn10 = NewConverter("<bi:bisp xmlns:bi=""" & cBI & """><p>x</bi:bisp>")
        ' Info level on the converter's own trace switch is what sends PARSEJSPDOC through its
        ' pane.
        lConv.TraceSW.Level = TraceLevel.Info
        Dim lStep As T32T.ConversionStepPARSEJSPDOC = CType(lConv.ConvStep(T32T.T32TConverterIn10.EnumSteps.PARSEJSPDOC), T32T.ConversionStepPARSEJSPDOC)
        Try
            ' cancelled (the batch dialog answers Cancel): aborted, no output
            Assert.False(lConv.ExecuteStep(T32T.T32TConverterIn10.EnumSteps.PARSEJSPDOC))
            Assert.Equal(IWADConversion.EnumState.Aborted, lStep.State)
            Assert.Equal("", lStep.TextOut)
            ' The pane received the step's input text even though the step produced no output.
            Assert.Equal("<bi:bisp xmlns:bi=""" & cBI & """><p>x</bi:bisp>", lStep.ocxConversionPane.TextIn)

            ' confirmed: the dialog's text is parsed as the step's output
            lStep.ocxConversionPane.DialogResult = System.Windows.Forms.DialogResult.OK
            ' TextIN is set again before the second run, which takes its input from there.
            lConv.TextIN = "<bi:bisp xmlns:bi=""" & cBI & """><p>x</bi:bisp>"
            Assert.True(lConv.ExecuteStep(T32T.T32TConverterIn10.EnumSteps.PARSEJSPDOC))
            Assert.Equal(IWADConversion.EnumState.Executed, lStep.State)
            Dim lNs As XmlNamespaceManager = Nothing
            ' p is matched without a prefix because the input declares no default namespace, so p
            ' sits in no namespace.
            Assert.Equal("x", Load(lStep.TextOut, lNs).SelectSingleNode("/bi:bisp/p", lNs).InnerText)
        Finally
            ' The pane is a Windows Forms object created by the step, so it is disposed whichever
            ' assert fails. The Nothing check covers a run that never created it.
            If lStep.ocxConversionPane IsNot Nothing Then lStep.ocxConversionPane.Dispose()
        End Try
    End Sub

    ' ---- the main steps (masking, namespaces, base types, folding) and the markup steps ----

    <Fact>
    Public Sub MainStepsKeepTheMarkupWellFormedAndFindTheirNodes()
        ' a text URL keeps its escaped ampersand as a defined entity
        Assert.Equal("<a href=""x/SAP_BW_TEXT?PROGRAM=P&amp;KEY=K"">t</a>",
            RunStep(1, "<a href=""x/SAP_BW_TEXT?program=P&amp;key=K"">t</a>"))
        ' a quoted program with spaces around "=" is quoted once
        Assert.Equal("<td>[SAP_BW_TEXT:_x0020_PROGRAM_x003D__x0022_Q_x0022__x0020_KEY_x003D__x0022_L_x0022__x002F_:SAP_BW_TEXT]</td>",
            RunStep(1, "<td><SAP_BW_TEXT program = ""Q"" key=""L""/></td>"))
        ' an uppercase, self-closed html end tag becomes the closing tag
        Assert.Equal("<html xmlns=""" & cH & """ ><body>x</body></html>", RunStep(4, "<HTML><body>x</body><HTML/>"))
        ' a comment before the root is passed over
        Assert.Contains("<bi:item item_id=""X""", RunStep(9, "<!-- c -->" & Bisp("<bi:item item_id=""X""/>")))
        ' template properties in upper case are found by the search through the template
        Dim lNs As XmlNamespaceManager = Nothing
        ' Step 10 finds the template properties even though the tag is upper case, and folds
        ' MYPARAM_4 into entry 4 of MYPARAM_LIST.
        Dim lDoc As XmlDocument = Load(RunStep(10, Bisp("<bi:TEMPLATEPROPERTIES><bi:param name=""MYPARAM_4"" value=""M""/></bi:TEMPLATEPROPERTIES>")), lNs)
        Assert.NotNull(lDoc.SelectSingleNode("//bi:TEMPLATEPROPERTIES/bi:param[@name='MYPARAM_LIST']/bi:param[@name='MYPARAM'][@index='4']", lNs))
        ' Exactly one MYPARAM remains, so the folded parameter is neither left behind unfolded nor
        ' copied.
        Assert.Equal(1, lDoc.SelectNodes("//bi:param[@name='MYPARAM']", lNs).Count)
    End Sub

    <Fact>
    Public Sub AttributeWrapMovesScriptAndUrlValuesAndKeepsTheOtherAttributes()
        ' Step 3 moves an href holding script or a SAP_BW_URL tag into a bi:jspattribute child.
        ' The removed attribute leaves a double space before target, and the unquoted script value
        ' is marked style="noquotes".
        Assert.Equal("<a  target=""t""><bi:jspattribute style=""noquotes"" name=""href""><%=x%></bi:jspattribute>r</a>",
            RunStep(3, "<a href=<%=x%> target=""t"">r</a>"))
        ' A single-quoted URL tag and an unquoted one give the same result: no style attribute,
        ' and the tag self-closed inside the child.
        Assert.Equal("<a  target=""t""><bi:jspattribute name=""href""><SAP_BW_URL CMD=R/></bi:jspattribute>r</a>",
            RunStep(3, "<a href='<SAP_BW_URL CMD=R>' target=""t"">r</a>"))
        Assert.Equal("<a  target=""t""><bi:jspattribute name=""href""><SAP_BW_URL CMD=R/></bi:jspattribute>r</a>",
            RunStep(3, "<a href=<SAP_BW_URL CMD=R> target=""t"">r</a>"))
    End Sub

    <Fact>
    Public Sub InsertRootDeclaresEachPrefixOnceOnAnExistingRoot()
        Dim lNs As XmlNamespaceManager = Nothing
        ' bi already declared with the same URI
        Dim lRoot As XmlElement = Load(RunStep(5, Bisp("<p>x</p>")), lNs).DocumentElement
        Assert.Equal("http://java.sun.com/JSP/Page", lRoot.GetAttribute("xmlns:jsp"))
        ' attributes begin on the next line
        lRoot = Load(RunStep(5, "<bi:bisp" & vbLf & " xmlns=""" & cH & """><p>x</p></bi:bisp>"), lNs).DocumentElement
        Assert.Equal("bi:bisp", lRoot.Name)
        Assert.Equal(cBI, lRoot.GetAttribute("xmlns:bi"))
        ' a bare root is not wrapped again
        lRoot = Load(RunStep(5, "<bi:bisp><p>x</p></bi:bisp>"), lNs).DocumentElement
        Assert.Equal("p", lRoot.FirstChild.LocalName)
    End Sub

    <Fact>
    Public Sub StepsReportASuccessfulRunAsSuccess()
        ' Steps 2, 3, 5 and 11 are run through IWADConversionStep with the input set on the step
        ' itself, so the converter's own text is left empty.
        For Each lNo As Integer In New Integer() {2, 3, 5, 11}
            Dim lStep As IWADConversionStep = NewConverter("").ConvStep(lNo)
            lStep.TextIN = Bisp("<img src=""/sap/bw/mime/a.gif""/>")
            Assert.True(lStep.Execute(), "step " & lNo)
            ' A True result from Execute must come with the state Executed.
            Assert.Equal(IWADConversion.EnumState.Executed, lStep.State)
        Next
    End Sub

    <Fact>
    Public Sub ChartCustomizingAfterLeadingZeroBytesIsTakenWhole()
        ' a stored template whose only blob begins with zero bytes
        Dim lRepository As String = IO.Path.Combine(IO.Path.GetTempPath(), "wadconv_t32t_" & Guid.NewGuid.ToString("N"))
        Dim lBlobs As String = IO.Path.Combine(lRepository, "templates", "ZEROS_3X", "blobs")
        IO.Directory.CreateDirectory(lBlobs)
        Dim lXml As String = "<SAPChartCustomizing version=""1.1""><GlobalSettings><ChartType>Lines</ChartType></GlobalSettings></SAPChartCustomizing>"
        IO.File.WriteAllBytes(IO.Path.Combine(lBlobs, "CHART_Z.xml"), New Byte() {0, 0, 0}.Concat(System.Text.Encoding.UTF8.GetBytes(lXml)).ToArray())
        ' The environment variable redirects the repository for this test only. Finally puts
        ' sRepository back and deletes the folder with its contents.
        Environment.SetEnvironmentVariable("WAD_SERVER_REPOSITORY", lRepository)
        Try
            Dim lConv As T32T.T32TConverterIn10 = NewConverter(Bisp(
                "<bi:item type=""CL_RSR_WWW_TEMPLATE_PROPERTIES""><bi:param name=""TEMPLATE_ID"" value=""ZEROS_3X""/></bi:item>" &
                "<bi:item name=""CHART_Z"" type=""CL_RSR_WWW_ITEM_CHART""/>"))
            Assert.True(lConv.ExecuteStep(13))
            Dim lNs As XmlNamespaceManager = Nothing
            Dim lDoc As XmlDocument = Load(lConv.ConvStep(13).TextOut, lNs)
            Dim lCC As XmlElement = CType(lDoc.SelectSingleNode("//bi:item[@name='CHART_Z']/bi:param[@name='CHART_CUSTOMIZING']/cc:SAPChartCustomizing", lNs), XmlElement)
            Assert.NotNull(lCC)
            ' The customizing after the zero bytes is read in full, down to the ChartType text.
            Assert.Equal("Lines", lCC.SelectSingleNode("GlobalSettings/ChartType").InnerText)
        Finally
            Environment.SetEnvironmentVariable("WAD_SERVER_REPOSITORY", sRepository)
            IO.Directory.Delete(lRepository, True)
        End Try
    End Sub

    <Fact>
    Public Sub SecondMigrationStepKeepsScriptCodeAndAnchorParams()
        Dim lNs As XmlNamespaceManager = Nothing
        ' Step 14 migrates script blocks into a MIGRATED_JAVASCRIPT_ITEM and merges anchor items
        ' into the commands that refer to them through ANCHORID.
        Dim lDoc As XmlDocument = Load(RunStep(14, Bisp(
            "<script>&lt;!-- a --&gt;x();&lt;!-- b --&gt;</script>" &
            "<script>" & vbLf & "&lt;!--" & vbLf & "i--;" & vbLf & "//--&gt;</script>" &
            "<bi:item name=""T1"" type=""CL_RSR_WWW_ITEM_GRID""/>" &
            "<a><bi:command type=""SET_ITEM_PARAMETERS""><bi:param name=""ANCHORID"" value=""X1""/><bi:param name=""TARGET_ITEM_REF"" value=""T1""/></bi:command></a>" &
            "<bi:item name=""__ANCHORID__X1"" type=""CL_RSR_WWW_ITEM_GRID""><!-- note --><bi:param name=""BLOCK_SIZE"" value=""10""/></bi:item>")), lNs)

        ' the code between the comments stays; only the last closing marker becomes the script comment's end
        Dim lScript As String = lDoc.SelectSingleNode("//bi:item[@name='MIGRATED_JAVASCRIPT_ITEM']/bi:param[@name='SCRIPT']/@value", lNs).Value
        Assert.Contains("<!--/* a --&gt;x();&lt;!-- b */-->", lScript)
        ' a script that holds "--" is taken as well
        Assert.Contains("i--;" & vbLf & "//*/-->", lScript)
        ' an anchor item's param goes to its command even when a comment stands beside it
        Assert.NotNull(lDoc.SelectSingleNode("//h:a/bi:command/bi:cmd_item_parameters[@type='CL_RSR_WWW_ITEM_GRID']/bi:param[@name='BLOCK_SIZE'][@value='10']", lNs))
        ' The __ANCHORID__X1 item is removed after its BLOCK_SIZE has moved into a
        ' cmd_item_parameters element typed with the anchor item's type. The command reaches that
        ' item through ANCHORID X1.
        Assert.Empty(lDoc.SelectNodes("//bi:item[@name='__ANCHORID__X1']", lNs))
    End Sub

    <Fact>
    Public Sub UnfoldStepSplitsTypesAndCleansUpCommands()
        Dim lNs As XmlNamespaceManager = Nothing
        ' Step 12 splits commands that carry several commands and removes resets that become
        ' redundant. Each p id holds one case.
        Dim lDoc As XmlDocument = Load(RunStep(12, Bisp(
            "<p id=""a""><bi:command type=""RESET_DATA_PROVIDER""><bi:param name=""DATA_PROVIDER"" value=""DP""/></bi:command>" &
            "<bi:command type=""SET_FILTER""><bi:param name=""FILTER_VALUE"" value=""1""/></bi:command></p>" &
            "<p id=""b""><bi:command type=""RESET_DATA_PROVIDER""><bi:param name=""DATA_PROVIDER"" value=""DP""/></bi:command></p>" &
            "<p id=""c""><bi:command type=""RESET_DATA_PROVIDER""><bi:param name=""DATA_PROVIDER"" value=""""><bi:text program=""ZP"" key=""ZK""/></bi:param>" &
            "<bi:param name=""FILTER_VALUE"" value=""2""/></bi:command></p>" &
            "<p id=""d""><bi:command type=""SET_FILTER""><bi:param name=""FILTER_VALUE"" value=""3""/>" &
            "<bi:param name=""CMD_1"" value=""DATA_PROVIDER=DP2&amp;FILTER_IOBJNM=0C&amp;CMD=EXPAND""/><bi:param name=""CMD_2"" value=""SET_DATA_PROVIDER""/></bi:command>" &
            "<bi:command type=""SET_FILTER""><bi:text program=""ZP"" key=""ZK""/><bi:param name=""FILTER_VALUE"" value=""4""/></bi:command></p>" &
            "<p id=""e""><bi:command type=""RESET_ITEM""><bi:param name=""item"" value=""T1""/></bi:command>" &
            "<bi:command type=""RESET_ITEM""><bi:param name=""DATA_PROVIDER"" value=""DP""/></bi:command></p>" &
            "<bi:item name=""T1"" type=""CL_RSR_WWW_ITEM_GRID""/>")), lNs)

        ' a reset next to a filter command is dropped, also when another reset without one follows
        Assert.Empty(lDoc.SelectNodes("//h:p[@id='a']/bi:command[@type='RESET_DATA_PROVIDER']", lNs))
        Assert.Single(lDoc.SelectNodes("//h:p[@id='b']/bi:command[@type='RESET_DATA_PROVIDER']", lNs))
        ' the data provider copied to the split-off filter command keeps its subtree
        Assert.Empty(lDoc.SelectNodes("//h:p[@id='c']/bi:command[@type='RESET_DATA_PROVIDER']", lNs))
        Assert.Equal("ZK", lDoc.SelectSingleNode("//h:p[@id='c']/bi:command[@type='SET_FILTER']/bi:param[@name='DATA_PROVIDER']/bi:text/@key", lNs).Value)
        ' a command sequence part is typed by its CMD pair
        Dim lCmd As XmlElement = CType(lDoc.SelectSingleNode("//h:p[@id='d']/bi:command[@type='EXPAND']", lNs), XmlElement)
        ' In p d, CMD_1's value DATA_PROVIDER=DP2&FILTER_IOBJNM=0C&CMD=EXPAND is split into pairs.
        ' The CMD pair names the new command EXPAND and is not kept as a parameter.
        Assert.Equal("DP2", lCmd.SelectSingleNode("bi:param[@name='DATA_PROVIDER']/@value", lNs).Value)
        Assert.Empty(lCmd.SelectNodes("bi:param[@name='CMD']", lNs))
        ' a command whose first child has no name holds no sequence marker
        Dim lLast As XmlElement = CType(lDoc.SelectSingleNode("//h:p[@id='d']/bi:command[bi:text]", lNs), XmlElement)
        Assert.Equal("4", lLast.SelectSingleNode("bi:param[@name='FILTER_VALUE']/@value", lNs).Value)
        ' The last command in p d has nothing after it, so no further command was split off from
        ' it.
        Assert.Null(lLast.NextSibling)
        ' the item of a reset is found whatever the case of its parameter name
        Assert.NotNull(lDoc.SelectSingleNode("//bi:item[@__temporary='X'][@type='CL_RSR_WWW_ITEM_GRID']", lNs))
        ' Both RESET_ITEM commands, the one naming T1 and the one naming DP, end up with an
        ' ANCHORID parameter.
        Assert.Equal(2, lDoc.SelectNodes("//h:p[@id='e']/bi:command[@type='RESET_ITEM']/bi:param[@name='ANCHORID']", lNs).Count)

        ' untyped commands beside an LDOC command are no LDOC commands
        lDoc = Load(RunStep(12, "<bi:bisp xmlns:bi=""" & cBI & """ xmlns=""" & cH & """>" &
            "<bi:command><bi:param name=""DATA_PROVIDER"" value=""DP""/></bi:command>" &
            "<bi:command type=""LDOC""><bi:param name=""TEMPLATE_ID"" value=""T""/></bi:command>" &
            "<bi:command><bi:param name=""DATA_PROVIDER"" value=""DP""/></bi:command><html><head/><body/></html></bi:bisp>"), lNs)
        ' An untyped command with a DATA_PROVIDER parameter is typed RESET_DATA_PROVIDER on both
        ' sides of the LDOC command, and none becomes SET_DATA_PROVIDER.
        Assert.Equal(2, lDoc.SelectNodes("/bi:bisp/bi:command[@type='RESET_DATA_PROVIDER']", lNs).Count)
        Assert.Empty(lDoc.SelectNodes("//bi:command[@type='SET_DATA_PROVIDER']", lNs))
    End Sub

    <Fact>
    Public Sub UnfoldStepNamesTextMarkersInScripts()
        Dim lNs As XmlNamespaceManager = Nothing
        ' Inside scripts, step 12 replaces a SAP_BW_TEXT marker with a generated variable name. It
        ' declares that variable in the body as a bi:javascriptvariable holding the bi:text.
        Dim lDoc As XmlDocument = Load(RunStep(12, Bisp(
            "<script type=""text/javascript"">var a = 1; // PROGRAM=ZX KEY=ZY" & vbLf &
            "var t = ""[SAP_BW_TEXT:_x0020_PROGRAM_x003D__x0022_ZP_x0022__x0020_KEY_x003D__x0022_ZK_x0022_:SAP_BW_TEXT]"";</script>" &
            "<script type=""text/javascript"">var b = ""[SAP_BW_TEXT:_x0020_PROGRAM_x003D_ZA:SAP_BW_TEXT]"";" & vbLf &
            "var u = ""[SAP_BW_TEXT:_x0020_PROGRAM_x003D_ZQ_x0020_KEY_x003D_ZL:SAP_BW_TEXT]"";</script>")), lNs)
        Dim lVar As XmlElement = CType(lDoc.SelectSingleNode("//h:body/bi:javascriptvariable[bi:text[@program='ZP'][@key='ZK']]", lNs), XmlElement)
        Assert.StartsWith("BISPJSVAR_BWTEXT_", lVar.GetAttribute("name"))
        ' The comment text PROGRAM=ZX KEY=ZY is not a marker and stays as written; only the marker
        ' is turned into the variable name.
        Assert.Equal("var a = 1; // PROGRAM=ZX KEY=ZY" & vbLf & "var t = " & lVar.GetAttribute("name") & ";", lDoc.SelectSingleNode("//h:script", lNs).InnerText)
        ' a marker without a key is passed over, the next one is still read
        Assert.NotNull(lDoc.SelectSingleNode("//h:body/bi:javascriptvariable[bi:text[@program='ZQ'][@key='ZL']]", lNs))
    End Sub

End Class
