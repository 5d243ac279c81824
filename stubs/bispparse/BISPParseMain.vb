' Stand-in for the host program's markup parser (com.sap.bi.et.wad.bispparse.BISPParseMain): it
' reads template text written as HTML and writes it as well-formed XHTML, reporting each problem
' in Config.errxml. The parsing itself is handed on to HtmlAgilityPack; this class applies the
' settings of Config to the tree it gives and writes the output.

Imports System.Collections.Generic
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Xml
Imports HtmlAgilityPack

Namespace com.sap.bi.et.wad.bispparse

    ''' <summary>
    ''' The markup parser.
    ''' </summary>
    ''' <remarks>
    ''' The document keeps the structure the text gives it: no html, head or body is added and no
    ''' content is moved into them. Start tags without their end tag are closed where the parent
    ''' closes (silently for tags whose end tag HTML leaves optional), stray end tags are dropped,
    ''' attributes are quoted, valueless attributes get a value, HTML entities become character
    ''' references, and text, comments, script and style are escaped so that the output loads as XML.
    ''' What makes the output unusable (an unclosed custom tag, an unknown tag, an undeclared prefix,
    ''' more than one root, ...) is an Error; what was mended is a Warning.
    ''' </remarks>
    Public Class BISPParseMain

        ''' <summary>
        ''' The outcome of a parse, ordered so that up to Warning the output can be used.
        ''' </summary>
        Public Enum ParseResults
            Success = 0
            Warning = 1
            [Error] = 2
        End Enum

        ''' <summary>
        ''' Message class under which Config.mDelegGetText is asked for the message texts.
        ''' </summary>
        Public Const cMsgClass As String = "BISPPARSE"

        Private Shared ReadOnly sKnownTags As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
            "a", "abbr", "acronym", "address", "applet", "area", "b", "base", "basefont", "bdo", "bgsound",
            "big", "blink", "blockquote", "body", "br", "button", "caption", "center", "cite", "code", "col",
            "colgroup", "comment", "dd", "del", "dfn", "dir", "div", "dl", "dt", "em", "embed", "fieldset",
            "font", "form", "frame", "frameset", "h1", "h2", "h3", "h4", "h5", "h6", "head", "hr", "html", "i",
            "iframe", "ilayer", "img", "input", "ins", "isindex", "kbd", "keygen", "label", "layer", "legend",
            "li", "link", "listing", "map", "marquee", "menu", "meta", "multicol", "nextid", "nobr", "noembed",
            "noframes", "nolayer", "noscript", "object", "ol", "optgroup", "option", "p", "param", "plaintext",
            "pre", "q", "rb", "rbc", "rp", "rt", "rtc", "ruby", "s", "samp", "script", "select", "server",
            "small", "spacer", "span", "strike", "strong", "style", "sub", "sup", "table", "tbody", "td",
            "textarea", "tfoot", "th", "thead", "title", "tr", "tt", "u", "ul", "var", "wbr", "xmp"}

        Private Shared ReadOnly sEmptyTags As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
            "area", "base", "basefont", "bgsound", "br", "col", "embed", "frame", "hr", "img", "input",
            "isindex", "keygen", "link", "meta", "param", "spacer", "wbr"}

        Private Shared ReadOnly sOptionalEndTags As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
            "body", "colgroup", "dd", "dt", "head", "html", "li", "optgroup", "option", "p", "tbody", "td",
            "tfoot", "th", "thead", "tr"}

        Private Shared ReadOnly sEntityRx As New Regex("&(#[0-9]+;|#[xX][0-9a-fA-F]+;|([A-Za-z][A-Za-z0-9]*);)?")

        Private Shared ReadOnly sRawTextTags As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
            "script", "style"}

        Private Shared ReadOnly sBooleanAttributes As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
            "checked", "compact", "declare", "defer", "disabled", "ismap", "multiple", "nohref", "noresize",
            "noshade", "nowrap", "readonly", "selected"}

        Private Shared ReadOnly sKnownAttributes As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
            "abbr", "accept", "accept-charset", "accesskey", "action", "align", "alink", "alt", "archive",
            "axis", "background", "bgcolor", "border", "cellpadding", "cellspacing", "char", "charoff",
            "charset", "checked", "cite", "class", "classid", "clear", "code", "codebase", "codetype", "color",
            "cols", "colspan", "compact", "content", "coords", "data", "datetime", "declare", "defer", "dir",
            "disabled", "enctype", "face", "for", "frame", "frameborder", "headers", "height", "href",
            "hreflang", "hspace", "http-equiv", "id", "ismap", "label", "lang", "language", "link", "longdesc",
            "marginheight", "marginwidth", "maxlength", "media", "method", "multiple", "name", "nohref",
            "noresize", "noshade", "nowrap", "object", "profile", "prompt", "readonly", "rel", "rev", "rows",
            "rowspan", "rules", "scheme", "scope", "scrolling", "selected", "shape", "size", "span", "src",
            "standby", "start", "style", "summary", "tabindex", "target", "text", "title", "type", "usemap",
            "valign", "value", "valuetype", "version", "vlink", "vspace", "width"}

        ''' <summary>
        ''' One problem found.
        ''' </summary>
        Private Class ParseProblem
            Public Seq As Integer
            Public Line As Integer
            Public Col As Integer
            Public Severity As ParseResults
            Public Key As String
            Public Msg As String
            Public Text As String
        End Class

        Private ReadOnly mConfig As Config
        Private mSource As String
        ' Where the text being parsed starts in the template (1-based): markup inside a title is
        ' parsed on its own, and its problems are moved to their place in the template.
        Private mBaseLine As Integer = 1
        Private mBaseCol As Integer = 1
        Private ReadOnly mOut As New StringBuilder
        Private ReadOnly mProblems As New List(Of ParseProblem)
        Private mRootCount As Integer

        Public Sub New()
            Me.New(New Config, "")
        End Sub

        Private Sub New(ByVal iConfig As Config, ByVal iSource As String)
            mConfig = iConfig
            mSource = iSource
        End Sub

        ''' <summary>
        ''' Parses the text read from iReader, writes the document to iWriter and fills
        ''' iConfig.errxml with the problems found. Returns the worst ParseResults found, as
        ''' Integer. iName (the template's name) and iObj are not used by this stand-in.
        ''' </summary>
        Public Shared Function Main(ByVal iName As String, ByVal iReader As TextReader, ByVal iWriter As TextWriter, ByVal iObj As Object, ByVal iConfig As Config) As Integer
            If iReader Is Nothing Then Throw New ArgumentNullException("iReader")
            If iWriter Is Nothing Then Throw New ArgumentNullException("iWriter")
            If iConfig Is Nothing Then iConfig = New Config
            Dim lParser As New BISPParseMain(iConfig, iReader.ReadToEnd())
            Dim lResult As ParseResults = lParser.Run()
            iWriter.Write(lParser.mOut.ToString())
            iWriter.Flush()
            lParser.WriteErrors()
            Return CInt(lResult)
        End Function

        Private Function Run() As ParseResults
            Dim lDoc As HtmlDocument = Parse(mSource)

            Dim lScope As New HashSet(Of String)(StringComparer.Ordinal) From {"xml", "xmlns"}
            WriteNodes(lDoc.DocumentNode.ChildNodes, lScope, True)
            If mRootCount = 0 Then Report(1, 1, ParseResults.Error, "", "017")

            Dim lResult As ParseResults = ParseResults.Success
            For Each lProblem As ParseProblem In mProblems
                If lProblem.Severity > lResult Then lResult = lProblem.Severity
            Next
            Return lResult
        End Function

#Region "Writing the document"

        ''' <summary>
        ''' Parses iText. Unclosed tags are judged later from the tree; the other complaints of the
        ''' parse are reported here.
        ''' </summary>
        Private Function Parse(ByVal iText As String) As HtmlDocument
            Dim lDoc As New HtmlDocument
            lDoc.OptionCheckSyntax = True
            lDoc.LoadHtml(iText)
            For Each lError As HtmlParseError In lDoc.ParseErrors
                Dim lName As String = EndTagName(lError.SourceText)
                Select Case lError.Code
                    Case HtmlParseErrorCode.TagNotOpened
                        Report(lError.Line, lError.LinePosition + 1, If(lName.Contains(":"), ParseResults.Error, ParseResults.Warning), lName, "003", lName)
                    Case HtmlParseErrorCode.EndTagNotRequired, HtmlParseErrorCode.EndTagInvalidHere
                        Report(lError.Line, lError.LinePosition + 1, ParseResults.Warning, lName, "014", lName)
                End Select
            Next
            Return lDoc
        End Function

        ''' <summary>
        ''' The parse takes a title's content as plain text; in a template it may hold tags (custom
        ''' tags, objects), so markup in it is parsed on its own and written as markup.
        ''' </summary>
        Private Sub WriteTitleContent(ByVal iNode As HtmlNode, ByVal iScope As HashSet(Of String))
            Dim lSaved() As Object = {mSource, mBaseLine, mBaseCol}
            Dim lFirst As HtmlNode = iNode.FirstChild
            MapPosition(lFirst.Line, lFirst.LinePosition + 1, mBaseLine, mBaseCol)
            mSource = iNode.InnerHtml
            Dim lDoc As HtmlDocument = Parse(mSource)
            WriteNodes(lDoc.DocumentNode.ChildNodes, iScope, False)
            mSource = CStr(lSaved(0))
            mBaseLine = CInt(lSaved(1))
            mBaseCol = CInt(lSaved(2))
        End Sub

        ''' <summary>
        ''' The place in the template of line iLine, column iCol (1-based) of the text being parsed.
        ''' </summary>
        Private Sub MapPosition(ByVal iLine As Integer, ByVal iCol As Integer, ByRef eLine As Integer, ByRef eCol As Integer)
            If iLine <= 1 Then
                eLine = mBaseLine
                eCol = mBaseCol + Math.Max(iCol, 1) - 1
            Else
                eLine = mBaseLine + iLine - 1
                eCol = iCol
            End If
        End Sub

        Private Sub WriteNodes(ByVal iNodes As IEnumerable(Of HtmlNode), ByVal iScope As HashSet(Of String), ByVal iTop As Boolean)
            For Each lNode As HtmlNode In New List(Of HtmlNode)(iNodes)
                Select Case lNode.NodeType
                    Case HtmlNodeType.Element
                        If iTop Then
                            mRootCount += 1
                            If mRootCount = 2 Then Report(lNode.Line, lNode.LinePosition + 1, ParseResults.Error, TagKeyOf(lNode), "013", lNode.OriginalName)
                        End If
                        WriteElement(lNode, iScope, iTop)
                    Case HtmlNodeType.Text
                        Dim lText As String = CType(lNode, HtmlTextNode).Text
                        If iTop AndAlso lText.Trim().Length > 0 Then
                            Report(lNode.Line, lNode.LinePosition + 1, ParseResults.Error, "", "012")
                        End If
                        WriteText(lText, lNode.Line, lNode.LinePosition + 1)
                    Case HtmlNodeType.Comment
                        WriteComment(lNode, iTop)
                End Select
            Next
        End Sub

        Private Sub WriteElement(ByVal iNode As HtmlNode, ByVal iScope As HashSet(Of String), ByVal iTop As Boolean)
            Dim lName As String = iNode.OriginalName
            Dim lLine As Integer = iNode.Line
            Dim lCol As Integer = iNode.LinePosition + 1
            Dim lPrefix As String = If(lName.Contains(":"), lName.Substring(0, lName.IndexOf(":"c)), Nothing)
            Dim lKnown As Boolean = lPrefix Is Nothing AndAlso sKnownTags.Contains(lName)
            Dim lCustom As Config.CustomTag = mConfig.FindCustomTag(lName)
            Dim lTagKey As String = TagKeyOf(iNode)

            If Not IsXmlName(lName) Then
                Report(lLine, lCol, ParseResults.Error, lTagKey, "016", lName)
                WriteNodes(iNode.ChildNodes, iScope, iTop)
                Return
            End If
            If lPrefix Is Nothing AndAlso Not lKnown AndAlso lCustom Is Nothing Then
                Report(lLine, lCol, ParseResults.Error, lTagKey, "004", lName)
            End If

            ' The attributes, first of each name kept; xmlns declarations widen the prefix scope.
            Dim lAttributes As New List(Of KeyValuePair(Of String, String))
            Dim lWritten As New HashSet(Of String)(StringComparer.Ordinal)
            Dim lScope As HashSet(Of String) = iScope
            For Each lAttr As HtmlAttribute In iNode.Attributes
                Dim lAttrName As String = AttributeName(lAttr.OriginalName, lKnown)
                If Not IsXmlName(lAttrName) Then
                    Report(lAttr.Line, lAttr.LinePosition + 1, ParseResults.Warning, lTagKey, "009", lAttr.OriginalName, lName)
                    Continue For
                End If
                If Not lWritten.Add(lAttrName) Then
                    Report(lAttr.Line, lAttr.LinePosition + 1, ParseResults.Warning, lTagKey, "008", lAttrName, lName)
                    Continue For
                End If
                Dim lValue As String
                If lAttr.QuoteType = AttributeValueQuote.WithoutValue Then
                    lValue = If(sBooleanAttributes.Contains(lAttrName), lAttrName.ToLowerInvariant(), "")
                Else
                    lValue = NormalizeEntities(lAttr.Value, lAttr.Line, lAttr.LinePosition + 1)
                End If
                If lAttrName.StartsWith("xmlns:", StringComparison.Ordinal) Then
                    If lScope Is iScope Then lScope = New HashSet(Of String)(iScope, StringComparer.Ordinal)
                    lScope.Add(lAttrName.Substring(6))
                End If
                lAttributes.Add(New KeyValuePair(Of String, String)(lAttrName, lValue))
            Next

            ' A prefixed tag needs its prefix declared in XML (not in HTML); CheckPrefixTags wants it
            ' declared as a custom tag too, and takes a declared namespace as a lesser fault.
            Dim lOutName As String = TagName(lName, lKnown)
            If lPrefix IsNot Nothing AndAlso Not lScope.Contains(lPrefix) AndAlso mConfig.xHTML Then
                Report(lLine, lCol, ParseResults.Error, lTagKey, "007", lPrefix, lName)
            ElseIf lPrefix IsNot Nothing AndAlso lCustom Is Nothing AndAlso mConfig.CheckPrefixTags Then
                Report(lLine, lCol, If(lScope.Contains(lPrefix), ParseResults.Warning, ParseResults.Error), lTagKey, "005", lName)
            ElseIf lCustom IsNot Nothing AndAlso Not mConfig.SuppressKnownCustomTagWarning Then
                Report(lLine, lCol, ParseResults.Warning, lTagKey, "006", lName)
            End If
            If mConfig.xHTML Then
                For Each lAttr As KeyValuePair(Of String, String) In lAttributes
                    Dim lColon As Integer = lAttr.Key.IndexOf(":"c)
                    If lColon > 0 AndAlso Not lScope.Contains(lAttr.Key.Substring(0, lColon)) Then
                        Report(lLine, lCol, ParseResults.Error, lTagKey, "007", lAttr.Key.Substring(0, lColon), lAttr.Key)
                    End If
                Next
            End If

            ' Where the element ends: empty tags, and custom tags with white space before "&gt;" when
            ' SpaceGTIndicatesEmpty, hand what the parse nested in them on to their parent.
            Dim lExplicitEnd As Boolean = iNode.EndNode IsNot Nothing AndAlso iNode.EndNode IsNot iNode _
                AndAlso Not String.IsNullOrEmpty(iNode.EndNode.OriginalName)
            Dim lSelfClosed As Boolean = iNode.EndNode Is iNode
            Dim lEmpty As Boolean = lKnown AndAlso sEmptyTags.Contains(lName)
            If Not lEmpty AndAlso Not lExplicitEnd AndAlso Not lSelfClosed AndAlso lCustom IsNot Nothing _
                AndAlso mConfig.SpaceGTIndicatesEmpty AndAlso SpaceBeforeGT(iNode.StreamPosition) Then
                lEmpty = True
            End If
            If Not lEmpty AndAlso Not lExplicitEnd AndAlso Not lSelfClosed _
                AndAlso Not (lKnown AndAlso sOptionalEndTags.Contains(lName)) Then
                If lKnown Then
                    Report(lLine, lCol, ParseResults.Warning, lTagKey, "001", lName)
                Else
                    Report(lLine, lCol, ParseResults.Error, lTagKey, "002", lName)
                End If
            End If
            If lEmpty AndAlso iNode.HasChildNodes AndAlso lKnown Then
                Report(lLine, lCol, ParseResults.Warning, lTagKey, "015", lName)
            End If

            mOut.Append("<"c).Append(lOutName)
            For Each lAttr As KeyValuePair(Of String, String) In lAttributes
                If Not mConfig.xHTML AndAlso sBooleanAttributes.Contains(lAttr.Key) AndAlso lAttr.Value.Equals(lAttr.Key, StringComparison.OrdinalIgnoreCase) Then
                    mOut.Append(" "c).Append(lAttr.Key)
                Else
                    mOut.Append(" "c).Append(lAttr.Key).Append("=""").Append(EscapeAttribute(lAttr.Value)).Append(""""c)
                End If
            Next

            Dim lMarked As Boolean = mConfig.TidyMark AndAlso lKnown AndAlso lName.Equals("head", StringComparison.OrdinalIgnoreCase)
            If lEmpty OrElse (Not iNode.HasChildNodes AndAlso Not lMarked AndAlso mConfig.xHTML AndAlso (lSelfClosed OrElse Not lKnown)) Then
                mOut.Append(If(mConfig.xHTML, " />", ">"))
                WriteNodes(iNode.ChildNodes, iScope, iTop)
                Return
            End If

            mOut.Append(">"c)
            If lMarked Then WriteGeneratorMark()
            If lKnown AndAlso sRawTextTags.Contains(lName) Then
                WriteRawText(iNode.InnerHtml)
            ElseIf lKnown AndAlso lName.Equals("title", StringComparison.OrdinalIgnoreCase) AndAlso iNode.InnerHtml.Contains("<") Then
                WriteTitleContent(iNode, lScope)
            Else
                WriteNodes(iNode.ChildNodes, lScope, False)
            End If
            mOut.Append("</").Append(lOutName).Append(">"c)
        End Sub

        Private Sub WriteGeneratorMark()
            mOut.Append("<meta name=""generator"" content=""HTML parser stand-in""").Append(If(mConfig.xHTML, " />", ">"))
        End Sub

        ''' <summary>
        ''' Script and style text: in XHTML it goes into a CDATA section when it holds markup
        ''' characters.
        ''' </summary>
        Private Sub WriteRawText(ByVal iText As String)
            If mConfig.xHTML AndAlso (iText.IndexOf("<"c) >= 0 OrElse iText.IndexOf("&"c) >= 0) Then
                mOut.Append("<![CDATA[").Append(iText.Replace("]]>", "]]]]><![CDATA[>")).Append("]]>")
            Else
                mOut.Append(iText)
            End If
        End Sub

        ''' <summary>
        ''' Text, escaped. Server script blocks left in the text lose their meaning by that, so each
        ''' gives a warning.
        ''' </summary>
        Private Sub WriteText(ByVal iText As String, ByVal iLine As Integer, ByVal iCol As Integer)
            Dim lScript As Integer = iText.IndexOf("<%", StringComparison.Ordinal)
            While lScript >= 0
                Dim lLine As Integer = iLine
                Dim lCol As Integer = iCol
                Advance(iText, lScript, lLine, lCol)
                Report(lLine, lCol, ParseResults.Warning, "", "019")
                lScript = iText.IndexOf("<%", lScript + 2, StringComparison.Ordinal)
            End While
            mOut.Append(NormalizeEntities(iText, iLine, iCol).Replace("<", "&lt;").Replace(">", "&gt;"))
        End Sub

        ''' <summary>
        ''' Comments, document type declarations, CDATA sections and processing instructions, which
        ''' the parse all gives as comments.
        ''' </summary>
        Private Sub WriteComment(ByVal iNode As HtmlNode, ByVal iTop As Boolean)
            Dim lText As String = CType(iNode, HtmlCommentNode).Comment
            If lText.StartsWith("<!--", StringComparison.Ordinal) Then
                Dim lBody As String = lText.Substring(4)
                If lBody.EndsWith("-->", StringComparison.Ordinal) Then lBody = lBody.Substring(0, lBody.Length - 3)
                Dim lFixed As String = lBody
                While lFixed.Contains("--")
                    lFixed = lFixed.Replace("--", "- -")
                End While
                If lFixed.EndsWith("-", StringComparison.Ordinal) Then lFixed &= " "
                If lFixed <> lBody Then Report(iNode.Line, iNode.LinePosition + 1, ParseResults.Warning, "", "011")
                mOut.Append("<!--").Append(lFixed).Append("-->")
            ElseIf lText.StartsWith("<!DOCTYPE", StringComparison.OrdinalIgnoreCase) Then
                If mConfig.SAPDiscardDocTypeNodes Then Return
                If mRootCount > 0 Then
                    Report(iNode.Line, iNode.LinePosition + 1, ParseResults.Warning, "", "018")
                    Return
                End If
                mOut.Append(lText)
            ElseIf lText.StartsWith("<![CDATA[", StringComparison.Ordinal) AndAlso lText.EndsWith("]]>", StringComparison.Ordinal) Then
                If iTop Then Report(iNode.Line, iNode.LinePosition + 1, ParseResults.Error, "", "012")
                mOut.Append(If(mConfig.xHTML, lText, EscapeText(lText.Substring(9, lText.Length - 12))))
            ElseIf lText.StartsWith("<?", StringComparison.Ordinal) Then
                ' An XML declaration is kept only where XML allows it: at the very start.
                If lText.StartsWith("<?xml ", StringComparison.OrdinalIgnoreCase) AndAlso mOut.Length > 0 Then Return
                If mConfig.xHTML Then mOut.Append(lText)
            Else
                WriteText(lText, iNode.Line, iNode.LinePosition + 1)
            End If
        End Sub

#End Region

#Region "Names, entities, escaping"

        ''' <summary>
        ''' The tag name as written: in lower case unless casing is kept, and HTML names in lower
        ''' case when FixKnownTagCasing.
        ''' </summary>
        Private Function TagName(ByVal iName As String, ByVal iKnown As Boolean) As String
            Dim lKeep As Boolean = mConfig.RetainTagCasing OrElse mConfig.KeepTagCasing
            If Not lKeep OrElse (iKnown AndAlso mConfig.FixKnownTagCasing) Then Return iName.ToLowerInvariant()
            Return iName
        End Function

        ''' <summary>
        ''' The attribute name as written: in lower case unless casing is kept, and HTML attribute
        ''' names of HTML tags in lower case when FixKnownAttributeCasing.
        ''' </summary>
        Private Function AttributeName(ByVal iName As String, ByVal iKnownTag As Boolean) As String
            Dim lKeep As Boolean = mConfig.RetainAttributeCasing OrElse mConfig.KeepAttributeCasing
            Dim lKnownAttr As Boolean = iKnownTag AndAlso (sKnownAttributes.Contains(iName) _
                OrElse iName.StartsWith("on", StringComparison.OrdinalIgnoreCase))
            If Not lKeep OrElse (lKnownAttr AndAlso mConfig.FixKnownAttributeCasing) Then Return iName.ToLowerInvariant()
            Return iName
        End Function

        Private Shared Function IsXmlName(ByVal iName As String) As Boolean
            If String.IsNullOrEmpty(iName) OrElse iName.StartsWith(":") OrElse iName.EndsWith(":") Then Return False
            If iName.IndexOf(":"c) <> iName.LastIndexOf(":"c) Then Return False
            Try
                XmlConvert.VerifyName(iName)
                Return True
            Catch ex As XmlException
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Leaves character references and the five XML entities as they are, turns other known
        ''' HTML entities into character references and escapes every other "&amp;".
        ''' </summary>
        Private Function NormalizeEntities(ByVal iText As String, ByVal iLine As Integer, ByVal iCol As Integer) As String
            If iText.IndexOf("&"c) < 0 Then Return iText
            Dim lOut As New StringBuilder
            Dim lLast As Integer = 0
            For Each lMatch As Match In sEntityRx.Matches(iText)
                lOut.Append(iText, lLast, lMatch.Index - lLast)
                lLast = lMatch.Index + lMatch.Length
                If Not lMatch.Groups(1).Success Then
                    lOut.Append("&amp;")
                ElseIf Not lMatch.Groups(2).Success Then
                    lOut.Append(lMatch.Value)
                Else
                    Dim lEntity As String = lMatch.Groups(2).Value
                    Dim lCode As Integer
                    If lEntity = "amp" OrElse lEntity = "lt" OrElse lEntity = "gt" OrElse lEntity = "quot" OrElse lEntity = "apos" Then
                        lOut.Append(lMatch.Value)
                    ElseIf HtmlEntity.EntityValue.TryGetValue(lEntity, lCode) Then
                        lOut.Append("&#").Append(lCode).Append(";"c)
                    Else
                        Dim lLine As Integer = iLine
                        Dim lCol As Integer = iCol
                        Advance(iText, lMatch.Index, lLine, lCol)
                        Report(lLine, lCol, ParseResults.Warning, "", "010", lEntity)
                        lOut.Append("&amp;").Append(lEntity).Append(";"c)
                    End If
                End If
            Next
            lOut.Append(iText, lLast, iText.Length - lLast)
            Return lOut.ToString()
        End Function

        ''' <summary>
        ''' Moves the 1-based position eLine/eCol of iText's start on to its character iIndex.
        ''' </summary>
        Private Shared Sub Advance(ByVal iText As String, ByVal iIndex As Integer, ByRef eLine As Integer, ByRef eCol As Integer)
            For i As Integer = 0 To iIndex - 1
                If iText(i) = vbLf Then
                    eLine += 1
                    eCol = 1
                Else
                    eCol += 1
                End If
            Next
        End Sub

        ''' <summary>
        ''' An attribute value for the output. Line breaks and tabs become character references, so
        ''' that loading the output as XML does not turn them into spaces.
        ''' </summary>
        Private Shared Function EscapeAttribute(ByVal iValue As String) As String
            Return iValue.Replace("<", "&lt;").Replace("""", "&quot;").Replace(vbCr, "&#13;").Replace(vbLf, "&#10;").Replace(vbTab, "&#9;")
        End Function

        Private Shared Function EscapeText(ByVal iValue As String) As String
            Return iValue.Replace("&", "&amp;").Replace("<", "&lt;").Replace(">", "&gt;")
        End Function

        ''' <summary>
        ''' True when the start tag at iPos ends with white space before its "&gt;".
        ''' </summary>
        Private Function SpaceBeforeGT(ByVal iPos As Integer) As Boolean
            Dim lQuote As Char = Nothing
            For i As Integer = iPos + 1 To mSource.Length - 1
                Dim c As Char = mSource(i)
                If lQuote <> Nothing Then
                    If c = lQuote Then lQuote = Nothing
                ElseIf c = """"c OrElse c = "'"c Then
                    lQuote = c
                ElseIf c = ">"c Then
                    Return Char.IsWhiteSpace(mSource(i - 1))
                End If
            Next
            Return False
        End Function

        ''' <summary>
        ''' The key of the tag a problem is about: its name, and its name (or id) attribute after a space.
        ''' </summary>
        Private Shared Function TagKeyOf(ByVal iNode As HtmlNode) As String
            Dim lName As String = iNode.GetAttributeValue("name", "")
            If lName.Trim().Length = 0 Then lName = iNode.GetAttributeValue("id", "")
            If lName.Trim().Length = 0 OrElse lName.Contains(" ") Then Return iNode.OriginalName
            Return iNode.OriginalName & " " & lName.Trim()
        End Function

        Private Shared Function EndTagName(ByVal iSourceText As String) As String
            Return If(iSourceText, "").Trim().TrimStart("<"c, "/"c).TrimEnd(">"c).Trim()
        End Function

#End Region

#Region "Problems"

        ''' <summary>
        ''' Default texts of the messages; &amp;1 and &amp;2 take the arguments.
        ''' </summary>
        Private Shared ReadOnly sMessages As New Dictionary(Of String, String) From {
            {"001", "<&1> is not closed: </&1> was added"},
            {"002", "<&1> is not closed, and where a custom tag ends cannot be guessed"},
            {"003", "Unexpected </&1> was dropped"},
            {"004", "<&1> is not a known tag"},
            {"005", "<&1> has a prefix that no custom tag declaration covers"},
            {"006", "Custom tag <&1>"},
            {"007", "The prefix &1 of &2 is not declared"},
            {"008", "Attribute &1 of <&2> is given twice: the first is kept"},
            {"009", "Attribute &1 of <&2> has no valid name and was dropped"},
            {"010", "Unknown entity &&1; was written as text"},
            {"011", "Adjacent hyphens in a comment were separated"},
            {"012", "Text outside the root element"},
            {"013", "More than one root element: <&1>"},
            {"014", "</&1> is not needed here and was dropped"},
            {"015", "<&1> takes no content: its content was put after it"},
            {"016", "<&1> has no valid tag name"},
            {"017", "The document contains no element"},
            {"018", "A document type declaration after the root element was dropped"},
            {"019", "A server script block was written as text"}}

        Private Sub Report(ByVal iLine As Integer, ByVal iCol As Integer, ByVal iSeverity As ParseResults, ByVal iTagKey As String, ByVal iMsg As String, ByVal ParamArray iArgs() As String)
            Dim lText As String = sMessages(iMsg)
            If mConfig.mDelegGetText IsNot Nothing Then
                Dim lLocal As String = mConfig.mDelegGetText(cMsgClass, iMsg, lText)
                If Not String.IsNullOrEmpty(lLocal) Then lText = lLocal
            End If
            For i As Integer = iArgs.Length - 1 To 0 Step -1
                lText = lText.Replace("&" & (i + 1).ToString(), iArgs(i))
            Next
            Dim lLine, lCol As Integer
            MapPosition(iLine, iCol, lLine, lCol)
            mProblems.Add(New ParseProblem With {.Seq = mProblems.Count, .Line = Math.Max(lLine, 1), .Col = Math.Max(lCol, 1), .Severity = iSeverity, .Key = iTagKey, .Msg = iMsg, .Text = lText})
        End Sub

        ''' <summary>
        ''' Replaces the content of the config's error document by the problems, in text order.
        ''' </summary>
        Private Sub WriteErrors()
            ' A stable sort by position: among equal positions the order of finding stays.
            Dim lOrdered As New List(Of ParseProblem)(mProblems)
            lOrdered.Sort(Function(a As ParseProblem, b As ParseProblem)
                              If a.Line <> b.Line Then Return a.Line.CompareTo(b.Line)
                              If a.Col <> b.Col Then Return a.Col.CompareTo(b.Col)
                              Return a.Seq.CompareTo(b.Seq)
                          End Function)
            Dim lDoc As XmlDocument = mConfig.errxml
            If lDoc Is Nothing Then
                lDoc = New XmlDocument
                mConfig.errxml = lDoc
            End If
            lDoc.RemoveAll()
            Dim lRoot As XmlElement = lDoc.CreateElement("errors")
            lDoc.AppendChild(lRoot)
            For Each lProblem As ParseProblem In lOrdered
                Dim lError As XmlElement = lDoc.CreateElement("error")
                lError.SetAttribute("line", lProblem.Line.ToString())
                lError.SetAttribute("col", lProblem.Col.ToString())
                lError.SetAttribute("severity", If(lProblem.Severity = ParseResults.Error, "Error", "Warning"))
                lError.SetAttribute("key", lProblem.Key)
                lError.SetAttribute("msg", lProblem.Msg)
                lError.InnerText = lProblem.Text
                lRoot.AppendChild(lError)
            Next
        End Sub

#End Region

    End Class

End Namespace
