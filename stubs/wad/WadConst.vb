' Stand-in for the host program's constants, texts, rules and resources
' (namespace com.sap.bi.et.wad.wadconst): IWebTemplate, GlobalConst, WADR3Text, WADHTMLEntities,
' BINamespaceManager, WADDirectories, Resources and rules. The stylesheets and data files named
' here are shipped in stubs/data/ and copied next to the stubs assembly as data/...

Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Xml

Namespace com.sap.bi.et.wad.wadconst

    ''' <summary>A web template open in the host designer (only passed around here).</summary>
    Public Interface IWebTemplate
    End Interface

    ''' <summary>Finds the stand-ins' data files: the data folder next to the stubs assembly.</summary>
    Friend NotInheritable Class DataFiles
        Private Sub New()
        End Sub

        ''' <summary>Full path of a file or folder below the data folder.</summary>
        Friend Shared Function PathOf(ByVal ParamArray iParts() As String) As String
            Dim lPath As String = Path.Combine(Path.GetDirectoryName(New Uri(GetType(DataFiles).Assembly.CodeBase).LocalPath), "data")
            For Each lPart As String In iParts
                lPath = Path.Combine(lPath, lPart)
            Next
            Return lPath
        End Function
    End Class

    ''' <summary>Global settings of the host designer.</summary>
    Public NotInheritable Class GlobalConst

        ''' <summary>Font family names for New Font(...).</summary>
        Public NotInheritable Class Fonts
            ''' <summary>The family of the dialog font.</summary>
            Public Shared StandardFontFamily As String = System.Drawing.SystemFonts.DefaultFont.FontFamily.Name
            ''' <summary>The family for emphasised texts: Tahoma where installed, else the standard one.</summary>
            Public Shared EnhancedFontFamily As String = InstalledOrStandard("Tahoma")

            Private Shared Function InstalledOrStandard(ByVal iFamily As String) As String
                Using lFonts As New System.Drawing.Text.InstalledFontCollection
                    For Each lFamily As System.Drawing.FontFamily In lFonts.Families
                        If String.Equals(lFamily.Name, iFamily, StringComparison.OrdinalIgnoreCase) Then Return lFamily.Name
                    Next
                End Using
                Return StandardFontFamily
            End Function
        End Class

        ''' <summary>The host's keyboard shortcuts.</summary>
        Public NotInheritable Class KeyShortCuts
            ''' <summary>The global help key (F1).</summary>
            Public Shared cHelpGlobal As New KeyShortCut(Keys.F1)
        End Class

        ''' <summary>One keyboard shortcut: a key with its modifiers.</summary>
        Public Class KeyShortCut
            Private mKeyData As Keys

            Public Sub New(ByVal iKeyData As Keys)
                mKeyData = iKeyData
            End Sub

            ''' <summary>True when the event's key and modifiers are exactly this shortcut.</summary>
            Public Function isKey(ByVal iArgs As KeyEventArgs) As Boolean
                If iArgs Is Nothing Then Return False
                Return iArgs.KeyData = mKeyData
            End Function
        End Class
    End Class

    ''' <summary>
    ''' The host's language-dependent texts. No text pool is at hand here, so each text is its
    ''' default, with the placeholders &amp;1, &amp;2 ... replaced by the arguments.
    ''' </summary>
    Public Module WADR3Text

        ''' <summary>Text number iNo: iDefault with &amp;n replaced by the n-th argument.</summary>
        Public Function WADText(ByVal iNo As String, ByVal iDefault As String, ByVal ParamArray iArgs() As String) As String
            Return FillPlaceholders(iDefault, iArgs)
        End Function

        ''' <summary>Server text iKey: its default iDefault.</summary>
        Public Function R3Text(ByVal iKey As String, ByVal iDefault As String) As String
            Return iDefault
        End Function

        Private Function FillPlaceholders(ByVal iText As String, ByVal iArgs() As String) As String
            If iText Is Nothing OrElse iArgs Is Nothing Then Return iText
            Dim lText As String = iText
            ' From the highest number down, so that &1 does not eat the start of &10.
            For i As Integer = iArgs.Length To 1 Step -1
                Dim lArg As String = iArgs(i - 1)
                If lArg Is Nothing Then lArg = ""
                lText = lText.Replace("&" & i.ToString, lArg)
            Next
            Return lText
        End Function
    End Module

    ''' <summary>
    ''' Entity cleansing around the HTML parser, so that what goes into it keeps its spaces and what
    ''' comes out of it loads as XML.
    ''' </summary>
    Public NotInheritable Class WADHTMLEntities
        Private Sub New()
        End Sub

        Private Shared ReadOnly sXmlEntities() As String = {"amp", "lt", "gt", "quot", "apos"}
        Private Shared ReadOnly sEntityRef As New Regex("&(#[0-9]+;|#[xX][0-9a-fA-F]+;|([A-Za-z][A-Za-z0-9]*);)?")

        ''' <summary>
        ''' Prepares an editor text for the parser: every space of the text content (outside tags,
        ''' comments, CDATA sections, processing instructions and server script tags) becomes
        ''' &amp;#32;, so the parser does not fold it, and named HTML entities become character
        ''' references. Markup is left as it is.
        ''' </summary>
        Public Shared Function CleanseParseInputRTFFromConversion(ByVal iText As String) As String
            If String.IsNullOrEmpty(iText) Then Return iText
            Dim lOut As New StringBuilder(iText.Length + iText.Length \ 4)
            Dim i As Integer = 0
            While i < iText.Length
                Dim lChar As Char = iText(i)
                If lChar = "<"c Then
                    Dim lEnd As Integer = MarkupEnd(iText, i)
                    lOut.Append(iText, i, lEnd - i)
                    i = lEnd
                ElseIf lChar = " "c Then
                    lOut.Append("&#32;")
                    i += 1
                Else
                    lOut.Append(lChar)
                    i += 1
                End If
            End While
            Return NamedEntitiesToReferences(lOut.ToString)
        End Function

        ''' <summary>
        ''' Makes the parser's output loadable as XML: &amp;#32; goes back to a space, named HTML
        ''' entities become character references, an ampersand that starts no reference becomes
        ''' &amp;amp;, and characters XML does not allow are dropped.
        ''' </summary>
        Public Shared Function CleanseParseOutput(ByVal iText As String) As String
            If String.IsNullOrEmpty(iText) Then Return iText
            Dim lText As String = iText.Replace("&#32;", " ")
            lText = NamedEntitiesToReferences(lText)
            Dim lOut As New StringBuilder(lText.Length)
            For Each lChar As Char In lText
                If lChar = ControlChars.Tab OrElse lChar = ControlChars.Cr OrElse lChar = ControlChars.Lf OrElse AscW(lChar) >= 32 AndAlso lChar <> ChrW(&HFFFE) AndAlso lChar <> ChrW(&HFFFF) Then
                    lOut.Append(lChar)
                End If
            Next
            Return lOut.ToString
        End Function

        ''' <summary>
        ''' Where the text holds more than one title element and some are empty (no text, or white
        ''' space only), the empty ones are removed; if all are empty, the first one stays.
        ''' </summary>
        Public Shared Function RemoveDoubleTitleIfOneIsEmpty(ByVal iText As String) As String
            If String.IsNullOrEmpty(iText) Then Return iText
            Dim lRx As New Regex("<title\b[^>]*?(/>|>(?<content>.*?)</title\s*>)", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            Dim lMatches As MatchCollection = lRx.Matches(iText)
            If lMatches.Count < 2 Then Return iText
            Dim lEmpty As New ArrayList
            For Each lMatch As Match In lMatches
                If lMatch.Groups("content").Value.Trim.Length = 0 Then lEmpty.Add(lMatch)
            Next
            If lEmpty.Count = 0 Then Return iText
            If lEmpty.Count = lMatches.Count Then lEmpty.RemoveAt(0)
            Dim lText As String = iText
            ' From the back, so that the earlier positions stay valid.
            For i As Integer = lEmpty.Count - 1 To 0 Step -1
                Dim lMatch As Match = CType(lEmpty(i), Match)
                lText = lText.Remove(lMatch.Index, lMatch.Length)
            Next
            Return lText
        End Function

        ''' <summary>Index just past the markup (tag, comment, CDATA, PI, script tag) starting at iStart.</summary>
        Private Shared Function MarkupEnd(ByVal iText As String, ByVal iStart As Integer) As Integer
            Dim lCloser As String = Nothing
            If String.CompareOrdinal(iText, iStart, "<!--", 0, 4) = 0 Then
                lCloser = "-->"
            ElseIf String.CompareOrdinal(iText, iStart, "<![CDATA[", 0, 9) = 0 Then
                lCloser = "]]>"
            ElseIf String.CompareOrdinal(iText, iStart, "<%", 0, 2) = 0 Then
                lCloser = "%>"
            ElseIf String.CompareOrdinal(iText, iStart, "<?", 0, 2) = 0 Then
                lCloser = "?>"
            End If
            If lCloser IsNot Nothing Then
                Dim lPos As Integer = iText.IndexOf(lCloser, iStart + 2, StringComparison.Ordinal)
                If lPos < 0 Then Return iText.Length
                Return lPos + lCloser.Length
            End If
            ' A "<" not followed by a name, "/" or "!" is text.
            If iStart + 1 >= iText.Length OrElse Not (Char.IsLetter(iText(iStart + 1)) OrElse iText(iStart + 1) = "/"c OrElse iText(iStart + 1) = "!"c) Then
                Return iStart + 1
            End If
            Dim lQuote As Char = Nothing
            For i As Integer = iStart + 1 To iText.Length - 1
                Dim lChar As Char = iText(i)
                If lQuote <> Nothing Then
                    If lChar = lQuote Then lQuote = Nothing
                ElseIf lChar = """"c OrElse lChar = "'"c Then
                    lQuote = lChar
                ElseIf lChar = ">"c Then
                    Return i + 1
                End If
            Next
            Return iText.Length
        End Function

        ''' <summary>Named HTML entities to character references; stray ampersands to &amp;amp;.</summary>
        Private Shared Function NamedEntitiesToReferences(ByVal iText As String) As String
            Return sEntityRef.Replace(iText, AddressOf ReplaceEntity)
        End Function

        Private Shared Function ReplaceEntity(ByVal iMatch As Match) As String
            If Not iMatch.Groups(1).Success Then Return "&amp;"
            If Not iMatch.Groups(2).Success Then Return iMatch.Value
            Dim lName As String = iMatch.Groups(2).Value
            If Array.IndexOf(sXmlEntities, lName) >= 0 Then Return iMatch.Value
            Dim lDecoded As String = System.Net.WebUtility.HtmlDecode(iMatch.Value)
            If lDecoded = iMatch.Value Then Return "&amp;" & lName & ";"
            Dim lOut As New StringBuilder
            For i As Integer = 0 To lDecoded.Length - 1
                If Char.IsHighSurrogate(lDecoded(i)) AndAlso i + 1 < lDecoded.Length Then
                    lOut.Append("&#").Append(Char.ConvertToUtf32(lDecoded(i), lDecoded(i + 1))).Append(";"c)
                    i += 1
                Else
                    lOut.Append("&#").Append(AscW(lDecoded(i)) And &HFFFF).Append(";"c)
                End If
            Next
            Return lOut.ToString
        End Function
    End Class

    ''' <summary>The namespace prefixes the template XPath expressions use.</summary>
    Public NotInheritable Class BINamespaceManager
        Private Sub New()
        End Sub

        Public Const cBI As String = "http://xml.sap.com/2005/01/bi/wad/bisp"
        Public Const cHTML As String = "http://www.w3.org/TR/REC-html40"

        ''' <summary>bi (template), h (HTML), jsp (server pages), cc (chart customizing), xsl.</summary>
        Public Shared xmlnsmgr As XmlNamespaceManager = CreateManager()

        Private Shared Function CreateManager() As XmlNamespaceManager
            Dim lMgr As New XmlNamespaceManager(New NameTable)
            lMgr.AddNamespace("bi", cBI)
            lMgr.AddNamespace("h", cHTML)
            lMgr.AddNamespace("jsp", "http://java.sun.com/JSP/Page")
            lMgr.AddNamespace("cc", "http://xml.sap.com/2005/01/graphics/chartengine/cu")
            lMgr.AddNamespace("xsl", "http://www.w3.org/1999/XSL/Transform")
            Return lMgr
        End Function
    End Class

    ''' <summary>Folders of the host program.</summary>
    Public NotInheritable Class WADDirectories
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Folder of the language-dependent MIME files (style sheet of the error page), ending in
        ''' a separator: data/mime/ next to the stubs assembly.
        ''' </summary>
        Public Shared ReadOnly Property WADMDLANGMIME_FN() As String
            Get
                Return DataFiles.PathOf("mime") & Path.DirectorySeparatorChar
            End Get
        End Property
    End Class

    ''' <summary>The host program's resources: a stylesheet text and the paths of data files.</summary>
    Public NotInheritable Class Resources
        Private Sub New()
        End Sub

        ''' <summary>
        ''' An identity stylesheet (copies every node). Stylesheet fragments (top-level templates)
        ''' are put in place of the marker &lt;!--BOTTOM--&gt;, after the identity template; their
        ''' more specific patterns win over it. bi, h, jsp and cc are declared for them (and are
        ''' not copied into the output where unused).
        ''' </summary>
        Public Const XSLT_IDENTITY_STRING As String =
            "<?xml version=""1.0"" encoding=""utf-8""?>" & vbCrLf &
            "<xsl:stylesheet version=""1.0"" xmlns:xsl=""http://www.w3.org/1999/XSL/Transform""" &
            " xmlns:bi=""http://xml.sap.com/2005/01/bi/wad/bisp"" xmlns:h=""http://www.w3.org/TR/REC-html40""" &
            " xmlns:jsp=""http://java.sun.com/JSP/Page"" xmlns:cc=""http://xml.sap.com/2005/01/graphics/chartengine/cu""" &
            " exclude-result-prefixes=""bi h jsp cc"">" & vbCrLf &
            "  <xsl:output method=""xml"" encoding=""utf-8""/>" & vbCrLf &
            "  <xsl:template match=""@*|node()"">" & vbCrLf &
            "    <xsl:copy>" & vbCrLf &
            "      <xsl:apply-templates select=""@*|node()""/>" & vbCrLf &
            "    </xsl:copy>" & vbCrLf &
            "  </xsl:template>" & vbCrLf &
            "<!--BOTTOM-->" & vbCrLf &
            "</xsl:stylesheet>"

        ''' <summary>
        ''' Path of the parameter map (bi:PARAMMAP entries with paramname, itemtype, category and
        ''' child chain nodes): data/T35PARAMMAP.xml.
        ''' </summary>
        Public Shared ReadOnly Property T35PARAMMAP() As String
            Get
                Return DataFiles.PathOf("T35PARAMMAP.xml")
            End Get
        End Property

        ''' <summary>Path of the texts of the error page (data/md/RSWADMD.xml).</summary>
        Public Shared ReadOnly Property MDFile() As String
            Get
                Return DataFiles.PathOf("md", "RSWADMD.xml")
            End Get
        End Property

        ''' <summary>The list of the known template tags.</summary>
        Public NotInheritable Class TagListFile
            Private Sub New()
            End Sub

            ''' <summary>Path of the tag list (data/md/taglist.xml).</summary>
            Public Shared ReadOnly Property TagListFileLocation() As String
                Get
                    Return DataFiles.PathOf("md", "taglist.xml")
                End Get
            End Property
        End Class
    End Class

    ''' <summary>The host's transformation rules: full paths of the stylesheets in data/rules/.</summary>
    Public NotInheritable Class rules
        Private Sub New()
        End Sub

        ''' <summary>The parser's error document to the parse error list (BE:PERRORS).</summary>
        Public Shared ReadOnly Property HTMLParse2Perrors() As String
            Get
                Return DataFiles.PathOf("rules", "HTMLParse2Perrors.xsl")
            End Get
        End Property

        ''' <summary>An older (3.x) template's object blocks to bi: elements.</summary>
        Public Shared ReadOnly Property T35Template2BISP() As String
            Get
                Return DataFiles.PathOf("rules", "T35Template2BISP.xsl")
            End Get
        End Property

        ''' <summary>Rules that build error pages.</summary>
        Public NotInheritable Class Template2Errors
            Private Sub New()
            End Sub

            ''' <summary>The parse error list (param FILENAME) to the HTML error page.</summary>
            Public Shared ReadOnly Property ParseErrors2Errors() As String
                Get
                    Return DataFiles.PathOf("rules", "ParseErrors2Errors.xsl")
                End Get
            End Property
        End Class
    End Class

End Namespace
