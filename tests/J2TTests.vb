Imports Xunit
Imports com.sap.bi.et.wad.conv
Imports com.sap.bi.et.wad.conv.J2T
Imports com.sap.bi.et.common

''' <summary>
''' The server script page job (J2T.J2TConverterIn10): the whole conversion, then the rules its
''' steps rest on.
''' </summary>
Public Class J2TTests

    Private Const cBIURI As String = "http://xml.sap.com/2005/01/bi/wad/bisp"
    Private Const cJSPURI As String = "http://java.sun.com/JSP/Page"

    Public Sub New()
        BExTrace.TrcBatch.Level = TraceLevel.Error
    End Sub

    ''' <summary>A converter at Error tracing (non-visual parse) holding the text.</summary>
    Private Shared Function NewConverter(ByVal iText As String) As J2TConverterIn10
        Dim lConv As New J2TConverterIn10
        lConv.TraceSW.Level = TraceLevel.Error
        lConv.TextIN = iText
        Return lConv
    End Function

    ''' <summary>Runs the steps in the order given and returns the converter's text.</summary>
    Private Shared Function Run(ByVal iConv As J2TConverterIn10, ByVal ParamArray iSteps() As Integer) As String
        For Each lNo As Integer In iSteps
            Assert.True(iConv.ExecuteStep(lNo), "step " & lNo)
        Next
        Return iConv.TextOut
    End Function

    <Fact>
    Public Sub ScriptPageConvertsIntoTemplate()
        Dim lConv As J2TConverterIn10 = NewConverter(
            "<%@ page language=""java"" contentType=""text/html; charset=UTF-8"" %>" & vbCrLf &
            "<%@ taglib uri=""bitld"" prefix=""bi"" %>" & vbCrLf &
            "<%-- report page --%>" & vbCrLf &
            "<% String css = ""report""; %>" & vbCrLf &
            "<html><body><div class=""<%= css %>"">" & vbCrLf &
            "<bi:QUERY_VIEW_DATA_PROVIDER name=""DP_1""><bi:QUERY value=""Q1"" /></bi:QUERY_VIEW_DATA_PROVIDER>" & vbCrLf &
            "</div></body></html>")

        Assert.Equal(IWADConversion.EnumConversionResult.Success, lConv.Convert())
        Assert.Equal("bitld", lConv.mHashJSPPREFIXES("bi"))
        Assert.Equal(cJSPURI, lConv.mHashJSPPREFIXES("jsp"))
        Assert.StartsWith("<bi:bisp ", lConv.TextOut)
        Assert.Null(lConv.XDocOut)

        Assert.True(lConv.ExecuteStep(J2TConverterIn10.EnumSteps.PARSEJSPDOC))
        Dim lRoot As System.Xml.XmlElement = lConv.XDocOut.DocumentElement
        Assert.Equal("bisp", lRoot.LocalName)
        Assert.Equal(cBIURI, lRoot.NamespaceURI)
        Assert.Equal(1, lConv.XDocOut.GetElementsByTagName("QUERY", cBIURI).Count)
        Assert.Equal(1, lConv.XDocOut.GetElementsByTagName("scriplet", cJSPURI).Count)
        Assert.Equal(lConv.XDocOut.ToIndentString, lConv.TextOut)
        ' The parser's input stays reachable for the editor and the diff view.
        Assert.StartsWith("<bi:bisp ", lConv.TextPriorParser)
    End Sub

    <Fact>
    Public Sub TagLibraryPrefixesAreFoundInBothSyntaxes()
        Dim lText As String = "<%@ taglib uri=""bitld"" prefix=""bi"" %>" & vbLf &
                              "<%@taglib uri='urn:x' prefix='X1'%>" & vbLf &
                              "<%@ prefix=""old"" taglib uri=""old.tld"" %>" & vbLf &
                              "<%@ page import=""java.util.Date"" %>"
        Dim lConv As J2TConverterIn10 = NewConverter(lText)
        Assert.Equal(lText, Run(lConv, 1))
        Assert.Equal(3, lConv.mHashJSPPREFIXES.Count)
        Assert.Equal("bitld", lConv.mHashJSPPREFIXES("bi"))
        Assert.Equal("urn:x", lConv.mHashJSPPREFIXES("x1"))
        Assert.Equal("old.tld", lConv.mHashJSPPREFIXES("old"))

        ' A rerun on another text starts from an empty table.
        lConv.TextIN = "<p/>"
        Run(lConv, 1)
        Assert.Equal(0, lConv.mHashJSPPREFIXES.Count)

        ' Two directives on one line, one spanning lines, and a prefix declared twice: the last
        ' declaration wins.
        lConv.TextIN = "<%@ taglib uri=""a.tld"" prefix=""a"" %><%@ taglib uri=""b.tld"" prefix=""b"" %>" & vbLf &
                       "<%@ taglib uri=""m.tld"" prefix=""m""" & vbLf & "%>" & vbLf &
                       "<%@ taglib uri=""a2.tld"" prefix=""A"" %>"
        Run(lConv, 1)
        Assert.Equal(3, lConv.mHashJSPPREFIXES.Count)
        Assert.Equal("a2.tld", lConv.mHashJSPPREFIXES("a"))
        Assert.Equal("b.tld", lConv.mHashJSPPREFIXES("b"))
        Assert.Equal("m.tld", lConv.mHashJSPPREFIXES("m"))
    End Sub

    <Fact>
    Public Sub AttributeExpressionsMoveIntoJspAttributeElements()
        Dim lConv As J2TConverterIn10 = NewConverter(
            "<div class=""<%= a %>"" id=""d"">" & vbLf &
            "<span title='<%= b %>'>" & vbLf &
            "<td width=<%= c %> align=""left"">")
        Assert.Equal(
            "<div  id=""d""><bi:jspattribute name=""class""><%= a %></bi:jspattribute>" & vbLf &
            "<span ><bi:jspattribute name=""title""><%= b %></bi:jspattribute>" & vbLf &
            "<td  align=""left""><bi:jspattribute style=""noquotes"" name=""width""><%= c %></bi:jspattribute>",
            Run(lConv, 1, 2))
        ' The step reports its success through the interface too, not only through State.
        Assert.True(CType(lConv.mSteJSPATTRIBSWRAP, IWADConversionStep).Execute())
    End Sub

    <Fact>
    Public Sub CommentsAndScriptingElementsAreMasked()
        Dim lConv As J2TConverterIn10 = NewConverter(
            "<%-- a <b> & c --%>" & vbLf &
            "<%! int n = 0; %>" & vbLf &
            "<%=a%>x<%= ""q"" %>" & vbLf &
            "<% if (n < 1) { %>y<% } %>")
        Assert.Equal(
            "<bi:jspcomment content="" a &lt;b&gt; &amp; c "" />" & vbLf &
            "<jsp:declaration content="" int n = 0; "" />" & vbLf &
            "<jsp:expression content=""a"" />x<jsp:expression content="" &quot;q&quot; "" />" & vbLf &
            "<jsp:scriplet content=""if (n &lt; 1) { "" />y<jsp:scriplet content=""} "" />",
            Run(lConv, 1, 2, 3, 4, 5))
        ' Each replacement is one row of its step in the log.
        Assert.Equal(1, lConv.DtaStepList.Select("STEPID = 'JSPCOMMENTS'").Length)
        Assert.Equal(5, lConv.DtaStepList.Select("STEPID = 'JSPSCRIPTING'").Length)
        Assert.True(CType(lConv.mSteJSPSCRIPTINGELEMENTS, IWADConversionStep).Execute())

        ' Each comment ends at its own closing, also across lines.
        lConv.TextIN = "<%-- a --%><p><%-- b --%>" & vbLf & "<%-- c" & vbLf & "d --%>"
        Assert.Equal(
            "<bi:jspcomment content="" a "" /><p><bi:jspcomment content="" b "" />" & vbLf &
            "<bi:jspcomment content="" c" & vbLf & "d "" />",
            Run(lConv, 1, 2, 3))

        ' Each declaration ends at its own closing; code may span lines.
        lConv.TextIN = "<%! int a; %><p><%! int b; %>" & vbLf & "<%" & vbLf & "a++;" & vbLf & "%><%=" & vbLf & "a %>"
        Assert.Equal(
            "<jsp:declaration content="" int a; "" /><p><jsp:declaration content="" int b; "" />" & vbLf &
            "<jsp:scriplet content=""a++;" & vbLf & """ /><jsp:expression content=""" & vbLf & "a "" />",
            Run(lConv, 1, 2, 3, 4, 5))
    End Sub

    <Fact>
    Public Sub DirectivesBecomeXmlDirectiveElements()
        Dim lConv As J2TConverterIn10 = NewConverter(
            "<%@ page import=""java.util.Date"" %>" & vbLf &
            "<%@include file=""head.jsp""%>" & vbLf &
            "<%@ taglib uri=""bitld"" prefix=""bi"" %>")
        Assert.Equal(
            "<jsp:directive.page import=""java.util.Date""  />" & vbLf &
            "<jsp:directive.include file=""head.jsp"" />" & vbLf &
            "<jsp:directive.taglib uri=""bitld"" prefix=""bi""  />",
            Run(lConv, 1, 2, 3, 4))
        Assert.True(CType(lConv.mSteJSPDIRECTIVES, IWADConversionStep).Execute())

        ' Two directives on one line stay two; a directive may span lines.
        lConv.TextIN = "<%@ page import=""x"" %><%@ taglib uri=""bitld"" prefix=""bi"" %>" & vbLf &
                       "<%@ page language=""java""" & vbLf & " contentType=""text/html"" %>"
        Assert.Equal(
            "<jsp:directive.page import=""x""  /><jsp:directive.taglib uri=""bitld"" prefix=""bi""  />" & vbLf &
            "<jsp:directive.page language=""java""" & vbLf & " contentType=""text/html""  />",
            Run(lConv, 1, 2, 3, 4))
    End Sub

    <Fact>
    Public Sub RootIsInsertedWithTheNamespacesOfThePrefixes()
        ' Without the tag library step the root step does not run.
        Dim lConv As J2TConverterIn10 = NewConverter("<p/>")
        Assert.False(lConv.ExecuteStep(J2TConverterIn10.EnumSteps.INSERTROOT))
        Assert.Null(lConv.mSteINSERTROOT)
        Assert.Equal("<p/>", lConv.TextOut)

        lConv.TextIN = "<%@ taglib uri=""bitld"" prefix=""bi"" %>" & vbLf &
                       "<%@ taglib uri=""my.tld"" prefix=""my"" %>" & vbLf & "<p/>"
        Dim lOut As String = Run(lConv, 1, 6)
        Assert.EndsWith("<p/>" & vbCrLf & "</bi:bisp>", lOut)
        Dim lRoot As String = lOut.Substring(0, lOut.IndexOf(">") + 1)
        Assert.Contains(" xmlns:bi=""" & cBIURI & """", lRoot)
        Assert.Contains(" xmlns:jsp=""" & cJSPURI & """", lRoot)
        Assert.Contains(" xmlns:my=""urn:jsptld:my.tld""", lRoot)

        ' A root already there gets the declarations it lacks and is not wrapped again.
        lConv.TextIN = "<%@ taglib uri=""bitld"" prefix=""bi"" %>" & vbLf & "<bi:bisp><p/></bi:bisp>"
        lOut = Run(lConv, 1, 6)
        Assert.Equal(1, System.Text.RegularExpressions.Regex.Matches(lOut, "<bi:bisp").Count)
        Assert.Contains("<bi:bisp xmlns:", lOut)

        ' A line break after the root's name is found as well.
        lConv.TextIN = "<%@ taglib uri=""bitld"" prefix=""bi"" %>" & vbLf &
                       "<bi:bisp" & vbLf & " xmlns:bi=""" & cBIURI & """><p/></bi:bisp>"
        Assert.Contains("<bi:bisp" & vbLf & " xmlns:bi=""" & cBIURI & """ xmlns:jsp=""" & cJSPURI & """><p/>", Run(lConv, 1, 6))
    End Sub

    <Fact>
    Public Sub ParseErrorAbortsTheParseStep()
        Dim lConv As J2TConverterIn10 = NewConverter("<bi:bisp xmlns:bi=""" & cBIURI & """><p/></bi:bisp>")
        Assert.True(lConv.ExecuteStep(J2TConverterIn10.EnumSteps.PARSEJSPDOC))
        Assert.NotNull(lConv.XDocOut)

        ' A failed parse leaves no document from the run before.
        lConv.TextIN = "<bi:bisp xmlns:bi=""" & cBIURI & """><bi:QUERY value=""Q1""></bi:bisp>"
        Assert.False(lConv.ExecuteStep(J2TConverterIn10.EnumSteps.PARSEJSPDOC))
        Assert.Equal(IWADConversion.EnumState.Aborted, lConv.mStePARSEJSPDOC.State)
        Assert.Null(lConv.XDocOut)
        Assert.Equal("", lConv.TextOut)

        ' At Info tracing the step goes visual; the dialog closed without OK aborts it too.
        lConv.TraceSW.Level = TraceLevel.Info
        lConv.TextIN = "<bi:bisp xmlns:bi=""" & cBIURI & """><p/></bi:bisp>"
        Assert.False(lConv.ExecuteStep(J2TConverterIn10.EnumSteps.PARSEJSPDOC))
        Assert.Null(lConv.XDocOut)
    End Sub

End Class
