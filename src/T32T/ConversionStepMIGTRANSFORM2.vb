Imports com.sap.bi.et.common
Imports com.sap.bi.et.common.appl
Imports com.sap.bi.et.wad.pageobjects
Imports com.sap.bi.et.wad.wadconst
Imports com.sap.bi.et.common.BExXMLServices

Namespace T32T
    ''' <summary>
    ''' Step 2 of Migration.
    ''' This step will execute the remaining XSL-Transformation.
    '''
    ''' --- do not translate ---
    ''' </summary>
    Friend Class ConversionStepMIGTRANSFORM2
        Inherits ConversionStep

        ''' <summary>
        ''' Generic list of comment nodes that have to be removed
        ''' </summary>
        Private lAlMarkedCommentsForDelete As New ArrayList

        Public Sub New(ByVal iNo As Int32, _
                       ByVal idtaSteplist As CONVERSIONLOG.CONVERSIONSTEPDataTable, _
                       ByVal iTraceSW As TraceSwitch)
            Init(iNo, "Migration Transform #2", idtaSteplist, iTraceSW)
        End Sub

        ''' <summary>
        ''' conversion step executing the xsl transformation for migration
        ''' </summary>
        ''' <returns>Status</returns>
        ''' <remarks>
        ''' </remarks>
        Friend Overrides Function Execute() As Boolean
            ResetList()

            Dim lxmlDoc1 As New BExXMLDoc()
            lxmlDoc1.LoadXml(oTextIn)

            Dim lXsltIndex As Int32
            ' Stylesheets 5 to 8 of the array shared with the first migration step run in index
            ' order, each one on the output of the previous. If any of them fails to load or to
            ' run, the step returns False and leaves oTextOut and oState unchanged.
            For lXsltIndex = 5 To 8
                Dim lxmlDoc2 As New BExXMLDoc()
                Try
                    lxmlDoc2.LoadXml(ConversionStepMIGTRANSFORM1.sMIGXSLT(lXsltIndex))
                Catch ex As Exception
                    Log.Debug.Exception("Loading Migration Transformation " & lXsltIndex.ToString & " failed ", ex)
                    Return (False)
                End Try

                Try
                    lxmlDoc1 = lxmlDoc1.Transform(lxmlDoc2)
                Catch ex As Exception
                    Log.Debug.Exception("Executing Migration Transformation " & lXsltIndex.ToString & " failed ", ex)
                    Return (False)
                End Try
            Next
            Dim lRootElement As System.Xml.XmlElement
            lRootElement = lxmlDoc1.DocumentElement
            ' These passes run in a fixed order. UnmaskSetItemParameters gives anchored
            ' SET_ITEM_PARAMETERS commands their INIT_PARAMETERS param, and ReplaceInitParameters
            ' turns that param into typed command parameters, so it has to run first. The name
            ' lookups in AddRWIsAfterMigration and ReplaceInitParameters match names
            ' case-sensitively in their original case, because UppercaseRefs runs only after them.
            Me.UnmaskSetItemParameters(lRootElement)
            lRootElement = lxmlDoc1.DocumentElement
            ' library items that can be migrated get their reusable web item assigned
            Me.AddRWIsAfterMigration(lRootElement)
            lRootElement = lxmlDoc1.DocumentElement
            ' shift all custom javascript to a special portion of code
            Me.DealWithJavascript(lRootElement)
            lRootElement = lxmlDoc1.DocumentElement
            ' init_parameters must be transformed into cmd_item_parameters or cmd_data_provider_parameters
            Me.ReplaceInitParameters(lRootElement)
            ' some of the values need to be uppercase
            lRootElement = lxmlDoc1.DocumentElement
            UppercaseRefs(lRootElement)

            ' if a meta tag exists already, adjust it to our standard
            lRootElement = lxmlDoc1.DocumentElement
            Me.AdjustMetaTagIfNecessary(lRootElement)

            oTextOut = lxmlDoc1.ToIndentString

            '' CONVERSIONTOOL-440
            ''removes the cc namespace if not used in the template
            If Not oTextOut.IndexOf("cc:") > -1 Then
                ' Reached only when "cc:" occurs nowhere in the serialized text, text content and
                ' comments included. Any such occurrence keeps the declaration.
                oTextOut = Me.RemovesCCNamespace(oTextOut)
            End If

            ' The state is set only on this success path. The early returns above leave it as it
            ' was.
            oState = IWADConversion.EnumState.Executed
            Return True
        End Function

        ''' <summary>
        ''' Makes sure the template has a meta tag with http-equiv set to the standard content type.
        ''' An existing meta tag with http-equiv is adjusted, otherwise a new one is added to the head.
        ''' </summary>
        ''' <param name="iRootElement">Assumed to be the root-element of a webtemplate XML-document</param>
        ''' <remarks></remarks>
        Private Sub AdjustMetaTagIfNecessary(ByRef iRootElement As System.Xml.XmlElement)
            Dim lXmlElement As System.Xml.XmlElement
            Dim lXmlNode As System.Xml.XmlNode
            Dim lXmlNodeList As System.Xml.XmlNodeList
            Dim lMetaXmlElement As System.Xml.XmlElement = Nothing

            ' The first h:meta with a non-empty http-equiv is taken, whatever that value is, and
            ' both its http-equiv and content are overwritten below. Other meta tags stay as they
            ' are.
            lXmlNodeList = iRootElement.SelectNodes("//h:meta", BINamespaceManager.xmlnsmgr)
            Dim lFound As Boolean = False
            If lXmlNodeList IsNot Nothing AndAlso lXmlNodeList.Count <> 0 Then
                For Each lXmlNode In lXmlNodeList
                    If TypeOf lXmlNode Is System.Xml.XmlElement Then
                        lXmlElement = DirectCast(lXmlNode, System.Xml.XmlElement)
                        Dim lHttpEquiv As String = lXmlElement.GetAttribute("http-equiv")
                        If lHttpEquiv IsNot Nothing AndAlso Not lHttpEquiv.Equals(String.Empty) Then
                            lMetaXmlElement = lXmlElement
                            lFound = True
                            Exit For
                        End If
                    End If
                Next
            End If

            ' Without an h:head element nothing is added and no meta tag is set; only the trace
            ' failure is logged.
            If Not lFound Then
                Dim lHeadXmlNode As System.Xml.XmlNode = iRootElement.SelectSingleNode("//h:head", BINamespaceManager.xmlnsmgr)
                If lHeadXmlNode IsNot Nothing AndAlso TypeOf lHeadXmlNode Is System.Xml.XmlElement Then
                    Dim lHeadXmlElement As System.Xml.XmlElement = DirectCast(lHeadXmlNode, System.Xml.XmlElement)
                    lXmlElement = lHeadXmlElement.OwnerDocument.CreateElement("meta", "http://www.w3.org/TR/REC-html40")
                    lHeadXmlElement.AppendChild(lXmlElement)
                    lMetaXmlElement = lXmlElement
                Else
                    Log.Trace.Fail("Template has no Head Tag. Can not adjust Meta Tag!", "")
                End If
            End If

            ' Both attributes are set on every run, so running the step again on its own output
            ' gives the same tag.
            If lMetaXmlElement IsNot Nothing Then
                lMetaXmlElement.SetAttribute("http-equiv", "Content-Type")
                lMetaXmlElement.SetAttribute("content", "text/html; charset=utf-8")
            End If
        End Sub

        ''' <summary>
        ''' Some attributes of bi:item must be uppercase - this function ensures this!
        ''' </summary>
        ''' <param name="iRoot">Assumed to be the root-element of a webtemplate XML-document</param>
        ''' <remarks>
        ''' </remarks>
        Private Shared Sub UppercaseRefs(ByRef iRoot As System.Xml.XmlElement)
            Log.Trace.Assert(iRoot IsNot Nothing, "No information provided")
            Dim lXmlNdLst As System.Xml.XmlNodeList
            Dim lXmlNd As System.Xml.XmlNode
            Dim lXmlEle As System.Xml.XmlElement
            Dim lRefValue As String

            ' References and the names they point to are uppercased in this same pass, so they
            ' keep matching. ToUpper uses the current culture. A param without a value attribute
            ' gets value="", because GetAttribute returns an empty string for a missing attribute.
            lXmlNdLst = iRoot.SelectNodes("//bi:param[@name='TARGET_DATA_PROVIDER_REF']|//bi:param[@name='TARGET_ITEM_REF']", BINamespaceManager.xmlnsmgr)
            For Each lXmlNd In lXmlNdLst
                If TypeOf lXmlNd Is System.Xml.XmlElement Then
                    ' This narrowing assignment from XmlNode needs Option Strict Off, and the
                    ' TypeOf check above makes the conversion succeed.
                    lXmlEle = lXmlNd

                    lRefValue = lXmlEle.GetAttribute("value")
                    lXmlEle.SetAttribute("value", lRefValue.ToUpper)

                End If
            Next

            ' Only elements that already have a name attribute are selected, so no empty name is
            ' added here.
            lXmlNdLst = iRoot.SelectNodes("//bi:item[@name]|//bi:data_provider[@name]", BINamespaceManager.xmlnsmgr)
            For Each lXmlNd In lXmlNdLst
                If TypeOf lXmlNd Is System.Xml.XmlElement Then
                    lXmlEle = lXmlNd

                    Dim lName As String = lXmlEle.GetAttribute("name")
                    lXmlEle.SetAttribute("name", lName.ToUpper())

                End If
            Next

        End Sub

        ''' <summary>
        ''' Sometimes the migration adds the ccnamespace,
        ''' despite the fact that it is not used in the template
        ''' This function removes the ccnamespace if it is not needed.
        ''' </summary>
        ''' <param name="iXmlString">Xml as string</param>
        ''' <returns>Xml as string</returns>
        ''' <remarks>CONVERSIONTOOL-440</remarks>
        Private Function RemovesCCNamespace(ByVal iXmlString As String) As String
            ' This is a plain text replacement. Only a declaration written exactly like this, with
            ' one leading space and double quotes, is removed, and any other spelling stays.
            Return iXmlString.Replace(" xmlns:cc=""http://xml.sap.com/2005/01/graphics/chartengine/cu""", "")
        End Function

        ''' <summary>
        ''' Replace Tags with Name="INIT_PARAMETERS" with Tags that match their context.
        ''' 'bi:param' become tags, their child become child oft bi:command 
        ''' (exeption - a bi:param with name=TARGET_ITEM_REF or TARGET_DATA_PROVIDER_REF)
        ''' the type of the tag is saved with another tag (name="TARGET_ITEM_REF" or name="TARGET_DATA_PROVIDER_REF")
        ''' ----------------------------------------------------------------------------------------------------
        ''' Ersetzt Tags mit Name="INIT_PARAMETERS" mit Tags die ihrem Kontext entsprechen.
        ''' 'bi:param''s werden zu Tags, ihre Kinder zu Kindern der bi:command. 
        ''' (Ausnahme - bi:param mit dem Namen TARGET_ITEM_REF oder TARGET_DATA_PROVIDER_REF)
        ''' der Typ des Tages wird mit einem anderen Tag festgehalten (Name="TARGET_ITEM_REF" oder name="TARGET_DATA_PROVIDER_REF")
        ''' ----------------------------------------------------------------------------------------------------
        ''' Remplacer des Tags avec Name="INIT_PARAMETERS" avec des Tags qui correspondent a son contexte.
        ''' 'bi:param''s deviennent des Tags, leur enfant deviennent des enfant de bi: commande.
        ''' (Exception - bi:param avec le nom TARGET_ITEM_REF ou TARGET_DATA_PROVIDER_REF)
        ''' le type du jour est tenu avec un autre tag (TARGET_ITEM_REF ou name="TARGET_DATA_PROVIDER_REF")
        ''' </summary>
        ''' <param name="iRoot">Assumed to be the root-element of a webtemplate XML-document</param>
        ''' <remarks>
        ''' </remarks>
        Private Shared Sub ReplaceInitParameters(ByRef iRoot As System.Xml.XmlElement)
            Log.Debug.Assert((iRoot IsNot Nothing), "No information provided", "")
            ' we are looking for bi:param-tags with the name INIT_PARAMETERS so we can edit them
            Dim lxNdlistInitParameters As System.Xml.XmlNodeList = iRoot.SelectNodes("//bi:param[@name='INIT_PARAMETERS']", BINamespaceManager.xmlnsmgr)
            Dim lxND As System.Xml.XmlNode
            Dim lxELEMENT As System.Xml.XmlElement
            Dim lxELEMENTparent As System.Xml.XmlElement
            Dim lxNDparent As System.Xml.XmlNode
            Dim stype As String

            ' Only the type attribute of the direct parent decides the branch. The parent's
            ' element name is not checked.
            For Each lxND In lxNdlistInitParameters
                If TypeOf lxND Is System.Xml.XmlElement Then
                    lxELEMENT = lxND

                    ' check whether the parent of the bi:param is a bi:command
                    lxNDparent = lxELEMENT.ParentNode
                    If TypeOf lxNDparent Is System.Xml.XmlElement Then
                        lxELEMENTparent = lxNDparent

                        stype = lxELEMENTparent.GetAttribute("type")

                        ' A parent without a type attribute only logs a failure, and the
                        ' INIT_PARAMETERS param stays where it is.
                        If ((stype Is Nothing) OrElse (stype.Equals(String.Empty))) Then
                            Log.Trace.Fail("INIT_PARAMETERS with a strange parent type: " & stype, "")
                        ElseIf stype.Equals("SET_ITEM_PARAMETERS") Then
                            Dim lxELEMENT_INT As System.Xml.XmlElement
                            lxELEMENT_INT = iRoot.OwnerDocument.CreateElement("bi", "cmd_item_parameters", "http://xml.sap.com/2005/01/bi/wad/bisp")
                            ' All attributes except name are copied, apart from any whose value is
                            ' INIT_PARAMETERS.
                            For Each lXmlAtt As System.Xml.XmlAttribute In lxELEMENT.Attributes
                                If Not lXmlAtt.Name.Equals("name") Then
                                    If Not lXmlAtt.Value.Equals("INIT_PARAMETERS") Then
                                        ' copy the parent <bi:param (with Name="INIT_PARAMETERS") attributes to the new tag
                                        lxELEMENT_INT.SetAttribute(lXmlAtt.Name, lXmlAtt.Value)
                                    End If
                                End If
                            Next

                            ' The children are copied to a separate list first. AppendChild takes
                            ' a node out of its current parent, which would shift the live
                            ' ChildNodes collection while it is being walked.
                            Dim list As New ArrayList
                            For Each lXmlnd As System.Xml.XmlNode In lxELEMENT.ChildNodes
                                list.Add(lXmlnd)
                            Next

                            ' move the <bi:param> children inside the new tag
                            For Each lXmlnd As System.Xml.XmlNode In list
                                lxELEMENT_INT.AppendChild(lXmlnd)
                            Next

                            ' add the new tag to the tree instead of the bi:param
                            lxELEMENTparent.AppendChild(lxELEMENT_INT)
                            ' remove the bi:param, it's value is now inside the type parameter
                            lxELEMENTparent.RemoveChild(lxELEMENT)

                            ' The type comes from the item named by the command's own
                            ' TARGET_ITEM_REF child. The new element sits at the end of the
                            ' command's children, not where the removed param was. The reference
                            ' value goes between single quotes in the XPath literal, so it must
                            ' not contain one. The match is case-sensitive and the first item with
                            ' that name wins. Without a match, no type attribute is set.
                            Dim lxparamitem As System.Xml.XmlNode = lxELEMENTparent.SelectSingleNode("bi:param[@name='TARGET_ITEM_REF']", BINamespaceManager.xmlnsmgr)
                            If TypeOf lxparamitem Is System.Xml.XmlElement Then
                                Dim srefvalue As String = DirectCast(lxparamitem, System.Xml.XmlElement).GetAttribute("value")

                                Dim xnditem As System.Xml.XmlNode = iRoot.SelectSingleNode("//bi:item[@name='" & srefvalue & "']", BINamespaceManager.xmlnsmgr)
                                If TypeOf xnditem Is System.Xml.XmlElement Then
                                    Dim sitemtype As String = DirectCast(xnditem, System.Xml.XmlElement).GetAttribute("type")

                                    lxELEMENT_INT.SetAttribute("type", sitemtype)

                                End If
                            End If
                        ElseIf stype.Equals("SET_DATA_PROVIDER_PARAMETERS") Then
                            Dim lxELEMENT_INT As System.Xml.XmlElement
                            lxELEMENT_INT = iRoot.OwnerDocument.CreateElement("bi", "cmd_data_provider_parameters", "http://xml.sap.com/2005/01/bi/wad/bisp")
                            For Each lXmlAtt As System.Xml.XmlAttribute In lxELEMENT.Attributes
                                If Not lXmlAtt.Name.Equals("name") Then
                                    If Not lXmlAtt.Value.Equals("INIT_PARAMETERS") Then
                                        lxELEMENT_INT.SetAttribute(lXmlAtt.Name, lXmlAtt.Value)
                                    End If
                                End If
                            Next

                            Dim list As New ArrayList
                            For Each lXmlnd As System.Xml.XmlNode In lxELEMENT.ChildNodes
                                list.Add(lXmlnd)
                            Next

                            For Each lXmlnd As System.Xml.XmlNode In list
                                lxELEMENT_INT.AppendChild(lXmlnd)
                            Next

                            ' As in the item branch, the new element goes to the end of the
                            ' command's children rather than to the place of the removed param.
                            lxELEMENTparent.AppendChild(lxELEMENT_INT)
                            lxELEMENTparent.RemoveChild(lxELEMENT)

                            Dim lxparamitem As System.Xml.XmlNode = lxELEMENTparent.SelectSingleNode("bi:param[@name='TARGET_DATA_PROVIDER_REF']", BINamespaceManager.xmlnsmgr)

                            If TypeOf lxparamitem Is System.Xml.XmlElement Then
                                Dim srefvalue As String = DirectCast(lxparamitem, System.Xml.XmlElement).GetAttribute("value")
                                ' The same lookup rules apply as for items. The value must not
                                ' contain a single quote, the first data provider with that exact
                                ' name wins, and without a match no type is set.
                                Dim xnditem As System.Xml.XmlNode = iRoot.SelectSingleNode("//bi:data_provider[@name='" & srefvalue & "']", BINamespaceManager.xmlnsmgr)
                                If TypeOf xnditem Is System.Xml.XmlElement Then
                                    Dim sitemtype As String = DirectCast(xnditem, System.Xml.XmlElement).GetAttribute("type")

                                    lxELEMENT_INT.SetAttribute("type", sitemtype)
                                End If
                            End If
                        Else
                            ' Any other parent type is only logged, and the param is not
                            ' converted.
                            Log.Trace.Fail("INIT_PARAMETERS with a strange parent type: " & stype, "")
                        End If
                    End If
                End If
            Next

        End Sub

        ''' <summary>
        ''' Moves all custom javascript into a new style SCRIPT_ITEM
        ''' Put the text inside JS-comments to prevent it from being executed
        ''' 
        ''' The following tags will be moved:
        ''' - script
        ''' - javascriptvariable
        ''' </summary>
        ''' <param name="iRootElement">Assumed to be the root-element of a webtemplate XML-document</param>
        ''' <remarks></remarks>
        Private Sub DealWithJavascript(ByRef iRootElement As System.Xml.XmlElement)
            Dim lXmlElement As System.Xml.XmlElement = Nothing
            Dim lXmlNodeList As System.Xml.XmlNodeList
            Dim lXmlNode As System.Xml.XmlNode

            Dim lvItemXmlElement As System.Xml.XmlElement = Nothing
            Dim lvscriptparamXmlElement As System.Xml.XmlElement = Nothing
            Dim lvscriptXmlElement As System.Xml.XmlElement = Nothing
            Dim lvXmlElementList As New ArrayList
            Dim lStringValue As String

            lXmlNodeList = iRootElement.SelectNodes("//h:script|//bi:javascriptvariable", BINamespaceManager.xmlnsmgr)
            If lXmlNodeList.Count > 0 Then

                For Each lXmlNode In lXmlNodeList
                    If TypeOf lXmlNode Is System.Xml.XmlElement Then
                        lXmlElement = DirectCast(lXmlNode, System.Xml.XmlElement)
                        '' find the first place
                        If lvItemXmlElement Is Nothing Then
                            ' The script item is created only once, on the first match, so
                            ' templates without script content get none. It is appended as the
                            ' last child of h:body. Without a body it stays outside the document,
                            ' while the collected script elements are still removed below.
                            lvItemXmlElement = iRootElement.OwnerDocument.CreateElement("bi:item", "http://xml.sap.com/2005/01/bi/wad/bisp")

                            lvItemXmlElement.SetAttribute("type", "SCRIPT_ITEM")
                            lvItemXmlElement.SetAttribute("name", "MIGRATED_JAVASCRIPT_ITEM")
                            lvItemXmlElement.SetAttribute("designheight", "50")
                            lvItemXmlElement.SetAttribute("designwidth", "100")

                            ' now the type of the script
                            lvscriptparamXmlElement = iRootElement.OwnerDocument.CreateElement("bi:param", "http://xml.sap.com/2005/01/bi/wad/bisp")
                            lvscriptparamXmlElement.SetAttribute("name", "SCRIPT_CONTENT_TYPE_LIST")
                            lvscriptparamXmlElement.SetAttribute("value", "JAVASCRIPT")
                            lvItemXmlElement.AppendChild(lvscriptparamXmlElement)

                            ' now the script itself
                            lvscriptXmlElement = iRootElement.OwnerDocument.CreateElement("bi:param", "http://xml.sap.com/2005/01/bi/wad/bisp")
                            lvscriptXmlElement.SetAttribute("name", "SCRIPT")
                            Dim lvtext As String = _
                                    "<!-- The following code has been copied from various places inside the Web Template and commented out. " & _
                                    "If you want to reuse it, please remove the comment and adjust the code if necessary. -->"
                            lvscriptXmlElement.SetAttribute("value", lvtext)
                            lvItemXmlElement.AppendChild(lvscriptXmlElement)

                            Dim lvbodyXmlNode As System.Xml.XmlNode
                            lvbodyXmlNode = iRootElement.SelectSingleNode("//h:body", BINamespaceManager.xmlnsmgr)
                            If TypeOf lvbodyXmlNode Is System.Xml.XmlElement Then
                                DirectCast(lvbodyXmlNode, System.Xml.XmlElement).AppendChild(lvItemXmlElement)
                            End If

                        End If
                    End If

                    'comment should not be removed, but should be displayed as commented,
                    If (lXmlElement.Name.ToUpper.Equals("BI:JAVASCRIPTVARIABLE")) Then
                        ' The test uses the qualified name, so the variable element is recognized
                        ' only with the prefix bi. A javascriptvariable keeps its whole markup,
                        ' while a script keeps only its content, without the script tags.
                        lStringValue = lXmlElement.OuterXml

                        ' CONVERSIONTOOL-171
                        lStringValue = Me.AdaptCommentsIfNecessary(lStringValue)

                        ' The text in comment markers becomes plain text inside an attribute value,
                        ' not a real comment node, so it may itself hold "--".
                        lStringValue = "<!--" & lStringValue & "-->"
                    Else
                        ' take all inner xml of the detected nodes and put them as comments into bi:item type script
                        lStringValue = lXmlElement.InnerXml

                        ' CONVERSIONTOOL-171
                        lStringValue = Me.AdaptCommentsIfNecessary(lStringValue)

                        lStringValue = "<!--" & lStringValue & "-->"
                    End If

                    'Add the script
                    lStringValue = lvscriptXmlElement.GetAttribute("value") & vbNewLine & lStringValue
                    ' Entries follow the header text, each on a new line, in the document order of
                    ' the selected nodes.
                    lvscriptXmlElement.SetAttribute("value", lStringValue)

                    'remember nodes that should be removed
                    lvXmlElementList.Add(lXmlElement)

                Next

                Dim lvend As String
                ' add end tag
                lvend = "<!-- End of section from Migration copy and comment. -->"
                lStringValue = lvscriptXmlElement.GetAttribute("value")
                ' The closing line is added once, after all entries.
                lStringValue = lStringValue & vbNewLine & lvend & vbNewLine
                lvscriptXmlElement.SetAttribute("value", lStringValue)

                ' The elements are removed only after the loop, so the selected nodes are not
                ' changed while they are being walked.
                For Each lXmlElement In lvXmlElementList
                    lXmlElement.ParentNode.RemoveChild(lXmlElement)
                Next

                'remove large data. Script has no large data and would otherwise be lost.
                Dim lXmlDoc As New BExXMLDoc()
                lXmlDoc.LoadXml(iRootElement.OuterXml)
                WADsLargeData.extractLargeData(lXmlDoc)
            End If
        End Sub

        ''' <summary>
        ''' Adapt comments that are only used in connection with java script.
        ''' 1) CONVERSIONTOOL-171 remove leading and trailing spaces
        ''' 2) CONVERSIONTOOL-173 support new style comments for ABAP Objects
        ''' </summary>
        ''' <param name="iContent">String converted from XML and HTML</param>
        ''' <remarks></remarks>
        Private Function AdaptCommentsIfNecessary(ByRef iContent As String) As String

            ' Only space characters are trimmed. Tabs and line breaks stay, so content that begins
            ' with a line break keeps its HTML comment markers. A javascriptvariable's OuterXml
            ' starts with its own tag, so only the trimming applies to it.
            Dim result As String = iContent

            'remove all leading space
            While result.StartsWith(" ")
                result = result.Substring(1)
            End While

            'remove all trailing space
            While result.EndsWith(" ")
                result = result.Substring(0, result.Length - 1)
            End While

            'replace the HTML comment markers by javascript comment markers
            If result.StartsWith("&lt;!--") Then
                result = "/*" & result.Substring(7)
            End If
            If result.EndsWith("--&gt;") Then
                Dim lindex As Int32 = result.LastIndexOf("--&gt;")
                result = result.Substring(0, lindex) & "*/"
            End If

            Return result

        End Function

        ''' <summary>
        ''' Display the Information that the template uses RWIs. In case the migration of these is not
        ''' done before the template is added to Netweaver 7.0 this will lead to a non executable template.
        ''' Can be controled by User-Settings (By Default only Information is given)
        ''' </summary>
        ''' <param name="iItemidList"></param>
        ''' <remarks></remarks>
        Private Sub WarnOfRwisIfNecessary(ByRef iItemidList As ArrayList)
            ' Only a registry value equal to FALSE, in any letter case, turns the message off. A
            ' missing value counts as True.
            If Not BExRegistryServices.RegistryGet("WAD", "WarnOfRwiDuringMigration", "True").ToUpper.Equals("FALSE") Then
                If (iItemidList IsNot Nothing AndAlso iItemidList.Count > 0) Then
                    Dim lText As String = ""
                    lText = lText & WADR3Text.WADText("XXX", "This template contains the following 3.x Library Items:") & vbNewLine
                    Dim lI1 As Integer = 0
                    Dim lI2 As Integer = 0
                    ' lI1 counts the names on the current line and lI2 walks the list. This gives
                    ' four names per line, with commas only between names on the same line. Six
                    ' names A to F give "A, B, C, D", a line break, then "E, F".
                    While lI1 < 4 AndAlso lI2 < iItemidList.Count
                        lText = lText & CType(iItemidList(lI2), String)
                        If lI1 = 3 Then
                            lText = lText & vbNewLine
                            lI1 = -1
                        ElseIf lI2 + 1 <> iItemidList.Count Then
                            lText = lText & ", "
                        End If
                        lI1 = lI1 + 1
                        lI2 = lI2 + 1
                    End While
                    lText = lText & vbNewLine
                    lText = lText & WADR3Text.WADText("621", "Before the template is executed, please make sure that these items have been migrated.")
                    lText = lText & WADR3Text.WADText("622", "Migration of Library Items to Netweaver 2004s Reusable Web Items can be achieved via report RSZW_ITEM_MIGRATION_3X_TO_70.")
                    lText = lText & WADR3Text.WADText("620", "For details please refer to note &1.", "832712")
                    Message.MsgBox(lText, MsgBoxStyle.Information, Nothing)
                End If
            Else
                'do nothing because user wants no warning
            End If
        End Sub

        ''' <summary>
        ''' After the Migration all Library Items which can be migrated by migration assistant should be
        ''' removed from the Template and be preservd as RWIs.
        ''' </summary>
        ''' <param name="iXmlElement">Element from xmlDocument.DocumentElement</param>
        ''' <remarks></remarks>
        Private Sub AddRWIsAfterMigration(ByRef iXmlElement As System.Xml.XmlElement)
            Dim lLibItems As Hashtable = Converter.GetLibraryItems()
            If lLibItems IsNot Nothing AndAlso lLibItems.Count > 0 Then
                Dim lRwiList As New ArrayList ' for consistency check preperation and message later
                Dim lItemName As String
                Dim lRwiName As String
                ' Hashtable order is unspecified, so the order of names in the message can differ
                ' between runs.
                With lLibItems.Keys.GetEnumerator
                    While .MoveNext
                        lItemName = CType(.Current, String)
                        lRwiName = CType(lLibItems(lItemName), String)
                        ' Every reusable item name is listed for the message, even when no item in
                        ' the template carries the key's name.
                        lRwiList.Add(lRwiName)
                        ' The item name goes between double quotes in the XPath literal, so it
                        ' must not contain one. The match is case-sensitive, runs before
                        ' uppercasing, and finds only the first item with that name.
                        Dim lXmlNode As System.Xml.XmlNode = iXmlElement.SelectSingleNode("//bi:item[@name=""" & lItemName & """]", BINamespaceManager.xmlnsmgr)
                        If lXmlNode IsNot Nothing AndAlso TypeOf lXmlNode Is System.Xml.XmlElement Then
                            Dim lXmlElement As System.Xml.XmlElement = CType(lXmlNode, System.Xml.XmlElement)
                            Dim lWebItemValue As String = lXmlElement.GetAttribute("webitem")
                            ' An existing webitem attribute is kept as it is.
                            If lWebItemValue Is Nothing OrElse lWebItemValue.Equals(String.Empty) Then
                                lXmlElement.SetAttribute("webitem", lRwiName)
                            End If
                        End If
                    End While
                End With
                WarnOfRwisIfNecessary(lRwiList)
            End If
        End Sub

        ''' <summary>
        ''' do the following transformations:
        ''' target item ref commands with a ANCHORID parameter get a parameter with name="INIT_PARAMETERS" and the content of the param that have the ANCHORID name (an with value)
        ''' other command items and params with attribute name="__ANCHORID__xxx" get merged with this new param  INIT_PARAMETERS
        ''' comment off not needed otf XML-structure
        ''' </summary>
        ''' <param name="iXmlElement">Element from xmlDocument.DocumentElement</param>
        ''' <remarks></remarks>
        Private Sub UnmaskSetItemParameters(ByRef iXmlElement As System.Xml.XmlElement)
            Dim lXmlNdLst As System.Xml.XmlNodeList = iXmlElement.SelectNodes("//bi:command[@type=""SET_ITEM_PARAMETERS""]", BINamespaceManager.xmlnsmgr)
            Dim lXmlnd As System.Xml.XmlNode
            Dim lXmlEle As System.Xml.XmlElement
            Dim ltCommand_List As New Hashtable

            For Each lXmlnd In lXmlNdLst
                If TypeOf lXmlnd Is System.Xml.XmlElement Then
                    lXmlEle = DirectCast(lXmlnd, System.Xml.XmlElement)
                    'gather SET_ITEM_COMMAND
                    Dim lvparamlaunchanchor As System.Xml.XmlNode = lXmlEle.SelectSingleNode("./bi:param[@name=""ANCHORID""]", BINamespaceManager.xmlnsmgr)
                    ' Only a direct ANCHORID child counts. An empty value leaves the command and
                    ' its param untouched.
                    If lvparamlaunchanchor IsNot Nothing Then
                        Dim lvparamlaunchanchorEle As System.Xml.XmlElement = DirectCast(lvparamlaunchanchor, System.Xml.XmlElement)
                        Dim lvrefid As String
                        lvrefid = lvparamlaunchanchorEle.GetAttribute("value")
                        If lvrefid IsNot Nothing AndAlso Not (lvrefid.Equals(String.Empty)) Then
                            'stage the new Command. and remove the parameter
                            ltCommand_List.Add(lvrefid, lXmlEle)
                            ' The ANCHORID param leaves the command once the command is staged.
                            lvparamlaunchanchorEle.ParentNode.RemoveChild(lvparamlaunchanchorEle)
                        End If
                    End If

                End If

            Next

            ' get a list of all the parameter by REFID (value) to stage the merge to a parameteroject with attribute ANCHORID
            Dim ltRefId_List As New Hashtable

            lXmlNdLst = iXmlElement.SelectNodes("//bi:item", BINamespaceManager.xmlnsmgr)
            For Each lXmlnd In lXmlNdLst
                If TypeOf lXmlnd Is System.Xml.XmlElement Then
                    lXmlEle = DirectCast(lXmlnd, System.Xml.XmlElement)
                    Dim lname As String = lXmlEle.GetAttribute("name")
                    ' The prefix test ignores case. The remaining refid keeps its case and must
                    ' equal the ANCHORID value exactly, because Hashtable keys are compared
                    ' case-sensitively. For example, "__ANCHORID__X1" gives refid "X1" once its
                    ' first 12 characters are dropped.
                    If lname.ToUpper.StartsWith("__ANCHORID__") Then
                        Dim lrefid As String = lname.Substring("__ANCHORID__".Length)
                        Dim lobj As Object = ltRefId_List(lrefid)
                        Dim llist_I As ArrayList
                        If lobj Is Nothing Then
                            llist_I = New ArrayList
                            ltRefId_List.Add(lrefid, llist_I)
                        Else
                            llist_I = DirectCast(lobj, ArrayList)
                        End If

                        llist_I.Add(lXmlEle)
                    End If
                End If

            Next

            Dim lcmdenum As IEnumerator = ltCommand_List.Keys.GetEnumerator
            Dim lrefid_loop As String
            ' each refid of the staged commands
            While lcmdenum.MoveNext
                ' merge the parameters of the items with this refid into the command
                lrefid_loop = CType(lcmdenum.Current, String)
                lXmlEle = DirectCast(ltCommand_List(lrefid_loop), System.Xml.XmlElement)
                Dim ltList_loop As ArrayList = DirectCast(ltRefId_List(lrefid_loop), ArrayList)
                If ltList_loop IsNot Nothing Then
                    For Each lXmllist_Ele As System.Xml.XmlElement In ltList_loop
                        Dim lNodeList_I As System.Xml.XmlNodeList = lXmllist_Ele.ChildNodes
                        Dim ltMoveList As New ArrayList
                        ' Only element children are moved; text and comment nodes stay in the anchor
                        ' item and go with it. The children are listed first because moving them
                        ' changes ChildNodes.
                        For Each lXmlobj As System.Xml.XmlNode In lNodeList_I
                            ltMoveList.Add(lXmlobj)
                        Next
                        For Each lXmlnd In ltMoveList
                            If TypeOf lXmlnd Is System.Xml.XmlElement Then
                                Dim lvXmlEle As System.Xml.XmlElement = DirectCast(lXmlnd, System.Xml.XmlElement)
                                ' ITEM_TYPE, TARGET_ITEM_REF and WEB_ITEM params stay in the
                                ' anchor item and are removed with it below. Every other param
                                ' moves into the command's INIT_PARAMETERS, unless an equal one is
                                ' already there.
                                If Not addMetadataParametersStatic(lXmlEle, lvXmlEle) Then
                                    Dim lvXmlParamInitparam As System.Xml.XmlNode = lXmlEle.SelectSingleNode("bi:param[@name=""INIT_PARAMETERS""]", BINamespaceManager.xmlnsmgr)
                                    If lvXmlParamInitparam IsNot Nothing AndAlso TypeOf lvXmlParamInitparam Is System.Xml.XmlElement Then
                                        Dim lvXmlParamInitparamEle As System.Xml.XmlElement = DirectCast(lvXmlParamInitparam, System.Xml.XmlElement)
                                        Me.addParameterTreeIfNotYetContainedAsChild(lvXmlParamInitparamEle, lvXmlEle)
                                    Else
                                        Log.Debug.Fail("INIT_PARAMETERS must be there at this point in time!", "")
                                    End If
                                End If
                            End If
                        Next
                    Next
                End If
            End While

            ' All anchor items are removed, including those whose refid matched no command, so
            ' their params leave the template.
            lcmdenum = ltRefId_List.Keys.GetEnumerator
            lcmdenum.Reset()
            While lcmdenum.MoveNext
                If lcmdenum.Current Is Nothing Then
                    Exit While
                End If
                lrefid_loop = CType(lcmdenum.Current, String)
                Dim ltList_loop As ArrayList = DirectCast(ltRefId_List(lrefid_loop), ArrayList)
                For ieach_loop As Int32 = 0 To ltList_loop.Count - 1
                    lXmlEle = DirectCast(ltList_loop(ieach_loop), System.Xml.XmlElement)
                    If lXmlEle IsNot Nothing AndAlso lXmlEle.ParentNode IsNot Nothing Then
                        lXmlEle.ParentNode.RemoveChild(lXmlEle)
                    End If
                Next
            End While

            ' CONVERSIONTOOL-14
            ' specialized local cleanup of the ANCHORID comments:
            ' Find all comments with ANCHORID and pull them:
            lXmlNdLst = iXmlElement.SelectNodes("//h:body", BINamespaceManager.xmlnsmgr)
            ' Only comments that are direct children of h:body are checked, and nested ones stay.
            If Not lXmlNdLst Is Nothing AndAlso lXmlNdLst.Count > 0 Then
                Dim llistBodyNodes As New ArrayList
                For Each lXmlnd In lXmlNdLst
                    llistBodyNodes.Add(lXmlnd)
                Next

                For Each lXmlnd In llistBodyNodes
                    Dim lChildNodes As System.Xml.XmlNodeList = lXmlnd.ChildNodes
                    For Each lXmlcnd As System.Xml.XmlNode In lChildNodes
                        If TypeOf lXmlcnd Is System.Xml.XmlComment Then
                            'is it an anchorid comment... (too restrictive here?)
                            Dim lXmlCmnd As System.Xml.XmlComment = DirectCast(lXmlcnd, System.Xml.XmlComment)
                            ' Here the "__ANCHORID__" test is case-sensitive, unlike the item name
                            ' test above. Matches are only marked, because removing them now would
                            ' change ChildNodes while it is being walked.
                            If lXmlCmnd.Value.IndexOf("__ANCHORID__") <> -1 Then
                                markCommentForDeletion(lXmlCmnd)
                            End If
                        End If
                    Next
                Next
                'Now delete all marked nodes
                deleteMarkedComments()
            End If

        End Sub

        ''' <summary>
        ''' adds an comment to a list for deletion
        ''' </summary>
        ''' <param name="iComment">Comment node to be marked for deletion</param>
        ''' <remarks></remarks>
        Private Sub markCommentForDeletion(ByRef iComment As System.Xml.XmlComment)
            Log.Debug.Assert(iComment IsNot Nothing, "No information provided", "")
            Log.Debug.Assert(TypeOf iComment Is System.Xml.XmlComment, "No information provided", "")
            Me.lAlMarkedCommentsForDelete.Add(iComment)
        End Sub

        ''' <summary>
        ''' deletes all comment nodes previously marked for deletion
        ''' </summary>
        ''' <remarks></remarks>
        Private Sub deleteMarkedComments()
            If Me.lAlMarkedCommentsForDelete.Count > 0 Then
                Dim lXmlComment As System.Xml.XmlComment
                For lint As Int32 = 0 To lAlMarkedCommentsForDelete.Count - 1
                    lXmlComment = DirectCast(Me.lAlMarkedCommentsForDelete(lint), System.Xml.XmlComment)
                    ' Each marked comment must still have a parent. For one that is already
                    ' detached, ParentNode is Nothing.
                    lXmlComment.ParentNode.RemoveChild(lXmlComment)
                Next
                ' The list is cleared so that a later call does not try to remove the same
                ' comments again.
                Me.lAlMarkedCommentsForDelete.Clear()
            End If
        End Sub

        ''' <summary>
        ''' create new node at the relevant postion, if it contains new parameters or rearange the node, if it is used for wichtig parameters
        ''' </summary>
        ''' <param name="iParentXmlElement">element at the current position of the dom tree</param>
        ''' <param name="iParameterParentXmlElement">""</param>
        ''' <returns>true if Paramter is ITEM_TYPE, TARGET_ITEM_REF or WEB_ITEM</returns>
        ''' <remarks></remarks>
        Private Function addMetadataParametersStatic(ByRef iParentXmlElement As System.Xml.XmlElement, ByRef iParameterParentXmlElement As System.Xml.XmlElement) As Boolean
            Log.Debug.Assert(iParentXmlElement IsNot Nothing, "No information provided", "")
            Log.Debug.Assert(iParameterParentXmlElement IsNot Nothing, "No information provided", "")
            Dim lifReturn As Boolean = False

            ' check if there are sibiling children (which mean there are given all parameters)
            ' if not add the one, we had removed in order to be able to find all metadata prev. and format the node differently
            ' also adjust any other IDs that are referencing to it

            Dim lsTAGName As String = iParameterParentXmlElement.GetAttribute("name")
            ' Returns True for the three params that must already exist on the command, which the
            ' caller leaves in place. Their presence is checked only by debug asserts. For any
            ' other name, it makes sure the command has an INIT_PARAMETERS param, appending an
            ' empty one when needed, and returns False.
            Select Case lsTAGName
                Case "ITEM_TYPE"
                    Dim ltmpNode As System.Xml.XmlNode = iParentXmlElement.SelectSingleNode("bi:param[@name=""ITEM_TYPE""]", BINamespaceManager.xmlnsmgr)
                    Log.Debug.Assert((ltmpNode IsNot Nothing), "No information provided", "")
                    lifReturn = True
                Case "TARGET_ITEM_REF"
                    Dim ltmpNode As System.Xml.XmlNode = iParentXmlElement.SelectSingleNode("bi:param[@name=""TARGET_ITEM_REF""]", BINamespaceManager.xmlnsmgr)
                    Log.Debug.Assert((ltmpNode IsNot Nothing), "No information provided", "")
                    lifReturn = True
                Case "WEB_ITEM"
                    Dim ltmpNode As System.Xml.XmlNode = iParentXmlElement.SelectSingleNode("bi:param[@name=""WEB_ITEM""]", BINamespaceManager.xmlnsmgr)
                    Log.Debug.Assert((ltmpNode IsNot Nothing), "No information provided", "")
                    lifReturn = True
                Case Else
                    Dim ltmpNode As System.Xml.XmlNode = iParentXmlElement.SelectSingleNode("bi:param[@name=""INIT_PARAMETERS""]", BINamespaceManager.xmlnsmgr)
                    If (ltmpNode Is Nothing) OrElse (Not TypeOf ltmpNode Is System.Xml.XmlElement) Then
                        Dim ltmpAddedINIT_PARAMETER_Element As System.Xml.XmlElement = iParentXmlElement.OwnerDocument.CreateElement("bi:param", "http://xml.sap.com/2005/01/bi/wad/bisp")
                        ltmpAddedINIT_PARAMETER_Element.SetAttribute("name", "INIT_PARAMETERS")
                        iParentXmlElement.AppendChild(ltmpAddedINIT_PARAMETER_Element)
                    End If
                    lifReturn = False
            End Select

            Return lifReturn
        End Function

        ''' <summary>
        ''' add the node if it does not exist already,
        ''' </summary>
        ''' <param name="iParentXmlElement">Tag object which child is searched for</param>
        ''' <param name="iParameterParentXmlElement">tag that should be check if it's contained</param>
        ''' <remarks></remarks>
        Private Sub addParameterTreeIfNotYetContainedAsChild(ByRef iParentXmlElement As System.Xml.XmlElement, _
                                                       ByRef iParameterParentXmlElement As System.Xml.XmlElement)

            Dim ldupCheckNodeList As System.Xml.XmlNodeList = iParentXmlElement.ChildNodes
            Dim ltmpNode As System.Xml.XmlElement

            ltmpNode = Me.checkParameterExistsAsChild(ldupCheckNodeList, iParameterParentXmlElement)

            ' if it does not exist ad the node to the list of meta parameters otherwise skip, as the previous exists as well

            If ltmpNode Is Nothing Then
                ' AppendChild moves the param out of its anchor item. A param that already has an
                ' equal twin stays behind and is removed together with its anchor item.
                iParentXmlElement.AppendChild(iParameterParentXmlElement)
            End If
        End Sub

        ''' <summary>
        ''' retruns the duplicate node, if it contains an equal paramter, or Nothing
        ''' </summary>
        ''' <param name="iExistingChildNodesList">list of childnodes to be checked</param>
        ''' <param name="iCompareParameter">parameter to compare</param>
        ''' <remarks></remarks>
        ''' <ret>the tag, that contains the same parameters, or Nothing</ret>
        Private Function checkParameterExistsAsChild(ByRef iExistingChildNodesList As System.Xml.XmlNodeList, _
                                                     ByRef iCompareParameter As System.Xml.XmlElement) As System.Xml.XmlElement
            ' Two params are equal when name, value, type and index all match exactly, letter case
            ' included. A missing attribute reads as an empty string, so a missing attribute and
            ' an empty one compare equal. Child elements are not compared, and the first equal
            ' child is returned.
            For Each lsxmlnodetmp As System.Xml.XmlNode In iExistingChildNodesList
                If TypeOf lsxmlnodetmp Is System.Xml.XmlElement Then
                    Dim lsxmlelementtmp As System.Xml.XmlElement = DirectCast(lsxmlnodetmp, System.Xml.XmlElement)
                    Dim lcheck As Boolean = True
                    Dim lsparamTAGName As String = lsxmlelementtmp.GetAttribute("name")
                    Dim lscompareparamTAGName As String = iCompareParameter.GetAttribute("name")
                    If Not lsparamTAGName.Equals(lscompareparamTAGName) Then lcheck = False
                    Dim lsparamTAGValue As String = lsxmlelementtmp.GetAttribute("value")
                    lscompareparamTAGName = iCompareParameter.GetAttribute("value")
                    If Not lsparamTAGValue.Equals(lscompareparamTAGName) Then lcheck = False
                    Dim lsparamTAGType As String = lsxmlelementtmp.GetAttribute("type")
                    lscompareparamTAGName = iCompareParameter.GetAttribute("type")
                    If Not lsparamTAGType.Equals(lscompareparamTAGName) Then lcheck = False
                    Dim lsparamTAGIndex As String = lsxmlelementtmp.GetAttribute("index")
                    lscompareparamTAGName = iCompareParameter.GetAttribute("index")
                    If Not lsparamTAGIndex.Equals(lscompareparamTAGName) Then lcheck = False
                    If lcheck Then Return lsxmlelementtmp
                End If
            Next
            Return Nothing
        End Function

    End Class
End Namespace
