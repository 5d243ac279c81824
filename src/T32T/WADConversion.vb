' Conversion steps that each read oTextIn, write oTextOut and mark themselves Executed. Two steps
' work on raw text: one masks SAP_BW_URL and SAP_BW_TEXT tags as bracketed tokens with
' XML-name-encoded contents, normalizes SAP_BW_TEXT attributes and drops DOCTYPE declarations; the
' other adds the bi: prefix to known BW tags and makes html and meta tags fit XML. Both apply each
' regex one first match at a time, record every replacement through RecordStep and stop at
' cEndlesslimit. The other two parse the text as XML, using the bi prefix from BINamespaceManager:
' one scans bi:item elements, the other folds numbered bi:param children into nested params
' described by a shared PARAMMAP resource.
Imports System.Xml
Imports System.Text.RegularExpressions

Imports com.sap.bi.et.common

Imports com.sap.bi.et.common.BExXMLServices

Imports com.sap.bi.et.wad
Imports com.sap.bi.et.wad.wadconst
Imports com.sap.bi.et.wad.pageobjects
Imports com.sap.bi.et.common.BExTextServices
Imports com.sap.bi.et.common.appl

Imports com.sap.bi.et.wad.conv.T32T

Namespace T32T
    ''' <summary>
    ''' Works only on strings, so its input need not be well-formed XML.
    ''' </summary>
    Friend Class ConversionStep1MaskURLText
        Inherits ConversionStep

        Public Sub New(ByVal iNo As Integer, ByVal idtaSteplist As CONVERSIONLOG.CONVERSIONSTEPDataTable, ByVal iTraceSW As TraceSwitch)
            MyBase.Init(iNo, "STEP1SAPBWMASKURLTEXT", idtaSteplist, iTraceSW)
        End Sub

        ''' <summary>
        ''' Each pattern works on the output of the one before, so the order matters: URL masking
        ''' first, then SAP_BW_TEXT attribute rewrites, then SAP_BW_TEXT masking, then DOCTYPE
        ''' removal.
        ''' </summary>
        Friend Overrides Function Execute() As Boolean
            Me.ResetList()
            Dim lTxt As String = Me.oTextIn
            Dim lInpat, lRepat As String

            ' Captures everything after SAP_BW_URL up to the first '>'. Because '.' excludes line
            ' breaks, a tag whose attributes span lines is left for the next pattern. Example:
            ' <SAP_BW_URL a> becomes [SAP_BW_URL:_x0020_a:SAP_BW_URL], since EncodeName turns the
            ' leading space into _x0020_.
            lInpat = "<SAP_BW_URL((.(?!>))*.?)>"
            lRepat = "[SAP_BW_URL:$1:SAP_BW_URL]"
            lTxt = Me.DoRegExEnc(lTxt, lInpat, lRepat)

            ' Here [^/]+ may cross line breaks but stops at any slash. The quote after the tag is
            ' consumed and written back after the token.
            lInpat = "<SAP_BW_URL([^/]+)>\s*""" 'Format of Urls is broken as attribute values are embedded in quotes instead of apostrophes
            lRepat = "[SAP_BW_URL:$1:SAP_BW_URL]"""
            lTxt = Me.DoRegExEnc(lTxt, lInpat, lRepat)

            ' Quotes an unquoted program value. Once the value is quoted, [^"\s] no longer matches
            ' at its start, which ends the DoRegEx loop. Example: SAP_BW_TEXT program=ZP key=K/
            ' becomes SAP_BW_TEXT PROGRAM="ZP" key=K/.
            lInpat = "(?i)SAP_BW_TEXT\s*program\s*=\s*([^""\s]\S*)\s+" 'neither attribute value nor complete URL are embedded in quotes
            lRepat = "SAP_BW_TEXT PROGRAM=""$1"" "
            lTxt = Me.DoRegEx(lTxt, lInpat, lRepat)

            ' Relies on the previous pattern having quoted the program value. It then quotes a key
            ' value written directly after key= with no spaces, so the example above becomes
            ' SAP_BW_TEXT PROGRAM="ZP" KEY="K"/. A quoted key no longer matches [^"], so the loop
            ' ends.
            lInpat = "(?i)SAP_BW_TEXT\s*program\s*=\s*""(\S*)""\s*key=([^""]\S*)/" 'neither attribute value nor complete URL are embedded in quotes, but text
            lRepat = "SAP_BW_TEXT PROGRAM=""$1"" KEY=""$2""/" 'is in quotes, closing to close quote with /
            lTxt = Me.DoRegEx(lTxt, lInpat, lRepat)

            ' The lookahead skips text already in the written form, so the DoRegEx loop ends.
            lInpat = "(?i)SAP_BW_TEXT\?(?!(?-i:PROGRAM=\S*&amp;KEY=))program=(\S*)&amp;key=(\S*)"
            lRepat = "SAP_BW_TEXT?PROGRAM=$1&amp;KEY=$2"
            lTxt = Me.DoRegEx(lTxt, lInpat, lRepat)

            ' The lookahead skips text already in the written form, so the DoRegEx loop ends.
            lInpat = "(?i)SAP_BW_TEXT(?!(?-i: PROGRAM=""\S*"" KEY=""\S*""/))\s*program\s*=\s*""(\S*)""\s*key\s*=\s*""(\S*)""\s*/" 'complete URL and attribute values embedded in quotes
            lRepat = "SAP_BW_TEXT PROGRAM=""$1"" KEY=""$2""/"
            lTxt = Me.DoRegEx(lTxt, lInpat, lRepat)

            ' Same masking as for SAP_BW_URL. It runs after the attribute rewrites so that the
            ' encoded token holds the normalized attributes.
            lInpat = "<SAP_BW_TEXT((.(?!>))*.?)>"
            lRepat = "[SAP_BW_TEXT:$1:SAP_BW_TEXT]"
            lTxt = Me.DoRegExEnc(lTxt, lInpat, lRepat)

            ' Deletes DOCTYPE declarations case-insensitively. The empty replacement removes each
            ' match, so the loop runs once per declaration.
            lInpat = "(?i)<![^>]*doctype\s[^<]*>"
            lRepat = ""
            lTxt = Me.DoRegEx(lTxt, lInpat, lRepat)

            ' One info entry spans the whole input length, however many replacements ran.
            Append2List(CONVSTEP_LISTENTRY_TYPE.ceINFO, "Conversion Step 1 completed", 1, 1, Me.oTextIn.Length, 0, "", "")
            Me.oTextOut = lTxt

            Me.oState = IWADConversion.EnumState.Executed
            Return True
        End Function


        ''' <summary>
        ''' Converts the match index to line and position in the text after replacement. Only the
        ''' first match is replaced, so all text before the index is unchanged and the position is
        ''' the same as in the prior text.
        ''' </summary>
        Private Sub RecordEntry(ByVal iCount As Integer, ByVal lPrior As String, ByVal lStep As String, ByVal iMatch As Match, ByVal iComment As String)
            Dim lLine, lPos As Integer
            Index2LinePos(lStep, iMatch.Index, lLine, lPos)
            RecordStep(Me.oTraceSW, IWADConversionStep.EnumStepState.OK, iComment, iMatch.Index, lLine, lPos, iMatch.Length, lPrior, lStep, iMatch.Value)
        End Sub

        ''' <summary>
        ''' Replaces the first match, records it, and repeats until the pattern no longer matches or
        ''' cEndlesslimit iterations have run. Termination therefore depends on the replacement not
        ''' recreating a match.
        ''' </summary>
        Private Function DoRegEx(ByVal iInput As String, ByVal iInpat As String, ByVal iRepat As String) As String
            'Regex replacement is relatively compute-intensive (expensive)
            'In order to avoid endless loop, limit number of iterations

            Dim lRgx As New Regex(iInpat)
            Dim lLoopCount As Integer
            Dim lMatch As Match

            Dim lTxt As String = iInput
            lLoopCount = 0
            ' The condition uses And, so the full Matches scan runs on every check. If the limit
            ' is reached, the remaining matches stay in the text and no error is raised.
            While lRgx.Matches(lTxt).Count > 0 And lLoopCount < cEndlesslimit
                lLoopCount = lLoopCount + 1
                lMatch = lRgx.Match(lTxt, 0)
                Me.oCount += 1

                Dim lTxtPrior As String = lTxt
                ' Count 1 and start 0 replace only the match found above, so lMatch describes
                ' exactly the replaced text.
                lTxt = lRgx.Replace(lTxt, iRepat, 1, 0)
                Me.RecordEntry(Me.oCount, lTxtPrior, lTxt, lMatch, "bi:jspattribute & " & lMatch.Value)
            End While


            DoRegEx = lTxt
        End Function

        ''' <summary>
        ''' Like DoRegEx, but builds the replacement itself. The match is cut out, and the template
        ''' is inserted at the same index with $1 swapped for XmlConvert.EncodeName of group 1, so
        ''' characters not allowed in XML names, such as spaces, quotes and '=', become _xHHHH_
        ''' escapes. Only $1 is substituted; any other group reference stays literal.
        ''' </summary>
        Private Function DoRegExEnc(ByVal iInput As String, ByVal iInpat As String, ByVal iRepat As String) As String
            'Regex replacement is relatively compute-intensive (expensive)
            'In order to avoid endless loop, limit number of iterations

            Dim lRegex As New Regex(iInpat)
            Dim lLoopCount As Integer
            Dim lMatch As Match

            Dim lTxt As String = iInput
            lLoopCount = 0
            While lRegex.Matches(lTxt).Count > 0 And lLoopCount < cEndlesslimit
                lLoopCount = lLoopCount + 1
                lMatch = lRegex.Match(lTxt, 0)
                Me.oCount += 1

                Dim lTxtPrior As String = lTxt
                ' The loop condition already found a match, so this holds; it keeps Remove and
                ' Insert from acting on a failed match.
                If lMatch.Success() Then
                    lTxt = lTxt.Remove(lMatch.Index, lMatch.Length)
                    Dim lRepEnc As String = iRepat.Replace("$1", XmlConvert.EncodeName(lMatch.Groups(1).Value))
                    lTxt = lTxt.Insert(lMatch.Index, lRepEnc)
                End If
                Me.RecordEntry(Me.oCount, lTxtPrior, lTxt, lMatch, "bi:jspattribute & " & lMatch.Value)
            End While

            DoRegExEnc = lTxt
        End Function
    End Class

    ''' <summary>
    ''' Adds the bi: prefix to the opening and closing tags of listed BW element names and adjusts
    ''' the html and meta tags for XML.
    ''' </summary>
    Friend Class ConversionStep2NamespaceBW
        Inherits ConversionStep


        Public Sub New(ByVal iNo As Integer, ByVal idtaSteplist As CONVERSIONLOG.CONVERSIONSTEPDataTable, ByVal iTraceSW As TraceSwitch)
            MyBase.Init(iNo, "STEP1NAMESPACEBW", idtaSteplist, iTraceSW)
        End Sub

        ''' <summary>
        ''' These are prefix matches, not whole names, and case-sensitive: &lt;ArrayValue also
        ''' matches &lt;ArrayValuesWorksetPage, so that tag is already prefixed in the ArrayValue
        ''' pass and its own pass finds nothing. The names are used as regex patterns and contain
        ''' only letters and underscores.
        ''' </summary>
        Private Shared msReplacements As String() = {"SAP_BW_TEXT", "SAP_BW_URL", "CWWorksetPage", "ArrayValue", "ArrayValuesWorksetPage", "CWValues", "TemplateName", "TypeName", "ReportKey", "ReportName", "IsNew", "DisplayTitle", "IsInitial"}

        Friend Overrides Function Execute() As Boolean
            Me.ResetList()
            'Insert NS-Prefix bi:, replacing the opening bracket for each BI-Tag-Name
            Dim lTxt As String = Me.oTextIn
            Dim lInpat, lRepat As String
            Dim lTagName As String
            ' Each pass ends because the inserted bi: separates '<' from the name, so the pattern
            ' cannot match its own result.
            For Each lTagName In msReplacements
                lInpat = "<" & lTagName
                lRepat = "<bi:" & lTagName
                lTxt = Me.DoRegEx(lTxt, lInpat, lRepat)
                lInpat = "</" & lTagName
                lRepat = "</bi:" & lTagName
                lTxt = Me.DoRegEx(lTxt, lInpat, lRepat)
            Next

            'For the HTML-Elements
            lTxt = lTxt.Replace("<HTML", "<html")
            ' Turns a self-closed <html/> written in place of the end tag into </html>. It runs
            ' after the upper-case fix so that <HTML/> is caught too.
            lTxt = lTxt.Replace("<html/>", "</html>")
            'such errors happen

            'Insert Namespace DEclaration in html-tag
            Dim lRg As New Regex("<html([^>]*)>")
            Dim lMatch As Match = lRg.Match(lTxt)
            ' Only the first html tag's attributes are checked for xmlns=, but String.Replace
            ' inserts the declaration after every '<html' in the text. '</html' does not contain
            ' '<html' and is untouched.
            If lMatch.Success AndAlso Not Regex.IsMatch(lMatch.Groups(1).Value, "xmlns=") Then
                lTxt = lTxt.Replace("<html", "<html xmlns=""http://www.w3.org/TR/REC-html40"" ")
            End If

            'Insert forward Slash into META in HEAD section. (Esp. Chrome does not handle them otherwise correctly.

            lTxt = Me.DoRegEx(lTxt, "<META\s", "<meta ") 'lowercase

            ' Depends on the lowercase rewrite above, which also turns the whitespace after META
            ' into one space. A mixed-case <Meta is not matched.
            lRg = New Regex("<meta([^>]*)>") 'Missing slash ...
            lMatch = lRg.Match(lTxt)
            While lMatch.Success
                Dim lContents As String = lMatch.Groups(1).Captures(0).Value
                ' Index of the closing '>'. Example: <meta charset="x"> found at index 10 has
                ' length 18, so '>' is at 27 and character 26 is a quote; '/' is then inserted at
                ' 27, giving <meta charset="x"/>.
                Dim lPosSlash = lMatch.Index + lMatch.Length - 1
                If lTxt.Substring(lPosSlash - 1, 1) <> "/" Then
                    lTxt = lTxt.Insert(lPosSlash, "/") 'insert ... if not yet contained
                End If
                ' Searching from Index + 1 skips the tag just handled. An inserted slash only
                ' shifts text after that tag, so no later tag is missed.
                lMatch = lRg.Match(lTxt, lMatch.Index + 1)
            End While

            'Ends
            Me.oTextOut = lTxt
            Me.oState = IWADConversion.EnumState.Executed
            Return True
        End Function


        ''' <summary>
        ''' The first-match replace leaves text before the index unchanged, so line and position
        ''' taken from the new text also hold for the old one.
        ''' </summary>
        Private Sub RecordEntry(ByVal iCount As Integer, ByVal lPrior As String, ByVal lStep As String, ByVal iMatch As Match, ByVal iComment As String)
            Dim lLine, lPos As Integer
            BExTextServices.Index2LinePos(lStep, iMatch.Index, lLine, lPos)
            RecordStep(Me.oTraceSW, IWADConversionStep.EnumStepState.OK, iComment, iMatch.Index, lLine, lPos, iMatch.Length, lPrior, lStep, iMatch.Value)
        End Sub

        ''' <summary>
        ''' Same loop as in step 1, except that the test uses the static Regex.Matches with the
        ''' pattern string. With no options set, that matches the same way as lRgx.
        ''' </summary>
        Private Function DoRegEx(ByVal iInput As String, ByVal iInpat As String, ByVal iRepat As String) As String
            'Regex replacement is relatively compute-intensive (expensive)
            'In order to avoid endless loop, limit number of iterations

            Dim lRgx As New Regex(iInpat)
            Dim lLoopCount As Integer
            Dim lMatch As Match

            Dim lTxt As String = iInput
            lLoopCount = 0
            While (Regex.Matches(lTxt, iInpat).Count > 0) And (lLoopCount < cEndlesslimit)
                lLoopCount = lLoopCount + 1
                lMatch = lRgx.Match(lTxt, 0)
                Me.oCount += 1

                Dim lTxtPrior As String = lTxt
                lTxt = lRgx.Replace(lTxt, iRepat, 1, 0)

                Me.RecordEntry(Me.oCount, lTxtPrior, lTxt, lMatch, "bi:jspattribute & " & lMatch.Value)

            End While
            DoRegEx = lTxt
        End Function


    End Class

    ''' <summary>
    ''' Parses the text as XML and walks every bi:item. Each item with an item_id but no type
    ''' attribute has its id collected and a not-found message pushed to Log.
    ''' </summary>
    Friend Class ConversionStepDetermineBasetype
        Inherits ConversionStep

        Friend ocxConversionPane As frmConversionParse

        Friend Sub New(ByVal iNo As Integer, ByVal idtaSteplist As CONVERSIONLOG.CONVERSIONSTEPDataTable, ByVal iTraceSW As TraceSwitch)
            MyBase.Init(iNo, "DetermineBasetype", idtaSteplist, iTraceSW)
        End Sub

        Friend Overrides Function Execute() As Boolean
            Me.ResetList()
            Dim lDocDef As New BExXMLDoc
            Dim lCol As New ArrayList


            ' LoadXml throws on text that is not well-formed, so this step needs parseable input.
            ' The bi prefix in the XPath resolves through BINamespaceManager.xmlnsmgr.
            lDocDef.LoadXml(oTextIn)
            Dim lItemTypesById As New Hashtable
            Dim lItems As Xml.XmlNodeList = lDocDef.SelectNodes("//bi:item", BINamespaceManager.xmlnsmgr)
            Dim lIdAsText As String
            Dim lItemNode As Xml.XmlElement
            Dim lNode As Xml.XmlNode
            For Each lNode In lItems
                lItemNode = lNode
                If lItemNode.GetAttribute("item_id") <> String.Empty Then
                    If lItemNode.GetAttribute("type") = String.Empty Then
                        lIdAsText = lItemNode.GetAttribute("item_id")
                        lCol.Add(lIdAsText)

                        Dim lItemTypeT3 As Xml.XmlElement = Nothing

                        If lItemTypeT3 Is Nothing Then
                            Log.Push("$Item " & lIdAsText & " not found")
                        Else
                            lItemTypesById.Add(lIdAsText, WebLibItem.RendType(lItemTypeT3))
                            lItemNode.SetAttribute("webitem", lItemTypesById.Item(lItemNode.GetAttribute("item_id")))
                            lItemNode.SetAttribute("type", lItemTypeT3.GetAttribute("type"))
                        End If
                    End If
                End If
            Next

            ' The document is handed on both as indented text and as the parsed object through
            ' XDocOut.
            Me.oTextOut = lDocDef.ToIndentString
            Me.oXDocOut = lDocDef


            Me.oState = IWADConversion.EnumState.Executed
            Return True
        End Function

        ''' <summary>
        ''' Nothing until Execute has run.
        ''' </summary>
        Protected oXDocOut As BExXMLDoc
        ReadOnly Property XDocOut() As BExXMLDoc
            Get
                Return oXDocOut
            End Get
        End Property
    End Class

End Namespace

Namespace T32T
    ''' <summary>
    ''' Folds the numbered bi:param children of items, data providers and template properties into
    ''' nested param structures described by PARAMMAP.
    ''' </summary>
    Friend Class ConversionStepFoldParameters
        Inherits ConversionStep

        Friend ocxConversionPane As frmConversionParse

        Friend Sub New(ByVal iNo As Integer, ByVal idtaSteplist As CONVERSIONLOG.CONVERSIONSTEPDataTable, ByVal iTraceSW As TraceSwitch)
            MyBase.Init(iNo, "FoldParameters", idtaSteplist, iTraceSW)
        End Sub

        '******************************************************************************************
        Friend Overrides Function Execute() As Boolean
            Me.ResetList()
            Dim lDocDef As New BExXMLDoc
            Dim lCount As Integer = 1
            Dim lItemNode As Xml.XmlElement
            Dim lProvNode As Xml.XmlElement
            Dim lTemplPropNodes As Xml.XmlNodeList


            ' Throws on text that is not well-formed; oState is then left unchanged.
            lDocDef.LoadXml(oTextIn)

            If lCount = 0 Then
                Me.oTextOut = ""
                oXDocOut = Nothing
                oState = IWADConversion.EnumState.Aborted
                Execute = False
            Else

                ' Items, then data providers, then template properties are reformatted, each
                ' element on its own.
                Dim lCol As Xml.XmlNodeList = lDocDef.SelectNodes("//bi:item", BINamespaceManager.xmlnsmgr)
                For Each lItemNode In lCol
                    ReformatNode(lItemNode)
                Next


                lCol = lDocDef.SelectNodes("//bi:data_provider", BINamespaceManager.xmlnsmgr)
                For Each lProvNode In lCol
                    ReformatNode(lProvNode)
                Next


                lTemplPropNodes = lDocDef.SelectNodes("//bi:templateproperties", BINamespaceManager.xmlnsmgr)

                ' The XPath needs the bi prefix bound to the namespace manager's URI and needs
                ' exact case. The fallback walk matches on prefix text and also accepts upper-case
                ' TEMPLATEPROPERTIES, so it finds elements the query misses.
                If lTemplPropNodes Is Nothing OrElse lTemplPropNodes.Count = 0 Then
                    'Nonterminal-Params may still exist --> look somewhere in the Template ... 

                    Dim lNextNode As Xml.XmlNode = lDocDef.DocumentElement
                    Me.FindNodeForReformatRecursive(lNextNode)
                Else
                    For Each lProvNode In lTemplPropNodes
                        ReformatNode(lProvNode)
                    Next
                End If

                Me.oTextOut = lDocDef.ToIndentString
                ' Unlike the base-type step, this step does not expose the parsed document, so
                ' XDocOut returns Nothing afterwards.
                oXDocOut = Nothing

                Me.oState = IWADConversion.EnumState.Executed
                Execute = True

            End If

        End Function

        ''' <summary>
        ''' Visits a node, then its children, then its next sibling. A node is reformatted only when
        ''' its local name is templateproperties in lower or upper case, its prefix text is exactly
        ''' bi, and it is an element.
        ''' </summary>
        Private Sub FindNodeForReformatRecursive(ByRef iNode As Xml.XmlNode)
            If Not iNode.Name Is Nothing Then
                If iNode.LocalName = "templateproperties" OrElse iNode.LocalName = "TEMPLATEPROPERTIES" Then

                    If iNode.Prefix = "bi" Then
                        Dim lProvNode As Xml.XmlElement
                        If TypeOf (iNode) Is Xml.XmlElement Then
                            lProvNode = CType(iNode, Xml.XmlElement)
                            ReformatNode(lProvNode)
                        End If
                    End If
                End If
            End If


            If iNode.HasChildNodes Then
                Dim lColOfChildrenNodes As Xml.XmlNodeList = iNode.ChildNodes
                Dim lNextNode1 As Xml.XmlNode
                For Each lNextNode1 In lColOfChildrenNodes
                    FindNodeForReformatRecursive(lNextNode1)
                Next lNextNode1
            End If

            If iNode.NextSibling Is Nothing Then
            Else
                Dim lNextNode As Xml.XmlNode = iNode.NextSibling
                FindNodeForReformatRecursive(lNextNode)
            End If
        End Sub

        '******************************************************************************************

        Protected oXDocOut As BExXMLDoc
        ReadOnly Property XDocOut() As BExXMLDoc
            Get
                Return oXDocOut
            End Get
        End Property

        ''' <summary>
        ''' Picks the type used for the PARAMMAP lookup: basetype first, then type, then a fixed
        ''' name for data_provider and templateproperties elements. Any other untyped element gets
        ''' an empty type.
        ''' </summary>
        Private Sub ReformatNode(ByVal iItemNode As Xml.XmlElement)
            Dim lCol As New ArrayList
            ' The XPath is relative, so only direct bi:param children are folded and deeper params
            ' keep their place.
            Dim lColP As Xml.XmlNodeList = iItemNode.SelectNodes("bi:param", BINamespaceManager.xmlnsmgr)

            Dim lItemTypeT32 As String

            If iItemNode.GetAttribute("basetype") <> String.Empty Then
                lItemTypeT32 = iItemNode.GetAttribute("basetype")
            Else
                lItemTypeT32 = iItemNode.GetAttribute("type")
                If lItemTypeT32 = String.Empty Then
                    If iItemNode.LocalName = "data_provider" OrElse iItemNode.LocalName.Equals("data_provider") Then
                        lItemTypeT32 = "DATA_PROVIDER"
                    ElseIf iItemNode.LocalName = "templateproperties" OrElse iItemNode.LocalName.Equals("templateproperties") Then
                        lItemTypeT32 = "TEMPLATE_PARAMETERS"
                    End If
                End If
            End If

            Dim lParamNode As Xml.XmlElement
            Dim lT32PrarmNode As T32ParamNode
            ' Each T32ParamNode clones the param it is built from, so the originals can be removed
            ' below without losing their content.
            For Each lParamNode In lColP
                lT32PrarmNode = New T32ParamNode(lParamNode, lItemTypeT32)
                lCol.Add(lT32PrarmNode)
            Next

            'First create complete columns, then insert them
            For Each lParamNode In lColP
                ' All originals are gone before the first insertion, so the only direct bi:param
                ' children present while merging are those InsertParamMerging adds.
                lParamNode.ParentNode.RemoveChild(lParamNode)
            Next

            For Each lT32PrarmNode In lCol
                ' Params are merged in their original document order.
                T32ParamNode.InsertParamMerging(iItemNode, lT32PrarmNode)
            Next

        End Sub


        '_____________________________________________________________________________
        Public Class T32ParamNode

            ''' <summary>
            ''' Categorize sets Atomic, Coll or CompColl on every path, so a constructed instance
            ''' never keeps Unknown.
            ''' </summary>
            Enum EnumT35ParamType
                Unknown = 0
                Atomic = 1
                CompColl = 2
                Coll = 3

            End Enum

            ''' <summary>
            ''' Loaded once by the shared constructor and shared by all instances. Lookups read
            ''' bi:PARAMMAP entries by paramname and, where given, itemtype.
            ''' </summary>
            Private Shared sPARAMMAP As BExXMLDoc

            Shared Sub New()
                sPARAMMAP = New BExXMLDoc
                sPARAMMAP.LoadFile(Resources.T35PARAMMAP)
            End Sub

            ''' <summary>
            ''' Everything is derived in Categorize; the element passed in is cloned, not kept.
            ''' </summary>
            Friend Sub New(ByVal iParamElement As Xml.XmlElement, ByVal iItemType As String)

                Categorize(iParamElement, iItemType)

            End Sub

            ''' <summary>
            ''' mTail holds the digit groups after the index, such as _5 for VARKEY_4711_5.
            ''' </summary>
            Private mTail, mItemType As String
            Private mName As String
            ''' <summary>
            ''' -1 when the name has no numeric suffix.
            ''' </summary>
            Private mIndex As Integer
            ''' <summary>
            ''' Ordered outermost first: any container entries from PARAMMAP or a generated list
            ''' node come first, and the cloned param is last. InsertParamMerging follows this
            ''' order.
            ''' </summary>
            Private mParameterNodeChain As ArrayList
            Friend Type As EnumT35ParamType

            Friend ReadOnly Property Name() As String
                Get
                    Return mName
                End Get
            End Property

            '20.08.2005 Index auf Int umgestellt
            Friend ReadOnly Property Index() As Integer
                Get
                    Return mIndex
                End Get
            End Property

            Friend ReadOnly Property ParameterNodeChain() As ArrayList
                Get
                    Return mParameterNodeChain
                End Get
            End Property

            Private Sub Categorize(ByVal iParamElement As Xml.XmlElement, ByVal iItemType As String)
                Log.Debug.Assert(iParamElement.LocalName = "param", "No information provided", "")

                mItemType = iItemType
                If mItemType Is Nothing Then mItemType = ""

                Dim lName As String = iParamElement.GetAttribute("name")
                Log.Debug.Assert(lName <> String.Empty, "No information provided", "")
                lName = lName.Trim

                '20. Aug 2005:
                'Nicht mehr auf Basis "_n_m_" suchen, sondern vom Ende beginnend nach Ziffern suchen
                'Beispiel: VARKEY_4711
                '          VARKEY_4711_5
                '          VARKEY_4 (variable Key mit 4 Keyfieldvalues

                Dim lMatch As Match = Regex.Match(lName, "(_(\d+)((_\d+)*))$")

                ' The regex finds the leftmost _digits(_digits)* run that reaches the end.
                ' VARKEY_4711_5 gives name VARKEY, index 4711 and tail _5; A_1_B_2 gives name
                ' A_1_B and index 2. Integer.Parse throws OverflowException for an index above
                ' Int32.MaxValue.
                If Not lMatch Is Nothing And lMatch.Success Then
                    'Zerschneiden
                    mName = lName.Substring(0, lMatch.Index)
                    mIndex = Integer.Parse(lMatch.Groups(2).Value)
                    mTail = lMatch.Groups(3).Value
                Else
                    mIndex = -1
                    mTail = ""
                    mName = lName
                End If

                'Zu finden, welches Theobild die multiplen Parameter beschreibt
                Dim lParamNameNode As Xml.XmlNode = sPARAMMAP.SelectSingleNode("//bi:PARAMMAP[@paramname='" & mName & "' and @itemtype='" & mItemType & "']", BINamespaceManager.xmlnsmgr)

                ' An entry for the exact item type wins. Otherwise the first entry in document
                ' order with the same paramname is used.
                If lParamNameNode Is Nothing Then 'Item Type indep?? -----
                    lParamNameNode = sPARAMMAP.SelectSingleNode("//bi:PARAMMAP[@paramname='" & mName & "']", BINamespaceManager.xmlnsmgr)
                End If

                mParameterNodeChain = New ArrayList

                ' An unknown numbered name becomes a list member under a generated ORDEREDLIST
                ' param. Example: COLOR_2 gives <bi:param type="ORDEREDLIST" name="COLOR_LIST"/>
                ' followed by a clone named COLOR with index 2. An unnumbered name gives only the
                ' clone.
                If lParamNameNode Is Nothing Then
                    'the Parameter name is not known in the PARAMMAP
                    'So Assume its Collections members are ATOMIc even if suffixed
                    ' this is very relaxed, may result in Collections masked as atomic 

                    If mIndex >= 0 Then
                        Type = EnumT35ParamType.Coll

                        Dim lParentParamNode As Xml.XmlElement = iParamElement.OwnerDocument.CreateElement("bi", "param", "http://xml.sap.com/2005/01/bi/wad/bisp")
                        lParentParamNode.SetAttribute("type", "ORDEREDLIST")
                        lParentParamNode.SetAttribute("name", mName & "_LIST")
                        Me.mParameterNodeChain.Add(lParentParamNode)

                        AddAtomic(iParamElement, mIndex)
                    Else
                        Type = EnumT35ParamType.Atomic
                        'Assume its singular AtomicParameter
                        'Assume its Collection members are ATOMIc 

                        AddAtomic(iParamElement)
                    End If
                Else

                    ' A map entry without children means a plain param. The clone takes the base
                    ' name and no index, so a suffix such as _3 is dropped.
                    If lParamNameNode.ChildNodes.Count = 0 Then
                        Type = EnumT35ParamType.Atomic
                        AddAtomic(iParamElement)
                    Else
                        Dim lElem As Xml.XmlElement = lParamNameNode
                        Dim lCategory As String = lElem.GetAttribute("category")
                        ' A missing category counts as ATOMIC, and ToUpper makes the comparison
                        ' case-insensitive.
                        If lCategory = String.Empty Then
                            lCategory = "ATOMIC"
                        End If
                        Select Case lCategory.ToUpper
                            Case "ATOMIC"
                                '1. Only currently handling atomic parameters, because the structure of compound collection- and 
                                'collection parameters needs to be validated and reconstructed befor implementation

                                Type = EnumT35ParamType.Atomic
                                AddAtomic(iParamElement)
                            Case "COLLECTION"
                                Type = EnumT35ParamType.Coll
                                ' Deep-imports the entry's children so they belong to the param's
                                ' document and can be inserted there; PARAMMAP itself is not
                                ' changed.
                                For Each lChildNode As Xml.XmlNode In lElem.ChildNodes
                                    Dim lNewChildNode As Xml.XmlNode = iParamElement.OwnerDocument.ImportNode(lChildNode, True)
                                    Me.mParameterNodeChain.Add(lNewChildNode)
                                Next
                                AddAtomic(iParamElement, mIndex)
                            Case "COMPCOLL"
                                Type = EnumT35ParamType.CompColl
                                For Each lChildNode As Xml.XmlNode In lElem.ChildNodes
                                    Dim lNewChildNode As Xml.XmlNode = iParamElement.OwnerDocument.ImportNode(lChildNode, True)
                                    Me.mParameterNodeChain.Add(lNewChildNode)
                                Next
                                Log.Debug.Assert(mParameterNodeChain.Count > 0, "No information provided", "")
                                ' Only the last imported node gets the index, and the cast
                                ' requires that node to be an element. The leaf clone added next
                                ' gets no index of its own.
                                CType(mParameterNodeChain.Item(mParameterNodeChain.Count - 1), Xml.XmlElement).SetAttribute("index", Me.mIndex.ToString)
                                AddAtomic(iParamElement)
                            Case Else
                                ' An unknown category is reported and then handled as atomic.
                                Log.Debug.Fail("unknown paramtype: " & lCategory, "")
                                Type = EnumT35ParamType.Atomic

                                AddAtomic(iParamElement)
                        End Select
                    End If
                End If
            End Sub

            ''' <summary>
            ''' Deep-clones the param so the chain holds a detached copy, renames it to the base
            ''' name and appends it as the last chain entry. An iIndex of -1 means no index
            ''' attribute is written.
            ''' </summary>
            Private Sub AddAtomic(ByVal iPAramElement As Xml.XmlElement, Optional ByVal iIndex As Integer = -1)

                Dim lParamNode As Xml.XmlElement = iPAramElement.CloneNode(True)
                lParamNode.SetAttribute("name", mName)
                If iIndex >= 0 Then lParamNode.SetAttribute("index", iIndex.ToString)
                mParameterNodeChain.Add(lParamNode)
            End Sub

            ''' <summary>
            ''' Passes each chain entry to GetOrCreateMatchingParamNode, using the element returned
            ''' for the previous entry as the parent and starting at the item. The chain is thus
            ''' laid down one level per entry, outermost first.
            ''' </summary>
            Public Shared Sub InsertParamMerging(ByVal iItemNode As Xml.XmlElement, ByVal iParam As T32ParamNode)

                Dim lNextItem As Xml.XmlElement = iItemNode

                For Each lParamNode As Xml.XmlElement In iParam.ParameterNodeChain
                    lNextItem = WADServices.WADsBIXDoc.GetOrCreateMatchingParamNode(lNextItem, lParamNode, True)
                Next

            End Sub

        End Class
    End Class
End Namespace 'com.sap.bi.et.wad.conv.T32T
