' Rewrites a template document given as text in oTextIn. It unfolds [SAP_BW_URL: ... :SAP_BW_URL]
' and SAP_BW_TEXT markers found in attributes, script elements and text nodes into bi:attribute,
' bi:command, bi:text and bi:javascriptvariable elements, and then restructures the bi:command
' elements. Execute runs a fixed sequence: URL markers, then command sequences carried in cmd_N
' params, then LDOC commands, then TEXT markers. After that the tree is serialized, patched by
' regular expressions and reparsed before each later command pass. Many passes only record
' elements and attributes in lists held as fields and delete or move them once the walk is over.
' Script variables are collected in an inject list and placed before their script at the end of
' the walk. The five parameter lists are filled by SortLDOCChildren and drained by
' GenerateLDOCCommandFromSortedChildren, which must run in that order for each LDOC command.
Imports com.sap.bi.et.common
Imports com.sap.bi.et.common.appl
Imports com.sap.bi.et.wad.wadconst

Namespace T32T
    '***************************************************************************************
    ' Unfolding SAP_BW_TEXT or SAP_BW_URL
    ' idea is to have unfolding for SAP_BW_TEXT, SAP_BW_URL RSR_BW_TEXT,  RSR_BW_URL and cascade through
    '***************************************************************************************
    Friend Class ConversionStepUnfoldTEXTBWURL : Inherits ConversionStep

        ''' <summary>
        ''' Parameter buckets for one LDOC command at a time: SortLDOCChildren replaces all five
        ''' with new lists and fills them, GenerateLDOCCommandFromSortedChildren moves their
        ''' elements and clears them. Variables take VAR* names, LDOC takes TEMPLATE_ID and
        ''' CMD=LDOC, data provider takes DATA_PROVIDER, INFOCUBE, QUERY, DATA_PROVIDER_ID and
        ''' VARIANT, filter takes FILTER* and MULTI, and rest takes everything else.
        ''' </summary>
        Dim lVariableParameters As ArrayList
        Dim lLdocParameters As ArrayList
        Dim lDataproviderParameters As ArrayList
        Dim lFilterParameters As ArrayList
        Dim lRestParameters As ArrayList

        ''' <summary>
        ''' Registers the step through Init with its number, the label "Unfold Text BWURL", the step
        ''' log table and the trace switch; no document state is prepared here, Execute does all the
        ''' work.
        ''' </summary>
        Sub New(ByVal iNo As Integer, ByVal idtaSteplist As CONVERSIONLOG.CONVERSIONSTEPDataTable, _
                                ByVal iTraceSW As System.Diagnostics.TraceSwitch)
            MyBase.new()
            'Here you can provide information about the implemented mapping
            Init(iNo, "Unfold Text BWURL", idtaSteplist, iTraceSW)
        End Sub

        ''' <summary>
        ''' Reads oTextIn and leaves the result in oTextOut. The first group of passes works on one
        ''' loaded document. From the reactivation of templateproperties tags onward, every pass
        ''' reloads the document from the current oTextOut and serializes it again, so each pass
        ''' sees exactly the text the previous one produced and no node reference is carried from
        ''' one pass to the next.
        ''' </summary>
        Friend Overrides Function Execute() As Boolean
            ResetList()

            Dim lXDM As New com.sap.bi.et.common.BExXMLServices.BExXMLDoc
            lXDM.LoadXml(oTextIn)

            ' unfold SAP_BW_URL 
            SAP_BW_URLInAttributes(lXDM.DocumentElement)
            ' Passing Nothing marks this as the outermost call: it creates the inject list and,
            ' after the whole tree has been walked, inserts the collected bi:javascriptvariable
            ' elements before their scripts.
            SAP_BW_URLInScripts(lXDM.DocumentElement, Nothing)
            ' sort MULTI elements underneath
            ' goals:
            '   - sort out data provider commands
            '   - sort out Filter statments
            '   - sort out LDOC references
            ResolveCommandSequences(lXDM.DocumentElement)

            ' Must follow ResolveCommandSequences, because a cmd_N param whose value carries
            ' cmd=LDOC only becomes its own bi:command of type LDOC in that pass; this pass then
            ' splits LDOC commands into LDOC, SET_DATA_PROVIDER, PROCESS_VARIABLES and an untyped
            ' filter command.
            ResolveLDOCCommands(lXDM.DocumentElement)

            'Unfold SAP_BW_TEXT
            SAPBWTEXTInAttributes(lXDM.DocumentElement)
            ' SAPBWTEXTInAttributes only marks the attributes it set to %DELETE%; removing them
            ' here, after the walk, keeps every attribute collection unchanged while it is being
            ' enumerated.
            DeleteMarkedAttributes()
            ' Double-quoted TEXT markers inside scripts are replaced by generated variable names,
            ' and each name gets a bi:javascriptvariable with a bi:text child placed before its
            ' script.
            SAP_BW_TEXTInScripts(lXDM.DocumentElement, Nothing)
            ' True lets the text pass follow the siblings of the root as well; text nodes holding
            ' TEXT markers are replaced by bi:text elements appended to their parent.
            SAPBWTextInTextNodes(lXDM.DocumentElement, True)

            oTextOut = lXDM.ToIndentString

            'reactivation of commenteted tags
            Dim lBeSought As String
            Dim lReplaceBy As String
            ' The characters before bi:templateproperties may not include '/', '>' or '^', so
            ' closing tags are not matched here; group 1 keeps the rest of the tag. Example:
            ' <bi:templateproperties a="1"/> becomes <bi:item
            ' type="CL_RSR_WWW_TEMPLATE_PROPERTIES" a="1"/>, since the '/' falls into the group.
            ' DoRegEx replaces one match per round until none is left, and the replacement no
            ' longer matches the pattern, so the loop ends once every such tag is converted.
            lBeSought = "<[^>^/]*bi:templateproperties([^<]*)>"
            lReplaceBy = "<bi:item type=""CL_RSR_WWW_TEMPLATE_PROPERTIES""$1>"
            oTextOut = DoRegEx(oTextOut, lBeSought, lReplaceBy)
            ' Blanks are allowed inside the closing tag, e.g. </ bi:templateproperties > also
            ' becomes </bi:item>.
            lBeSought = "<\s*/bi:\s*templateproperties\s*>"
            lReplaceBy = "</bi:item>"
            oTextOut = DoRegEx(oTextOut, lBeSought, lReplaceBy)


            ' here we need the re-parsed version as the code identifiers of commands without type
            ' may be within a new bi:commad/@type attribute!
            lXDM.LoadXml(oTextOut)

            Dim lElem As System.Xml.XmlElement

            lElem = lXDM.DocumentElement
            CreateBI_COMMAND_ITEMSFromCommands(lElem)

            oTextOut = lXDM.ToIndentString()


            ' remove double parameter of cmd - htem_cmd - attributes!
            ' this can only be done after the resolution of the script variables that determine the
            ' value of the cmd - bi:param as they must be determined wihtin the script with which this
            ' was used and can only be looked at before the call of this!
            ' -----------------------------------------------------------------------------------------
            lXDM.LoadXml(oTextOut)
            lElem = lXDM.DocumentElement
            ' Both the cmd and the CMD spelling are checked, and the duplicates found are removed
            ' before the call returns.
            RemoveDoubleCommandParameters(lElem)
            oTextOut = lXDM.ToIndentString()

            'additionally to the previous step mask existing RESET_ITEM commands
            'since the detectionlogic of the previous step will generate RESET_ITEM commands already with a param ITEM and ANCHORID,
            'which should not be masked again
            '=>perform this step AFTER the previous one!
            '-------------------------------------------------------------------------------------------------------------------
            lXDM.LoadXml(oTextOut)
            lElem = lXDM.DocumentElement
            ' Gives every RESET_ITEM command already present an ANCHORID param and temporary
            ' bi:item copies. EnrichEmptyCommands below handles only commands whose type reads as
            ' empty, so the RESET_ITEM commands it creates are masked there and not a second time
            ' here.
            MaskExistingResetItemCommands(lElem)
            oTextOut = lXDM.ToIndentString()

            'Look for commands without attribute type which could be enriched
            '----------------------------------------------------------------
            lXDM.LoadXml(oTextOut)
            lElem = lXDM.DocumentElement
            ' Untyped commands get a type derived from their params here. This includes the filter
            ' commands that GenerateLDOCCommandFromSortedChildren created with an empty type.
            EnrichEmptyCommands(lElem)
            oTextOut = lXDM.ToIndentString()

            ' split properties of set_filter and set_data_provider_properties off the rest and open a 
            ' new command node in that case!
            ' ----------------------------------------------------------------------------
            lXDM.LoadXml(oTextOut)
            lElem = lXDM.DocumentElement
            ' By now every command should carry a type; the split pass only reports untyped ones
            ' and leaves them alone.
            SplitFilterAndDataproviderPropertiesFromRest(lElem)
            oTextOut = lXDM.ToIndentString

            ' clean up the mess!
            ' -------------------------------------------
            lXDM.LoadXml(oTextOut)
            lElem = lXDM.DocumentElement
            ' Comes last because it looks for the SET_FILTER and SET_DATAPROVIDER_PROPERTIES
            ' commands that the split pass has just produced.
            cleanUpTheMess(lElem)
            oTextOut = lXDM.ToIndentString


            ' The only result of the step is oTextOut; the state tells the caller the step has
            ' run.
            oState = IWADConversion.EnumState.Executed
        End Function

        ''' <summary>
        ''' Removes RESET_DATA_PROVIDER commands that carry nothing beyond the data provider when a
        ''' SET_FILTER or SET_DATAPROVIDER_PROPERTIES command sits under the same parent. Example: a
        ''' RESET_DATA_PROVIDER with DATA_PROVIDER and MULTI beside a SET_FILTER is deleted. One
        ''' with DATA_PROVIDER and ITEM, one with three params, or one whose parent holds neither
        ''' command type is kept.
        ''' </summary>
        Private Sub cleanUpTheMess(ByRef iXmlElement As System.Xml.XmlElement)
            ' look for all reset data provider commands
            ' -----------------------------------------
            Dim lResetDataProviderNodesList As System.Xml.XmlNodeList
            lResetDataProviderNodesList = iXmlElement.SelectNodes("//bi:command[@type=""RESET_DATA_PROVIDER""]", BINamespaceManager.xmlnsmgr)

            ' check if filter command is next to them
            ' ---------------------------------------
            Dim lTempNode As System.Xml.XmlNode
            Dim lResetCommandElem As System.Xml.XmlElement
            Dim lNextFilterCommand As System.Xml.XmlNode


            ' The matches are copied into a list first, so the set of candidates is fixed before
            ' any element is marked or removed.
            Dim lDirectResetNodes As New ArrayList
            For Each lTempNode In lResetDataProviderNodesList
                lDirectResetNodes.Add(lTempNode)
            Next
            For Each lTempNode In lDirectResetNodes
                If TypeOf lTempNode Is System.Xml.XmlElement Then
                    lResetCommandElem = CType(lTempNode, System.Xml.XmlElement)

                    ' The relative path looks at every bi:command child of the same parent, not
                    ' only the adjacent one, so a SET_FILTER anywhere among the siblings counts.
                    lNextFilterCommand = lResetCommandElem.SelectSingleNode("../bi:command[@type=""SET_FILTER""]", BINamespaceManager.xmlnsmgr)
                    If lNextFilterCommand Is Nothing Then
                        lNextFilterCommand = lResetCommandElem.SelectSingleNode("../bi:command[@type=""SET_DATAPROVIDER_PROPERTIES""]", BINamespaceManager.xmlnsmgr)
                    End If
                    If lNextFilterCommand Is Nothing Then
                        ' A command without such a sibling is kept; the next one is examined.
                        Continue For
                    End If

                    ' we have a next Filter command lets check the parameter count
                    ' -------------------------------------------------------------
                    Dim lParameterList As System.Xml.XmlNodeList
                    Dim lTempParamNODE As System.Xml.XmlNode

                    lParameterList = lResetCommandElem.SelectNodes("bi:param", BINamespaceManager.xmlnsmgr)
                    ' A command with more than two params is never removed; names are compared in
                    ' upper case.
                    If lParameterList.Count <= 2 Then
                        Dim lFoundDataProviderParam As Boolean = False
                        Dim lFoundMultiParam As Boolean = False

                        For Each lTempParamNODE In lParameterList
                            If TypeOf lTempParamNODE Is System.Xml.XmlElement Then
                                Dim lParamName As String
                                lParamName = CType(lTempParamNODE, System.Xml.XmlElement).GetAttribute("name")
                                If lParamName.ToUpper.Equals("DATA_PROVIDER") Then
                                    lFoundDataProviderParam = True
                                End If
                                If lParamName.ToUpper.Equals("MULTI") Then
                                    lFoundMultiParam = True
                                End If
                            End If
                        Next

                        ' Example: one param DATA_PROVIDER, or the two params DATA_PROVIDER and
                        ' MULTI, qualifies; DATA_PROVIDER with any other second param does not.
                        If (lFoundDataProviderParam AndAlso lParameterList.Count = 1) OrElse _
                            (lFoundDataProviderParam And lFoundMultiParam And lParameterList.Count = 2) Then
                            ' mark for deletion!
                            markElementForDeletion(lResetCommandElem, lResetCommandElem.ParentNode)
                        End If
                    End If
                End If
            Next

            ' Removal waits until all candidates are checked; each entry still has the parent
            ' recorded when it was marked, which deleteMarkedElements asserts.
            deleteMarkedElements()

        End Sub

        ''' <summary>
        ''' For every typed command other than SET_FILTER and SET_DATAPROVIDER_PROPERTIES, moves
        ''' FILTER* params into a new SET_FILTER command and data provider property params into a
        ''' new SET_DATAPROVIDER_PROPERTIES command, both placed next to the source command.
        ''' Example: params DATA_PROVIDER, FILTER_A, ZERO_B in that order give the source command
        ''' keeping DATA_PROVIDER, then SET_DATAPROVIDER_PROPERTIES with ZERO_B, then SET_FILTER
        ''' with FILTER_A, and each new command ends with a copy of DATA_PROVIDER.
        ''' </summary>
        Private Sub SplitFilterAndDataproviderPropertiesFromRest(ByRef iXmlElement As System.Xml.XmlElement)
            ' Look for commands without type --> This should not happen!!
            ' Resolve each parameter and start sub commands with names like filter ...

            ' 1. loop over all parameters
            ' 2. if No Filter or set_dataproviderproperties then
            '   2.a if filter or set data provider are already in place
            ' -------------------------------------------------------------------
            Dim lCommandNodesList As System.Xml.XmlNodeList
            Dim lTempNode As System.Xml.XmlNode
            Dim lCommandElem As System.Xml.XmlElement
            ' Commands created below are of the two skipped types, so reaching them in this list
            ' changes nothing.
            lCommandNodesList = iXmlElement.SelectNodes("//bi:command", BINamespaceManager.xmlnsmgr)

            ' These four references describe one source command and are reset after it, so a new
            ' command is never shared between two source commands.
            Dim lFilterCommand As System.Xml.XmlElement = Nothing
            Dim lDataproviderPropertiesCommand As System.Xml.XmlElement = Nothing
            Dim lDataprovderParam As System.Xml.XmlElement = Nothing
            Dim lMultiParam As System.Xml.XmlElement = Nothing

            For Each lTempNode In lCommandNodesList
                Dim lTempType As String

                If TypeOf lTempNode Is System.Xml.XmlElement Then
                    lCommandElem = CType(lTempNode, System.Xml.XmlElement)
                    lTempType = lCommandElem.GetAttribute("type")
                    ' Untyped commands should have been typed by EnrichEmptyCommands; they are
                    ' only reported and keep their params.
                    If lTempType.Equals(String.Empty) Then
                        Appl.Log.Debug.Fail("command with no type should not happen at this time, should it?!?", "")
                    Else
                        ' ---------------------------------------------------------------------
                        Dim lRemoveParam As Boolean = True
                        If lTempType.ToUpper.Equals("SET_FILTER") Then
                            lRemoveParam = False
                        End If
                        If lTempType.ToUpper.Equals("SET_DATAPROVIDER_PROPERTIES") Then
                            lRemoveParam = False
                        End If
                        If lRemoveParam Then
                            Dim lDataprovderFound As Boolean = False
                            Dim lMultiFound As Boolean = False

                            ' find existing children and copy refs for nodes in code to reorder
                            ' ------------------------------------------------------------------
                            Dim lCommandChildNodesList As System.Xml.XmlNodeList
                            Dim lTempChildNode As System.Xml.XmlNode
                            Dim lTempChildElement As System.Xml.XmlElement

                            lCommandChildNodesList = lCommandElem.ChildNodes
                            Dim lChildNodeList As New ArrayList
                            ' Fill structure to avoid that in loops the same structure is recursively extended
                            ' therefore temporary list
                            ' -----------------------------------------------
                            For Each lTempChildNode In lCommandChildNodesList
                                lChildNodeList.Add(lTempChildNode)
                            Next

                            For Each lTempChildNode In lChildNodeList
                                If TypeOf lTempChildNode Is System.Xml.XmlElement Then
                                    lTempChildElement = DirectCast(lTempChildNode, System.Xml.XmlElement)

                                    If lTempChildElement.Name.ToLower.Equals("bi:param") Then
                                        ' Lets get the name of the parameter and lets create a new 
                                        ' filter param and copy the current filter parameter in there
                                        ' A new command element has to be started if a filter parameter is found!
                                        ' This new filter element has to be used for each filter parameter until a 
                                        ' new command is generated!!
                                        ' ------------------------------------------------------------------
                                        Dim lTempNameOfPARAM As String
                                        Dim lTempValueOfPARAM As String
                                        Dim lTempIndexOfPARAM As String
                                        Dim lTempType_PARAM As String
                                        lTempNameOfPARAM = lTempChildElement.GetAttribute("name")
                                        lTempValueOfPARAM = lTempChildElement.GetAttribute("value")
                                        lTempIndexOfPARAM = lTempChildElement.GetAttribute("index")
                                        lTempType_PARAM = lTempChildElement.GetAttribute("type")

                                        Dim lTempType_IsFilter As Boolean = False
                                        Dim lTempType_IsDataproviderProperties As Boolean = False
                                        Dim lTempType_IsFullCloneType As Boolean = True
                                        ' The name is classified in upper case: FILTER*, UHR*,
                                        ' ZERO*, STRUCTURE_NAME* and SUPPRESSION* by prefix, the
                                        ' other listed names exactly. DATA_PROVIDER and MULTI stay
                                        ' on the source command and are only remembered for
                                        ' copying, and any other name stays where it is.
                                        Dim lTempNameOfPARAM_UP As String = lTempNameOfPARAM.ToUpper
                                        If lTempNameOfPARAM_UP.StartsWith("FILTER") Then
                                            lTempType_IsFilter = True
                                            lTempType_IsFullCloneType = False
                                        ElseIf lTempNameOfPARAM_UP.StartsWith("UHR") Then
                                            lTempType_IsDataproviderProperties = True
                                            lTempType_IsFullCloneType = False
                                        ElseIf lTempNameOfPARAM_UP.StartsWith("ZERO") Then
                                            lTempType_IsDataproviderProperties = True
                                            lTempType_IsFullCloneType = False
                                        ElseIf lTempNameOfPARAM_UP.Equals("DATA_PROVIDER") Then
                                            lDataprovderFound = True
                                            lTempType_IsFullCloneType = True
                                        ElseIf lTempNameOfPARAM_UP.Equals("SHOW_SCALING_FACTORS") Then
                                            lTempType_IsDataproviderProperties = True
                                            lTempType_IsFullCloneType = False
                                        ElseIf lTempNameOfPARAM_UP.Equals("SIGN_PRESENTATION") Then
                                            lTempType_IsDataproviderProperties = True
                                            lTempType_IsFullCloneType = False
                                        ElseIf lTempNameOfPARAM_UP.Equals("FULL_CONCAT_KEYS") Then
                                            lTempType_IsDataproviderProperties = True
                                            lTempType_IsFullCloneType = False
                                        ElseIf lTempNameOfPARAM_UP.Equals("SHOW_DOCUMENTS") Then
                                            lTempType_IsDataproviderProperties = True
                                            lTempType_IsFullCloneType = False
                                        ElseIf lTempNameOfPARAM_UP.Equals("SHOW_DR_LINKS") Then
                                            lTempType_IsDataproviderProperties = True
                                            lTempType_IsFullCloneType = False
                                        ElseIf lTempNameOfPARAM_UP.StartsWith("STRUCTURE_NAME") Then
                                            lTempType_IsDataproviderProperties = True
                                            lTempType_IsFullCloneType = False
                                        ElseIf lTempNameOfPARAM_UP.StartsWith("SUPPRESSION") Then
                                            lTempType_IsDataproviderProperties = True
                                            lTempType_IsFullCloneType = False
                                        ElseIf lTempNameOfPARAM_UP.Equals("MULTI") Then
                                            lMultiFound = True
                                            lTempType_IsFullCloneType = True
                                        End If

                                        ' if filter or dataprovider_properties then create a new command!
                                        ' -----------------------------------------------------------------
                                        If lTempType_IsFilter = True Then
                                            ' lets look for a next command tag that we can 
                                            ' just add a new filter node!
                                            ' ----------------------------------------------------
                                            Dim lTempParamNODE As System.Xml.XmlElement
                                            ' The first FILTER* param of a source command creates
                                            ' the SET_FILTER command directly after it; later
                                            ' FILTER* params of the same command join that one.
                                            If lFilterCommand Is Nothing Then
                                                Dim lTempParentNODE As System.Xml.XmlNode
                                                ' Lets determine the Parent node which should give us the body element
                                                ' ---------------------------------------------------------------------
                                                lTempParentNODE = lCommandElem.ParentNode

                                                ' Create a new bi:command type=set_filter with named input parameters
                                                ' ---------------------------------------------------
                                                If TypeOf lTempParentNODE Is System.Xml.XmlElement Then
                                                    ' The parent only supplies the owner document;
                                                    ' AddCommandElementAfter decides where the new
                                                    ' command goes.
                                                    lFilterCommand = CreateCommandElement(DirectCast(lTempParentNODE, System.Xml.XmlElement), "SET_FILTER")
                                                    AddCommandElementAfter(lFilterCommand, lCommandElem)
                                                Else
                                                    lFilterCommand = CreateCommandElement(lCommandElem, "SET_FILTER")
                                                    AddCommandElementAfter(lFilterCommand, lCommandElem)

                                                End If
                                            End If

                                            If lTempType_IsFullCloneType Then
                                                ' Copy the param node to the newly created command
                                                ' Cloning necessary Parameter nodes by parent
                                                lTempParamNODE = CloneXmlElementDeep(lTempChildElement)
                                                lFilterCommand.AppendChild(lTempParamNODE)
                                            Else
                                                ' Copy the param node to the newly created command
                                                lFilterCommand.AppendChild(lTempChildElement)
                                            End If
                                        End If

                                        If lTempType_IsDataproviderProperties = True Then
                                            ' in case of dataprovider properties check if current command has
                                            ' already a render-command since the first filter parameter if there exists one
                                            ' ------------------------------------------------------------------------------
                                            Dim lTempParamNODE As System.Xml.XmlElement
                                            ' The new command goes directly after the source
                                            ' command, or before an existing SET_FILTER. A
                                            ' SET_FILTER created later is itself placed directly
                                            ' after the source command, so the order of the two
                                            ' new commands follows the order of their first
                                            ' params.
                                            If lDataproviderPropertiesCommand Is Nothing Then


                                                ' Lets determine the Parent node which should give us the body element
                                                ' ---------------------------------------------------------------------
                                                Dim lTempParentNODE As System.Xml.XmlNode
                                                lTempParentNODE = lCommandElem.ParentNode

                                                ' Create a new bi:command type=set_dataprovider_properties with named input parameters
                                                ' ---------------------------------------------------
                                                If TypeOf lTempParentNODE Is System.Xml.XmlElement Then
                                                    lDataproviderPropertiesCommand = CreateCommandElement(DirectCast(lTempParentNODE, System.Xml.XmlElement), "SET_DATAPROVIDER_PROPERTIES")
                                                Else
                                                    lDataproviderPropertiesCommand = CreateCommandElement(lCommandElem, "SET_DATAPROVIDER_PROPERTIES")
                                                End If

                                                ' add either before the first filter command or after the Command
                                                ' ---------------------------------------------------------------
                                                If lFilterCommand Is Nothing Then
                                                    AddCommandElementAfter(lDataproviderPropertiesCommand, lCommandElem)
                                                Else
                                                    ' First filter parameters
                                                    AddCommandElementBefore(lDataproviderPropertiesCommand, lFilterCommand)
                                                End If


                                            End If

                                            ' Copy the param node to the newly created command
                                            If lTempType_IsFullCloneType Then
                                                ' Cloning necessary Parameter nodes by parent
                                                lTempParamNODE = CloneXmlElementDeep(lTempChildElement)
                                                lDataproviderPropertiesCommand.AppendChild(lTempParamNODE)
                                            Else
                                                ' AppendChild on a node that is already in the tree
                                                ' moves it, so the param leaves the source command.
                                                lDataproviderPropertiesCommand.AppendChild(lTempChildElement)
                                            End If
                                        End If

                                        ' Only the latest DATA_PROVIDER and MULTI elements are
                                        ' remembered; the flags are cleared so the next param is
                                        ' judged on its own.
                                        If lDataprovderFound Then
                                            lDataprovderParam = lTempChildElement
                                            lDataprovderFound = False
                                        End If
                                        If lMultiFound Then
                                            lMultiParam = lTempChildElement
                                            lMultiFound = False
                                        End If
                                    End If
                                End If
                            Next

                            ' only move a copy if other commands exist!
                            ' -----------------------------------------
                            If lDataprovderParam IsNot Nothing Then
                                ' The source command keeps its DATA_PROVIDER param; each new
                                ' command gets its own copy, appended after its moved params.
                                ' Without a new command nothing is copied.
                                If lDataproviderPropertiesCommand IsNot Nothing Then
                                    ' clone and append
                                    Dim lBufElemCLONE As System.Xml.XmlElement
                                    lBufElemCLONE = CloneXmlElementDeep(lDataprovderParam)
                                    lDataproviderPropertiesCommand.AppendChild(lBufElemCLONE)
                                End If
                                If lFilterCommand IsNot Nothing Then
                                    ' clone and append
                                    Dim lBufElemCLONE As System.Xml.XmlElement
                                    lBufElemCLONE = CloneXmlElementDeep(lDataprovderParam)
                                    lFilterCommand.AppendChild(lBufElemCLONE)
                                End If
                            End If

                            ' only move a copy if other commands exist!
                            ' -----------------------------------------
                            If lMultiParam IsNot Nothing Then
                                ' MULTI is copied only together with DATA_PROVIDER; a MULTI
                                ' without DATA_PROVIDER stays on the source command alone.
                                If lDataprovderParam IsNot Nothing Then
                                    If lDataproviderPropertiesCommand IsNot Nothing Then
                                        ' clone and append
                                        Dim lBufElemCLONE As System.Xml.XmlElement
                                        lBufElemCLONE = CloneXmlElementDeep(lMultiParam)
                                        lDataproviderPropertiesCommand.AppendChild(lBufElemCLONE)
                                    End If
                                    If lFilterCommand IsNot Nothing Then
                                        ' clone and append
                                        Dim lBufElemCLONE As System.Xml.XmlElement
                                        lBufElemCLONE = CloneXmlElementDeep(lMultiParam)
                                        lFilterCommand.AppendChild(lBufElemCLONE)
                                    End If
                                End If
                            End If

                            ' reset bufferelem and filterelem to a new start
                            ' ----------------------------------------------
                            lMultiParam = Nothing
                            lDataprovderParam = Nothing
                            lDataproviderPropertiesCommand = Nothing
                            lFilterCommand = Nothing

                        End If  ' only filter prepared commands

                    End If
                Else
                    ' Non-element nodes in the result are reported and skipped.
                    Appl.Log.Debug.Fail("A command has to be a xml.xmlelement, and it is not!", "")
                End If
            Next

        End Sub


#Region "Tools in Regards of Commands "

        ''' <summary>
        ''' Creates an unattached bi:command in the document of the given element, which only
        ''' supplies that document. A missing or empty type leaves the type attribute out, and every
        ''' given param is deep-copied, so the originals stay where they are; the caller has to
        ''' insert the result.
        ''' </summary>
        Private Function CreateCommandElement(ByRef iParentElement As System.Xml.XmlElement, ByVal iType As String, Optional ByRef iCommandParameters As ArrayList = Nothing) As System.Xml.XmlElement
            Dim lTempCommandELement As System.Xml.XmlElement
            lTempCommandELement = iParentElement.OwnerDocument.CreateElement("bi:command", "http://xml.sap.com/2005/01/bi/wad/bisp")


            If iType IsNot Nothing Then
                If Not iType.Equals(String.Empty) Then
                    lTempCommandELement.SetAttribute("type", iType)
                End If
            End If

            If iCommandParameters IsNot Nothing Then
                Dim lTempCommandParamElem As System.Xml.XmlElement
                Dim lTempClonedCommandParamElem As System.Xml.XmlElement
                'Command has Parameters -> These should be cloned!
                ' -------------------------------------------------
                For Each lTempCommandParamElem In iCommandParameters
                    lTempClonedCommandParamElem = CloneXmlElementDeep(lTempCommandParamElem)
                    lTempCommandELement.AppendChild(lTempClonedCommandParamElem)
                Next
            End If
            Return lTempCommandELement
        End Function

        ''' <summary>
        ''' Builds an unattached element in the same document, with the same qualified name,
        ''' namespace and attributes, and copies of its element children.
        ''' </summary>
        Private Function CloneXmlElementDeep(ByRef iToCloneXmlElement As System.Xml.XmlElement) As System.Xml.XmlElement
            Dim lClonedCommandParamElem As System.Xml.XmlElement
            ' Name carries the prefix, so the copy keeps the qualified name; text and comment
            ' children are not copied, only attributes and element children.
            lClonedCommandParamElem = iToCloneXmlElement.OwnerDocument.CreateElement(iToCloneXmlElement.Name, iToCloneXmlElement.NamespaceURI)

            'Question: Should information like -location be moved to new node?
            '-----------------------------------------------------------------

            'Copy all Attributes
            '--------------------
            Dim lTempAttributesList As System.Xml.XmlAttributeCollection
            lTempAttributesList = iToCloneXmlElement.Attributes
            Dim lTempAttribute As System.Xml.XmlAttribute
            For Each lTempAttribute In lTempAttributesList
                lClonedCommandParamElem.SetAttribute(lTempAttribute.Name, lTempAttribute.Value)
            Next
            'Clone All children of ChildParamElem
            '-------------------------------------
            Dim lChildNodeList As System.Xml.XmlNodeList
            lChildNodeList = iToCloneXmlElement.ChildNodes
            Dim lTempChildNode As System.Xml.XmlNode
            For Each lTempChildNode In lChildNodeList
                If TypeOf lTempChildNode Is System.Xml.XmlElement Then
                    lClonedCommandParamElem.AppendChild(CloneXmlElementDeep(CType(lTempChildNode, System.Xml.XmlElement)))
                End If
            Next
            Return lClonedCommandParamElem
        End Function

        ''' <summary>
        ''' Both helpers need the reference element to have a parent; an element that is already in
        ''' the tree is taken from its old place by the insert.
        ''' </summary>
        Private Shared Sub AddCommandElementBefore(ByRef iNewElement As System.Xml.XmlElement, ByRef iReferenceElement As System.Xml.XmlElement)
            iReferenceElement.ParentNode.InsertBefore(iNewElement, iReferenceElement)

        End Sub

        Private Shared Sub AddCommandElementAfter(ByRef iNewElement As System.Xml.XmlElement, ByRef iReferenceElement As System.Xml.XmlElement)
            iReferenceElement.ParentNode.InsertAfter(iNewElement, iReferenceElement)

        End Sub


#End Region

        '***********************************************************************************
        Private Sub RemoveDoubleCommandParameters(ByRef iXmlElement As System.Xml.XmlElement)

            ' method 1: look for cmd - param attributes
            Dim lPARAMNodesList As System.Xml.XmlNodeList
            Dim lXPath As String
            ' XPath attribute tests are case-sensitive, so cmd and CMD are queried separately and
            ' other spellings such as Cmd are not reached. Each hit is checked against its
            ' command's type and only marked; removal follows after both queries, so neither node
            ' list changes while it is read.
            lXPath = "//bi:command/bi:param[@name=""cmd""]"
            lPARAMNodesList = iXmlElement.SelectNodes(lXPath, BINamespaceManager.xmlnsmgr)

            ' 1. check if parent command is of same type first of all
            ' 2. Check if parameter value is the same as command type
            ' 3. Check for CMD count! -> others can not yet be handled 
            Dim lTempCMDPARAMNODE As System.Xml.XmlNode
            Dim lTempCMDPARAMElement As System.Xml.XmlElement
            For Each lTempCMDPARAMNODE In lPARAMNodesList
                If TypeOf lTempCMDPARAMNODE Is System.Xml.XmlElement Then
                    lTempCMDPARAMElement = CType(lTempCMDPARAMNODE, System.Xml.XmlElement)
                    CheckAndRemoveDoubleParametersInternal(lTempCMDPARAMElement)
                End If
            Next

            lXPath = "//bi:command/bi:param[@name=""CMD""]"
            lPARAMNodesList = iXmlElement.SelectNodes(lXPath, BINamespaceManager.xmlnsmgr)

            For Each lTempCMDPARAMNODE In lPARAMNodesList
                If TypeOf lTempCMDPARAMNODE Is System.Xml.XmlElement Then
                    lTempCMDPARAMElement = CType(lTempCMDPARAMNODE, System.Xml.XmlElement)
                    CheckAndRemoveDoubleParametersInternal(lTempCMDPARAMElement)
                End If
            Next

            ' delete marked elements

            deleteMarkedElements()
        End Sub

        ''' <summary>
        ''' Marks a cmd param whose value repeats the type of its command, compared in upper case.
        ''' Example: a command of type SET_FILTER with cmd=set_filter loses the param; a command
        ''' with no type keeps it, as does one whose type differs.
        ''' </summary>
        Private Sub CheckAndRemoveDoubleParametersInternal(ByRef iXmlElement As System.Xml.XmlElement)
            Dim lTempCMDNode As System.Xml.XmlNode


            lTempCMDNode = iXmlElement.ParentNode
            If TypeOf lTempCMDNode Is System.Xml.XmlElement Then
                Dim lTempParentType As String
                Dim lTempParamValue As String

                ' check type name of type attribute of bi:bubcommand
                ' and validate string identity
                '--------------------------------------------------
                lTempParentType = CType(lTempCMDNode, System.Xml.XmlElement).GetAttribute("type")
                lTempParamValue = iXmlElement.GetAttribute("value")

                If lTempParentType.ToUpper.Equals(lTempParamValue.ToUpper) AndAlso (Not lTempParentType = String.Empty) Then
                    'Found Double Command param! 
                    markElementForDeletion(iXmlElement, iXmlElement.ParentNode)
                End If

            End If
        End Sub
        '***********************************************************************************

        Private Sub MaskExistingResetItemCommands(ByRef iXmlElement As System.Xml.XmlElement)
            Dim lCommandNodesList As System.Xml.XmlNodeList
            Dim lCommandNode As System.Xml.XmlNode
            Dim lCommandElem As System.Xml.XmlElement

            ' Every RESET_ITEM command goes through the same enrichment as untyped ones. Since its
            ' type is RESET_ITEM it ends in MaskItemParameters, unless a CMD param is met first,
            ' in which case the type is taken from that param. A RESET_ITEM command without
            ' children is left as it is.
            lCommandNodesList = iXmlElement.SelectNodes("//bi:command[@type=""RESET_ITEM""]", BINamespaceManager.xmlnsmgr)

            For Each lCommandNode In lCommandNodesList
                If TypeOf lCommandNode Is System.Xml.XmlElement Then
                    lCommandElem = CType(lCommandNode, System.Xml.XmlElement)

                    EnrichEmptyCommandInternal(lCommandElem)

                End If
            Next
        End Sub

        ''' <summary>
        ''' Derives a command's type from its params and stops reading at the first CMD or FILTER*
        ''' param. A CMD param sets the type to its value in upper case and is removed. Otherwise
        ''' DATA_PROVIDER with ITEM, ITEM alone, or an existing RESET_ITEM type gives RESET_ITEM;
        ''' DATA_PROVIDER without ITEM gives RESET_DATA_PROVIDER; a FILTER* param gives SET_FILTER.
        ''' Example: DATA_PROVIDER then FILTER_X gives RESET_DATA_PROVIDER, because DATA_PROVIDER is
        ''' seen before the scan stops. Commands without children are not changed.
        ''' </summary>
        Private Sub EnrichEmptyCommandInternal(ByRef iCommandXmlElement As System.Xml.XmlElement)
            Dim lFilterParam As Boolean = False
            Dim lCommandParam As Boolean = False
            Dim lDataprovderPropertyParam As Boolean = False
            Dim lNavigateParam As Boolean = False
            Dim lInsertParam As Boolean = False
            Dim lItemParam As Boolean = False
            Dim lMultiParam As Boolean = False

            If iCommandXmlElement.HasChildNodes Then
                Dim lTempchildelem As System.Xml.XmlElement
                Dim lTempChildNode As System.Xml.XmlNode
                Dim lChildNodeList As System.Xml.XmlNodeList
                Dim lParamName As String
                Dim lParamValue As String
                lChildNodeList = iCommandXmlElement.ChildNodes

                Dim lNodeCNT As Integer = 0

                ' type RESET_ITEM -> This type can directly be detected!
                If iCommandXmlElement.GetAttribute("type").ToUpper.Equals("RESET_ITEM") Then
                    ' An existing RESET_ITEM type counts like an ITEM param.
                    lInsertParam = True
                End If

                While lNodeCNT < lChildNodeList.Count
                    lTempChildNode = lChildNodeList.Item(lNodeCNT)
                    If TypeOf lTempChildNode Is System.Xml.XmlElement Then
                        lTempchildelem = CType(lTempChildNode, System.Xml.XmlElement)

                        If Not lTempchildelem.Attributes Is Nothing OrElse lTempchildelem.Attributes.Count > 0 Then
                            'Got it!
                            '-------
                            lParamName = lTempchildelem.GetAttribute("name")

                            lParamValue = lTempchildelem.GetAttribute("value")

                            ' Jumping out leaves lTempchildelem and lParamValue on this CMD param,
                            ' which the type change below uses and then removes. Params after it
                            ' are not read, so ITEM and MULTI flags only reflect params that come
                            ' before.
                            If lParamName.ToUpper.Equals("CMD") Then
                                lCommandParam = True
                                GoTo LookForCommandParam
                            End If

                            ' A FILTER* param ends the scan as well; params after it do not affect
                            ' the result.
                            If lParamName.ToUpper.StartsWith("FILTER") Then
                                lFilterParam = True
                                GoTo LookForCommandParam
                            End If

                            If lParamName.ToUpper.Equals("DATA_PROVIDER") Then
                                lDataprovderPropertyParam = True
                            End If

                            If lParamName.ToUpper.Equals("ITEM") Then
                                lItemParam = True
                            End If

                            ' MULTI counts only with value X, in any case, and decides whether
                            ' MaskItemParameters matches item names by '*' pattern.
                            If lParamName.ToUpper.Equals("MULTI") AndAlso lParamValue.ToUpper.Equals("X") Then
                                lMultiParam = True
                            End If

                        End If
                    End If

                    lNodeCNT = lNodeCNT + 1

                End While

LookForCommandParam:
                If lDataprovderPropertyParam Then
                    If lItemParam Then
                        lInsertParam = True
                    Else
                        lNavigateParam = True
                    End If
                Else
                    If lItemParam Then
                        lInsertParam = True
                    End If
                End If


                ' once the command param is given and the type is given we just have to change the type attribute of the command!
                ' ---------------------------------------------------------------------------------------------------------------
                If lCommandParam Then
                    ' Example: cmd=reset_item gives type RESET_ITEM, drops the param and masks the
                    ' items, with the MULTI flag as read from params before it.
                    iCommandXmlElement.SetAttribute("type", lParamValue.ToUpper)

                    iCommandXmlElement.RemoveChild(lTempchildelem)
                    ' no need to handle other things in case of reset_item command
                    ' values are reset etc or will be handled within the command read itself
                    If lParamValue.ToUpper.Equals("RESET_ITEM") Then
                        MaskItemParameters(iCommandXmlElement, lMultiParam)
                    End If
                Else
                    If lInsertParam Then


                        iCommandXmlElement.SetAttribute("type", "RESET_ITEM")

                        MaskItemParameters(iCommandXmlElement, lMultiParam)

                    Else
                        ' DATA_PROVIDER without ITEM wins over FILTER* params; a command matching
                        ' none of the rules keeps its empty type.
                        If lNavigateParam Then
                            iCommandXmlElement.SetAttribute("type", "RESET_DATA_PROVIDER")
                        Else
                            ' should only be commands which are just a filter command!
                            If lFilterParam Then
                                iCommandXmlElement.SetAttribute("type", "SET_FILTER")
                            End If
                        End If
                    End If
                End If


            End If
        End Sub

        ''' <summary>
        ''' Overload for a node list returned by SelectNodes; non-element nodes are skipped.
        ''' </summary>
        Private Sub ProcessEmptyCommandNodesInternal(ByRef iNodesList As System.Xml.XmlNodeList)
            Dim lCommandElem As System.Xml.XmlElement
            Dim lCommandNode As System.Xml.XmlNode
            If Not iNodesList Is Nothing AndAlso (iNodesList.Count > 0) Then
                For Each lCommandNode In iNodesList
                    If TypeOf lCommandNode Is System.Xml.XmlElement Then
                        lCommandElem = CType(lCommandNode, System.Xml.XmlElement)
                        EnrichEmptyCommandInternal(lCommandElem)
                    End If
                Next
            End If
        End Sub

        ''' <summary>
        ''' Overload for elements gathered beforehand, used when all commands must be collected
        ''' before any of them is changed.
        ''' </summary>
        Private Sub ProcessEmptyCommandNodesInternal(ByRef iNodesList As ArrayList)
            Dim lCommandElem As System.Xml.XmlElement
            Dim lCommandNode As System.Xml.XmlNode
            If Not iNodesList Is Nothing OrElse (iNodesList.Count > 0) Then
                For Each lCommandNode In iNodesList
                    If TypeOf lCommandNode Is System.Xml.XmlElement Then
                        lCommandElem = CType(lCommandNode, System.Xml.XmlElement)
                        EnrichEmptyCommandInternal(lCommandElem)
                    End If
                Next
            End If
        End Sub


        Private Sub EnrichEmptyCommands(ByRef iXmlelement As System.Xml.XmlElement)
            ' Look for commands without type --> This should not happen!!
            ' Resolve each parameter and start sub commands with names like filter ...
            Dim lCommandNodesList As System.Xml.XmlNodeList
            ' First pass: commands whose type attribute is present and is empty or a single blank.
            lCommandNodesList = iXmlelement.SelectNodes("//bi:command[@type="""" or @type="" ""]", BINamespaceManager.xmlnsmgr)
            If Not lCommandNodesList Is Nothing AndAlso (lCommandNodesList.Count > 0) Then
                ProcessEmptyCommandNodesInternal(lCommandNodesList)
            End If

            ' Second pass: every command is read again by index, and those whose type still reads
            ' as empty, such as one with no type attribute, are collected first. Enriching them
            ' afterwards means that retyping and appending bi:item elements to the body happen
            ' only after this node list has been read.
            lCommandNodesList = iXmlelement.SelectNodes("//bi:command", BINamespaceManager.xmlnsmgr)
            Dim lCommandNode As System.Xml.XmlNode
            Dim lBufArrayList As ArrayList  'Array Storing Elements to process
            lBufArrayList = New ArrayList
            Dim lCommandElem As System.Xml.XmlElement
            Dim lTempType As String
            Dim lIndex As Integer = 0
            If Not lCommandNodesList Is Nothing Then
                Dim lCNT As Integer = lCommandNodesList.Count
                If Not lCNT = 0 Then
                    While (lIndex < lCNT)
                        lCommandNode = lCommandNodesList(lIndex)
                        If Not lCommandNode Is Nothing Then
                            If TypeOf lCommandNode Is System.Xml.XmlElement Then
                                lCommandElem = CType(lCommandNode, System.Xml.XmlElement)
                                lTempType = lCommandElem.GetAttribute("type")
                                If lTempType Is Nothing OrElse lTempType Is String.Empty Then
                                    lBufArrayList.Add(lCommandElem)
                                End If

                            End If
                        End If
                        lIndex += 1
                    End While
                End If
            End If
            If lBufArrayList.Count > 0 Then
                ProcessEmptyCommandNodesInternal(lBufArrayList)
            End If
        End Sub

#Region "privat Var"

        ''' <summary>
        ''' Counter for generated JavaScript variable names within one step instance;
        ''' MakeNewJSVarName raises it before use, so the first name carries 1.
        ''' </summary>
        Private mJSVarCNT As Integer = 0
        Private lAttributeList As New ArrayList  ' used to transfer information about removal of attributes that match to ToBeContained with no value
        ''' <summary>
        ''' Each entry is an ArrayList holding the element, its new parent and optionally the node
        ''' to insert after; applied and emptied by moveMarkedElements.
        ''' </summary>
        Private lAlMarkedElementsForMove As New ArrayList
        ''' <summary>
        ''' Each entry is an ArrayList holding the element and the parent it had when marked;
        ''' applied and emptied by deleteMarkedElements.
        ''' </summary>
        Private lAlMarkedElementsForDelete As New ArrayList

#End Region

#Region "Commands"


        ''' <summary>
        ''' Builds temporary bi:item copies for the items a command refers to and ties them to the
        ''' command through a new ANCHORID param. The ITEM param value is looked up among the
        ''' document's bi:item elements. Each match yields a bi:item named __ANCHORID__ plus one
        ''' anchor id, with the match's type, __temporary=X and copies of the command's element
        ''' children, appended to h:body. Example: ITEM=TABLE1 with anchor id 1000 gives a bi:item
        ''' named __ANCHORID__1000, and the command gains ANCHORID=1000.
        ''' </summary>
        Private Sub MaskItemParameters(ByRef iCommandXmlElement As System.Xml.XmlElement, Optional ByVal lMultiTarget As Boolean = False)
            'insert item command with all parameters after COMMAND 
            Dim lBodyNode As System.Xml.XmlNode

            ' The body is searched from the document root, whatever part of the tree the command
            ' is in; a missing body is only asserted.
            lBodyNode = iCommandXmlElement.OwnerDocument.DocumentElement.SelectSingleNode("//h:body", WADConst.BINamespaceManager.xmlnsmgr)
            Appl.Log.Debug.Assert(Not lBodyNode Is Nothing, "No information provided for parameter lBodyNode", "")

            '' get <bi:item ...> from original and rename (by parameter)
            Dim lChildNodes As System.Xml.XmlNodeList
            lChildNodes = iCommandXmlElement.ChildNodes

            ' get correct ItemName to correctly rename by looking at ITEM-Param value in current
            ' command
            Dim lItemList As New ArrayList
            Dim lParamNode As System.Xml.XmlNode
            Dim lItemName As String = String.Empty

            ' The ITEM parameter name matches in any case, as EnrichEmptyCommandInternal reads it.
            ' Without one, the name stays empty.
            lParamNode = iCommandXmlElement.SelectSingleNode("./bi:param[translate(@name,""item"",""ITEM"")=""ITEM""]", WADConst.BINamespaceManager.xmlnsmgr)
            If TypeOf lParamNode Is System.Xml.XmlElement Then
                lItemName = CType(lParamNode, System.Xml.XmlElement).GetAttribute("value")
            End If
            ' With MULTI=X the item name may contain '*' and can match several items; otherwise at
            ' most one exact match is returned.
            If lMultiTarget Then
                lItemList = DetermineItemsInTreeByName(lItemName, iCommandXmlElement, True)
            Else
                lItemList = DetermineItemsInTreeByName(lItemName, iCommandXmlElement, False)
            End If

            Dim lTempItemObject As Object 'could be the name or whatever
            Dim lTempType As String
            Dim lTempNewName As String
            Dim lNewItemElem As System.Xml.XmlElement
            Dim lANCHORID As String
            ' One anchor id is drawn per command, only when something matched, and all its item
            ' copies share it.
            If lItemList.Count > 0 Then
                lANCHORID = GetUniqueAnchorId()
            End If

            For Each lTempItemObject In lItemList
                If TypeOf lTempItemObject Is System.Xml.XmlElement Then
                    lNewItemElem = iCommandXmlElement.OwnerDocument.CreateElement("bi", "item", "http://xml.sap.com/2005/01/bi/wad/bisp")
                    With CType(lTempItemObject, System.Xml.XmlElement)
                        lTempNewName = .GetAttribute("name")    'name should be ANCHORID
                        lTempType = .GetAttribute("type")
                    End With
                    If Not lTempType Is Nothing OrElse lTempType.Equals(String.Empty) Then
                        Appl.Log.Debug.Assert(Not lANCHORID Is Nothing OrElse lANCHORID Is String.Empty, "No information provided for parameter lANCHORID", "")
                        lTempNewName = "__ANCHORID__" + lANCHORID
                        lNewItemElem.SetAttribute("name", lTempNewName)
                        lNewItemElem.SetAttribute("type", lTempType)
                        lNewItemElem.SetAttribute("__temporary", "X")

                        ' copy all childnodes leaving them unhandles
                        ' ------------------------------------------
                        For Each lTempChildNode As System.Xml.XmlNode In lChildNodes
                            If TypeOf lTempChildNode Is System.Xml.XmlElement Then
                                ' Each element child of the command is copied below the new item;
                                ' the ANCHORID param is appended to the command only after this
                                ' loop, so no copy contains it.
                                com.sap.bi.et.common.BExXMLServices.BExXMLShared.CopyExternalNodeAndAddBelow(lNewItemElem, CType(lTempChildNode, System.Xml.XmlElement), True, True, False)
                            Else
                                Appl.Log.Debug.Fail("command parameter will be swallowed during migration as it is not an xml element!", "")
                            End If
                        Next
                        lBodyNode.AppendChild(lNewItemElem)
                    End If

                End If

            Next

            Dim lNewParamElem As System.Xml.XmlElement
            lNewParamElem = iCommandXmlElement.OwnerDocument.CreateElement("bi", "param", "http://xml.sap.com/2005/01/bi/wad/bisp")
            lNewParamElem.SetAttribute("name", "ANCHORID")
            lNewParamElem.SetAttribute("value", lANCHORID)

            ' The ANCHORID param is added even when no item matched, in which case no anchor id
            ' was drawn for it.
            iCommandXmlElement.AppendChild(lNewParamElem)

        End Sub

        ''' <summary>
        ''' Searches all bi:item elements of the whole document, whatever iPartOfTreeXmlElement is,
        ''' leaving out copies marked __temporary=X. Without iMultiple, or when the name has no '*',
        ''' names are compared exactly in upper case and the first match ends the search. With '*',
        ''' every part must occur in the item name in the given order, compared case-sensitively,
        ''' and all matching items are returned.
        ''' </summary>
        Private Function DetermineItemsInTreeByName(ByVal iItemName As String, ByRef iPartOfTreeXmlElement As System.Xml.XmlElement, ByVal iMultiple As Boolean) As ArrayList
            Dim lListOfItems As New ArrayList
            Dim lTempNode As System.Xml.XmlNode
            Dim lTempElem As System.Xml.XmlElement
            Dim lNodeList As System.Xml.XmlNodeList

            lNodeList = iPartOfTreeXmlElement.OwnerDocument.SelectNodes("//bi:item", WADConst.BINamespaceManager.xmlnsmgr)

            'exclude temporary items (they won't be matched since they only exist once in the tree once replaced)
            '---------------------------------------------------------------------------------------------------
            Dim lNewList As New ArrayList
            For Each lTempNode In lNodeList
                If TypeOf lTempNode Is System.Xml.XmlElement Then
                    lTempElem = CType(lTempNode, System.Xml.XmlElement)
                    If Not lTempElem.GetAttribute("__temporary").ToUpper.Equals("X") Then
                        lNewList.Add(lTempElem)
                    End If
                End If
            Next

            For Each lTempNode In lNewList
                If TypeOf lTempNode Is System.Xml.XmlElement Then
                    lTempElem = CType(lTempNode, System.Xml.XmlElement)
                    Dim lTempName As String
                    lTempName = lTempElem.GetAttribute("name")
                    If Not lTempName Is Nothing OrElse Not lTempName Is String.Empty Then
                        If iMultiple Then

                            Dim lNameSplit() As String ' (name.split(*)
                            ' Example: TAB*1 splits into TAB and 1; a name without '*' yields one
                            ' part and is matched exactly below.
                            lNameSplit = iItemName.Split(New Char() {"*"c})
                            Dim lIncludeFlag As Boolean = True
                            Dim lPartSearchString As String
                            Dim lListofIndexNrs As New ArrayList
                            Dim lIndexFound As Integer = -1

                            ' special case: only one string part, thenname has to match exactly!
                            ' ------------------------------------------------------------------
                            If lNameSplit.Length = 1 Then
                                If lTempName.ToUpper.Equals(iItemName.ToUpper) Then
                                    lListOfItems.Add(lTempElem)
                                    Exit For
                                End If
                                lIncludeFlag = False
                            Else

                                ' check element startswiththatname*
                                ' found that name <=> name* -> startswithitemname
                                ' foun that *name <=> name matches!

                                For Each lPartSearchString In lNameSplit
                                    ' treate empty name parts
                                    ' --------------------------------------
                                    If Not lPartSearchString Is String.Empty Then
                                        ' IndexOf finds only the first occurrence. Example: for
                                        ' TAB*1, the name TABLE_1 gives indexes 0 and 6 and is
                                        ' kept, while 1TAB gives 1 and 0 and is dropped by the
                                        ' order check below.
                                        lIndexFound = lTempName.IndexOf(lPartSearchString)
                                        ' part not in name element -> name not inside universe element [item]
                                        ' --------------------------------------------------------------------
                                        If lIndexFound < 0 Then
                                            lIncludeFlag = False
                                            Exit For
                                        Else
                                            ' check correctness of sequence of parts
                                            ' --------------------------------------
                                            lListofIndexNrs.Add(lIndexFound)
                                        End If
                                    End If
                                    lIndexFound = -1
                                Next

                                Dim lLastIndex As Integer
                                Dim lTempIndex As Integer
                                lLastIndex = -1
                                ' Indexes must strictly increase. Example: A*A against AB finds
                                ' both parts at 0, so the item is excluded.
                                For Each lTempIndex In lListofIndexNrs
                                    If lLastIndex >= lTempIndex Then
                                        lIncludeFlag = False
                                        Exit For
                                    End If
                                    lLastIndex = lTempIndex
                                Next
                            End If

                            If Not lIncludeFlag Then
                                ' just continue with the next one
                                ' -------------------------------
                                Continue For
                            End If

                            lListOfItems.Add(lTempElem)
                        Else
                            If lTempName.ToUpper.Equals(iItemName.ToUpper) Then
                                lListOfItems.Add(lTempElem)
                                Exit For
                            End If
                        End If
                    Else
                        Appl.Log.Debug.Fail("The item has no name!?!", "")
                    End If
                Else
                    Appl.Log.Debug.Fail("There are other objects than xml.xmlelement (='items') in the list that should only contain item xml nodes.", "")
                End If

            Next

            Return lListOfItems
        End Function

        Private Sub UnmaskItemParameters(ByRef iCommandXmlElement As System.Xml.XmlElement)

        End Sub

        Private Sub CreateBI_COMMAND_ITEMSFromCommands(ByRef iElement As System.Xml.XmlElement)

        End Sub

#End Region

        ''' <summary>
        ''' Looks at the direct children of iNode and of every following sibling of iNode, without
        ''' descending further, and expands each bi:command among them that is an LDOC command. A
        ''' command counts as LDOC when its type or TYPE attribute reads LDOC in any case, or, when
        ''' it has neither attribute, when it has a param with name CMD and value LDOC in any case;
        ''' such a param needs both a name and a value attribute.
        ''' </summary>
        Private Sub ResolveLDOCCommands(ByRef iNode As System.Xml.XmlNode)


            If iNode.HasChildNodes Then
                Dim lTempChildElment As System.Xml.XmlElement
                Dim lChildNodeList As System.Xml.XmlNodeList
                Dim lTempChildNode As System.Xml.XmlNode
                Dim lType As String
                lChildNodeList = iNode.ChildNodes

                ' handle children
                ' ----------------
                For Each lTempChildNode In lChildNodeList
                    ' Handle Command Sequences nodes
                    ' ----------------------------------
                    Dim lNodeName As String
                    Dim l_IndexOfCOMMAND As Integer

                    lNodeName = lTempChildNode.Name  'the name is defined by prefix/namespace.mapping + ":" + name
                    ' -> with :command the full string can not be used in the string lookup!
                    l_IndexOfCOMMAND = lNodeName.IndexOf("bi:command")
                    If l_IndexOfCOMMAND = -1 Then
                        l_IndexOfCOMMAND = lNodeName.ToUpper.IndexOf("BI:COMMAND")
                    End If

                    ' look for bi:command nodes that are part of content itemtree
                    ' -----------------------------------------------------------
                    If l_IndexOfCOMMAND <> -1 AndAlso TypeOf lTempChildNode Is System.Xml.XmlElement Then
                        lTempChildElment = CType(lTempChildNode, System.Xml.XmlElement)
                        If lTempChildElment.HasAttribute("type") Then
                            lType = lTempChildElment.GetAttribute("type")
                        ElseIf lTempChildElment.HasAttribute("TYPE") Then
                            lType = lTempChildElment.GetAttribute("TYPE")
                        Else
                            ' if no type try to find a param (cmd) with value!
                            ' -------------------------------------------------
                            lType = String.Empty
                            If lTempChildNode.HasChildNodes Then

                                Dim lTempSUBlChildNodeList As System.Xml.XmlNodeList
                                Dim lTempSUBChildNode As System.Xml.XmlNode
                                lTempSUBlChildNodeList = lTempChildNode.ChildNodes
                                For Each lTempSUBChildNode In lTempSUBlChildNodeList
                                    If TypeOf lTempSUBChildNode Is System.Xml.XmlElement Then
                                        Dim lTempSUBElem As System.Xml.XmlElement
                                        Dim lkey As String
                                        Dim lvalue As String
                                        lTempSUBElem = CType(lTempSUBChildNode, System.Xml.XmlElement)
                                        If lTempSUBElem.HasAttribute("name") AndAlso lTempSUBElem.HasAttribute("value") Then
                                            lkey = lTempSUBElem.GetAttribute("name")
                                            lvalue = lTempSUBElem.GetAttribute("value")
                                            If lkey.ToUpper.Equals("CMD") AndAlso lvalue.ToUpper.Equals("LDOC") Then
                                                lType = "LDOC"
                                                ' The scan of params stops at the first CMD=LDOC
                                                ' param.
                                                GoTo LookIfLOC
                                            End If
                                        End If
                                    End If
                                Next
                                ' case of parameter cmd = PROCESS_VARIABLES etc -> 
                                ' OMS-note: 36311 :
                                '1. found bi:command lacking the attribute type=... (if they have the type instead of the param cmd value I will think about a special strategy)
                                '2. found a bi:param with name cmd and not with value LDOC => no LDOC-case
                                ' transfering these commands to find cmd-param with value like LDOC
                                ' -----------------------------------------------------------------------

                            End If
                        End If
                    Else
                        ' Nodes that are not bi:command elements are skipped.
                        Continue For
                    End If


LookIfLOC:
                    ' Sorting must come first, since it fills the shared lists that the generation
                    ' step empties. Commands generated after this one are reached later by the
                    ' same loop, but their types are not LDOC, so they are not expanded again.
                    If lType.ToUpper.Equals("LDOC") Then

                        ' get and sort children - > get parameter lists
                        ' ---------------------------------------------
                        SortLDOCChildren(lTempChildElment)

                        ' Generate new commands in tree and move parameter subtrees
                        ' ---------------------------------------------------------
                        GenerateLDOCCommandFromSortedChildren(lTempChildElment)
                    End If
                Next
            End If

            If Not iNode.NextSibling Is Nothing Then
                ResolveLDOCCommands(iNode.NextSibling)
            End If
        End Sub

        ''' <summary>
        ''' Distributes the element children of an LDOC command over the five lists by upper-cased
        ''' name, checked in this order: VAR* except VARIANT, FILTER*, MULTI, DATA_PROVIDER,
        ''' TEMPLATE_ID, CMD with value LDOC, INFOCUBE, QUERY, DATA_PROVIDER_ID, VARIANT, and
        ''' everything else into rest. Example: VAR_1 goes to the variables, VARIANT to the data
        ''' provider list, and cmd=LDOC to the LDOC list, while a cmd param with another value lands
        ''' in rest.
        ''' </summary>
        Private Sub SortLDOCChildren(ByRef iLDOCNode As System.Xml.XmlElement)
            Appl.Log.Debug.Assert(Not iLDOCNode Is Nothing, "No information provided", "")

            ' create all arraylists for the different parameter types
            ' -------------------
            lVariableParameters = New ArrayList
            lLdocParameters = New ArrayList
            lDataproviderParameters = New ArrayList
            lFilterParameters = New ArrayList
            lRestParameters = New ArrayList
            ' find elements belonging to ldoc node
            ' --------------------------------------------
            Dim lChildNodeList As System.Xml.XmlNodeList
            Dim lChildNode As System.Xml.XmlNode
            Dim lChildElem As System.Xml.XmlElement
            Dim lNameAttr As String
            Dim lValueAttr As String

            lChildNodeList = iLDOCNode.ChildNodes

            For Each lChildNode In lChildNodeList
                If TypeOf lChildNode Is System.Xml.XmlElement Then
                    lChildElem = CType(lChildNode, System.Xml.XmlElement)

                    If lChildElem.HasAttribute("name") Then
                        lNameAttr = lChildElem.GetAttribute("name")
                    End If
                    If lChildElem.HasAttribute("value") Then
                        lValueAttr = lChildElem.GetAttribute("value")
                    End If
                    If lChildElem.HasAttribute("index") Then
                        Dim lindexAttr As String
                        lindexAttr = lChildElem.GetAttribute("index")
                    End If

                    If lNameAttr.ToUpper.StartsWith("VAR") AndAlso Not lNameAttr.ToUpper.Equals("VARIANT") Then
                        lVariableParameters.Add(lChildElem)
                    ElseIf lNameAttr.ToUpper.StartsWith("FILTER") Then
                        lFilterParameters.Add(lChildElem)
                    ElseIf lNameAttr.ToUpper.Equals("MULTI") Then
                        lFilterParameters.Add(lChildElem)
                    ElseIf lNameAttr.ToUpper.Equals("DATA_PROVIDER") Then
                        lDataproviderParameters.Add(lChildElem)
                    ElseIf lNameAttr.ToUpper.Equals("TEMPLATE_ID") Then
                        lLdocParameters.Add(lChildElem)
                    ElseIf lNameAttr.ToUpper.Equals("CMD") AndAlso lValueAttr.ToUpper.Equals("LDOC") Then
                        lLdocParameters.Add(lChildElem)
                    ElseIf lNameAttr.ToUpper.Equals("INFOCUBE") Then
                        lDataproviderParameters.Add(lChildElem)
                    ElseIf lNameAttr.ToUpper.Equals("QUERY") Then
                        lDataproviderParameters.Add(lChildElem)
                    ElseIf lNameAttr.ToUpper.Equals("DATA_PROVIDER_ID") Then
                        lDataproviderParameters.Add(lChildElem)
                    ElseIf lNameAttr.ToUpper.Equals("VARIANT") Then
                        lDataproviderParameters.Add(lChildElem)
                    Else
                        lRestParameters.Add(lChildElem)
                    End If

                End If
            Next

        End Sub

        ''' <summary>
        ''' Turns one sorted LDOC command into a chain under the same parent: the LDOC command, then
        ''' SET_DATA_PROVIDER, PROCESS_VARIABLES and a filter command with an empty type. Each
        ''' command is created only when its list has entries and is inserted after the previous
        ''' link. Params are moved, not copied. Rest params stay inside the LDOC command and are
        ''' announced by XML comments appended at the end of the parent. Every list is cleared once
        ''' used.
        ''' </summary>
        Private Sub GenerateLDOCCommandFromSortedChildren(ByRef iLDOCNode As System.Xml.XmlElement)
            Dim lCurrentParentNode As System.Xml.XmlNode
            Dim lCurrentCommandNode As System.Xml.XmlElement 'used to generated new nodes with type
            Dim lSiblingNode As System.Xml.XmlElement
            Dim lChildElem As System.Xml.XmlElement
            Dim lNameAttr As String
            Dim lValueAttr As String
            Dim lTempChildNode As System.Xml.XmlNode


            Appl.Log.Debug.Assert(Not iLDOCNode Is Nothing, "No information provided", "")
            If Not iLDOCNode.ParentNode Is Nothing Then
                lCurrentParentNode = iLDOCNode.ParentNode
            Else
                Appl.Log.Trace.Fail("command node of LDOC does not have valid parent node!", "")
            End If

            Dim lCurrentTypeAttr As String
            lCurrentTypeAttr = iLDOCNode.GetAttribute("type")
            ' Any type other than LDOC, including an empty one, is replaced, so commands detected
            ' only through a CMD=LDOC param get the type as well.
            If lCurrentTypeAttr Is Nothing Then
                iLDOCNode.SetAttribute("type", "LDOC")
            ElseIf Not lCurrentTypeAttr.ToUpper.Equals("LDOC") Then
                iLDOCNode.SetAttribute("type", "LDOC")
            End If

            ' generate LDOC node
            ' -------------------------
            If Not lLdocParameters Is Nothing AndAlso lLdocParameters.Count > 0 Then
                ' Re-appending moves these params to the end of the LDOC command itself; the
                ' CMD=LDOC param is skipped and stays where it is.
                lCurrentCommandNode = iLDOCNode  'because ldoc attributes are in cmd command itself
                For lParamCount As Integer = 0 To lLdocParameters.Count - 1
                    lTempChildNode = CType(lLdocParameters.Item(lParamCount), System.Xml.XmlNode)

                    If TypeOf lTempChildNode Is System.Xml.XmlElement Then
                        lChildElem = CType(lTempChildNode, System.Xml.XmlElement)
                        lNameAttr = lChildElem.GetAttribute("name")
                        lValueAttr = lChildElem.GetAttribute("value")

                        ' do not add cmd = ldoc parameters as they would lead to a to commandtype = ldoc child!
                        ' ------------------------------------------------------------------------------------------
                        If Not lNameAttr.ToUpper.Equals("CMD") OrElse Not lValueAttr.ToUpper.Equals("LDOC") Then
                            lCurrentCommandNode.AppendChild(lChildElem)
                        End If
                    End If
                Next
                lLdocParameters.Clear()
                ' lSiblingNode anchors the chain. It is set here only when the LDOC list had
                ' entries; otherwise the first generated command is appended at the end of the
                ' parent.
                lSiblingNode = iLDOCNode
            End If

            ' generate Dataprovider node
            ' -------------------------
            If Not lDataproviderParameters Is Nothing AndAlso lDataproviderParameters.Count > 0 Then
                Dim lParamIndexCNT As Integer
                lCurrentCommandNode = createNewCommandNodeBelow(CType(lCurrentParentNode, System.Xml.XmlElement), lSiblingNode)
                lCurrentCommandNode.SetAttribute("type", "SET_DATA_PROVIDER")

                lParamIndexCNT = 0
                Do Until lParamIndexCNT >= lDataproviderParameters.Count
                    lTempChildNode = CType(lDataproviderParameters.Item(lParamIndexCNT), System.Xml.XmlNode)
                    If TypeOf lTempChildNode Is System.Xml.XmlElement Then
                        lChildElem = CType(lTempChildNode, System.Xml.XmlElement)
                        lNameAttr = lChildElem.GetAttribute("name")
                        lValueAttr = lChildElem.GetAttribute("value")
                        lCurrentCommandNode.AppendChild(lChildElem)
                    End If
                    lParamIndexCNT += 1
                Loop
                lDataproviderParameters.Clear()
                lSiblingNode = lCurrentCommandNode
            End If

            ' generate Variables Node
            ' -------------------------
            If Not lVariableParameters Is Nothing AndAlso lVariableParameters.Count > 0 Then
                lCurrentCommandNode = createNewCommandNodeBelow(CType(lCurrentParentNode, System.Xml.XmlElement), lSiblingNode)
                ' Each PROCESS_VARIABLES command starts with a new SUBCMD=VAR_SUBMIT param,
                ' followed by the moved variable params.
                lCurrentCommandNode.SetAttribute("type", "PROCESS_VARIABLES")
                Dim lSUBCMDVALUEELEM As System.Xml.XmlElement
                lSUBCMDVALUEELEM = lCurrentCommandNode.OwnerDocument.CreateElement("bi", "param", "http://xml.sap.com/2005/01/bi/wad/bisp")
                lSUBCMDVALUEELEM.SetAttribute("name", "SUBCMD")
                lSUBCMDVALUEELEM.SetAttribute("value", "VAR_SUBMIT")
                lCurrentCommandNode.AppendChild(lSUBCMDVALUEELEM)
                Dim lParamIndexCNT As Integer
                lParamIndexCNT = 0
                Do Until lParamIndexCNT >= lVariableParameters.Count
                    lTempChildNode = CType(lVariableParameters.Item(lParamIndexCNT), System.Xml.XmlNode)
                    If TypeOf lTempChildNode Is System.Xml.XmlElement Then
                        lChildElem = CType(lTempChildNode, System.Xml.XmlElement)
                        lNameAttr = lChildElem.GetAttribute("name")
                        lValueAttr = lChildElem.GetAttribute("value")
                        If Not lNameAttr.ToUpper.Equals("SUBCMD") OrElse Not lValueAttr.ToUpper.Equals("VAR_SUBMIT") Then
                            lCurrentCommandNode.AppendChild(lChildElem)
                        End If
                    End If
                    lParamIndexCNT += 1
                Loop
                lVariableParameters.Clear()
                lSiblingNode = lCurrentCommandNode
            End If

            ' generate Filter Node
            ' -------------------------
            If Not lFilterParameters Is Nothing AndAlso lFilterParameters.Count > 0 Then
                lCurrentCommandNode = createNewCommandNodeBelow(CType(lCurrentParentNode, System.Xml.XmlElement), lSiblingNode)
                ' The empty type is filled in later by EnrichEmptyCommands, whose first query
                ' selects type=""; a FILTER* param there gives SET_FILTER.
                lCurrentCommandNode.SetAttribute("type", "")
                Dim lParamIndexCNT As Integer
                lParamIndexCNT = 0
                Do Until lParamIndexCNT >= lFilterParameters.Count
                    lTempChildNode = CType(lFilterParameters.Item(lParamIndexCNT), System.Xml.XmlNode)
                    If TypeOf lTempChildNode Is System.Xml.XmlElement Then
                        lChildElem = CType(lTempChildNode, System.Xml.XmlElement)
                        lNameAttr = lChildElem.GetAttribute("name")
                        lValueAttr = lChildElem.GetAttribute("value")
                        lCurrentCommandNode.AppendChild(lChildElem)
                    End If
                    lParamIndexCNT += 1
                Loop
                lFilterParameters.Clear()
                lSiblingNode = lCurrentCommandNode
            End If

            ' generate remark for rest attributes
            ' ------------------------------------
            If Not lRestParameters Is Nothing AndAlso lRestParameters.Count > 0 Then
                Dim lCommentNode As System.Xml.XmlComment
                Dim lParamIndexCNT As Integer
                lParamIndexCNT = 0
                Do Until lParamIndexCNT >= lRestParameters.Count
                    lTempChildNode = CType(lRestParameters.Item(lParamIndexCNT), System.Xml.XmlNode)
                    If TypeOf lTempChildNode Is System.Xml.XmlElement Then
                        lChildElem = CType(lTempChildNode, System.Xml.XmlElement)
                        lNameAttr = lChildElem.GetAttribute("name")
                        lValueAttr = lChildElem.GetAttribute("value")
                        ' Example: a param PAGE with value 2 yields the comment "Parameter PAGE
                        ' with value 2 can not be migrated automatically. Please adjust manually."
                        ' at the end of the parent.
                        lCommentNode = iLDOCNode.OwnerDocument.CreateComment("Parameter " + lNameAttr + " with value " + lValueAttr + " can not be migrated automatically. Please adjust manually.")
                        lCurrentParentNode.AppendChild(lCommentNode)

                    End If
                    lParamIndexCNT += 1
                Loop
                lRestParameters.Clear()
            End If

        End Sub

        ''' <summary>
        ''' Creates a bi:command in the parent's document and places it right after the given
        ''' sibling, or at the end of the parent when no sibling is given; the sibling has to be a
        ''' child of that parent for InsertAfter to work.
        ''' </summary>
        Private Function createNewCommandNodeBelow(ByRef iParentElement As System.Xml.XmlElement, Optional ByRef iSiblingBeforeElement As System.Xml.XmlElement = Nothing) As System.Xml.XmlElement
            Dim lNewCommandElem As System.Xml.XmlElement
            Appl.Log.Debug.Assert(Not iParentElement Is Nothing, "No information provided", "")
            lNewCommandElem = iParentElement.OwnerDocument.CreateElement("bi", "command", "http://xml.sap.com/2005/01/bi/wad/bisp")
            If Not iSiblingBeforeElement Is Nothing Then
                iParentElement.InsertAfter(lNewCommandElem, iSiblingBeforeElement)
            Else
                iParentElement.AppendChild(lNewCommandElem)
            End If
            Return lNewCommandElem
        End Function

#Region "Resolution of cascaded commands in parameters"


        ''' <summary>
        ''' Splits commands that carry a further command in a cmd_N param. In each bi:command, the
        ''' first param whose name contains cmd_ followed by digits, in any case, starts a new
        ''' bi:command right after the current one; that param is removed and every later element
        ''' child is moved to the new command in order. Example: params A,
        ''' CMD_000001="cmd=LDOC&amp;TEMPLATE_ID=T1", B give a command with A, followed by a command
        ''' of type LDOC with cmd=LDOC, TEMPLATE_ID=T1 and B.
        ''' </summary>
        Private Sub ResolveCommandSequences(ByRef iNode As System.Xml.XmlNode)

            If iNode.HasChildNodes Then
                Dim lChildNodeList As System.Xml.XmlNodeList
                Dim lTempChildNode As System.Xml.XmlNode
                lChildNodeList = iNode.ChildNodes

                For Each lTempChildNode In lChildNodeList
                    ' Handle Command Sequences nodes
                    ' ----------------------------------
                    Dim lNodeName As String
                    Dim l_IndexOfCOMMAND As Integer
                    lNodeName = lTempChildNode.Name  'the name is defined by prefix/namespace.mapping + ":" + name
                    l_IndexOfCOMMAND = lNodeName.IndexOf("bi:command")
                    If l_IndexOfCOMMAND = -1 Then
                        l_IndexOfCOMMAND = lNodeName.ToUpper.IndexOf("BI:COMMAND")
                    End If

                    If l_IndexOfCOMMAND <> -1 Then

                        ' look child nodes for sub commands
                        ' -----------------------------------------------------------
                        If lTempChildNode.HasChildNodes Then
                            Dim lSUBchildNodeList As System.Xml.XmlNodeList
                            Dim lSUBchildcommandELEM As System.Xml.XmlElement
                            Dim lSUBchildNODE As System.Xml.XmlNode
                            Dim lEnclosingBI_COMMANDElement As Xml.XmlElement = Nothing
                            Dim lParamName As String
                            Dim lParamValue As String
                            Dim l_NextBI_COMMANDELEMENT As System.Xml.XmlElement

                            lSUBchildNodeList = lTempChildNode.ChildNodes
                            Dim lFlagNewParent As Boolean = False
                            For Each lSUBchildNODE In lSUBchildNodeList
                                If TypeOf lSUBchildNODE Is System.Xml.XmlElement Then
                                    ' 1. First move and indent all Parameters of current sub command to the command parent of the current command
                                    '-------------------------------------------------------------------------------------------------------------
                                    l_NextBI_COMMANDELEMENT = CType(lSUBchildNODE, System.Xml.XmlElement)
                                    ' Once a new command exists, every following element child of
                                    ' the current command is queued to be appended to it.
                                    If lFlagNewParent Then
                                        Appl.Log.Trace.Assert(Not lEnclosingBI_COMMANDElement Is Nothing, "No information provided")
                                        ' mark "nextsibling="" to append at the end of list
                                        markElementForMove(l_NextBI_COMMANDELEMENT, lEnclosingBI_COMMANDElement, Nothing)

                                    Else
                                        ' 2. If current command has a sub command, create a new command node and move all other command
                                        '    Parameters of the current command to the new command!
                                        '------------------------------------------------------------------------------------------------
                                        lSUBchildcommandELEM = CType(lSUBchildNODE, System.Xml.XmlElement)
                                        lParamName = Nothing
                                        If lSUBchildcommandELEM.HasAttribute("name") Then
                                            lParamName = lSUBchildcommandELEM.GetAttribute("name")
                                        ElseIf lSUBchildcommandELEM.HasAttribute("NAME") Then
                                            lParamName = lSUBchildcommandELEM.GetAttribute("NAME")
                                        End If

                                        If Not lParamName Is Nothing AndAlso Not lParamName Is String.Empty Then
                                            ' Parameter marking in the script begin with CMD_000001 .. etc. – if you wonder why: these were only marks for the conversion scripts
                                            ' use special regularexpression
                                            ' ----------
                                            Dim lRegEx As New Text.RegularExpressions.Regex("(?i)cmd_([\d]+)")
                                            ' The pattern is not anchored, so any name that
                                            ' contains cmd_ followed by a digit qualifies.
                                            ' Example: CMD_000001 and xcmd_7 both match, cmd_x
                                            ' does not.
                                            If lRegEx.Match(lParamName, 0).Success Then
                                                Appl.Log.Debug.Assert(Not lFlagNewParent, "No information provided", "")

                                                ' create a new command with command name as string if given
                                                ' if no commandstring given set no type (empty command!)
                                                lEnclosingBI_COMMANDElement = iNode.OwnerDocument.CreateElement("bi", "command", "http://xml.sap.com/2005/01/bi/wad/bisp")
                                                If lSUBchildcommandELEM.HasAttribute("value") Then
                                                    lParamValue = lSUBchildcommandELEM.GetAttribute("value")
                                                ElseIf lSUBchildcommandELEM.HasAttribute("VALUE") Then
                                                    lParamValue = lSUBchildcommandELEM.GetAttribute("VALUE")
                                                End If
                                                If Not lParamValue Is Nothing AndAlso Not lParamValue Is String.Empty Then

                                                    ' Values containing &, ;, a blank or * are split
                                                    ' into params and the type comes from a CMD part; a
                                                    ' plain value such as LDOC is used as the type as it
                                                    ' stands, without a change of case.
                                                    If CheckSplitNecessary(lParamValue) Then
                                                        '     2. If it contains commands call a method to determine the correct command type (string)
                                                        '-----------------------------------------------------------------------------------------------
                                                        lParamValue = SplitCommandSequenceStringsIntoParameters(lEnclosingBI_COMMANDElement, lParamValue)
                                                    End If

                                                    'Use the calculated string to determine the correct type of the new command
                                                    '--------------------------------------------------------------------------
                                                    If Not lParamValue Is Nothing AndAlso Not lParamValue Is String.Empty Then
                                                        lEnclosingBI_COMMANDElement.SetAttribute("type", lParamValue)
                                                    End If

                                                End If

                                                '      3. Move current command sub element. as conditions
                                                '------------------------------------------------------
                                                ' mark it to delete it later as we aggregated
                                                ' the conditions and operations in new commands
                                                iNode.InsertAfter(lEnclosingBI_COMMANDElement, lTempChildNode)   'insert new command parent underneath current command, 
                                                ' The new command is already in place after the
                                                ' current one; the cmd_N param is marked for removal
                                                ' because its content now lives in the new command.
                                                markElementForDeletion(lSUBchildcommandELEM, lTempChildNode)  'eleminate empty condition node
                                                lFlagNewParent = True
                                            End If
                                        End If
                                    End If
                                End If
                            Next

                            ' Deletions run before moves; deleteMarkedElements asserts that each
                            ' element still has the parent recorded when it was marked, and the
                            ' cmd_N params are never among the moved ones.
                            deleteMarkedElements()
                            moveMarkedElements()

                        End If
                    End If

                    'recurse over childs and all nodes to do the same for all commands
                    '-----------------------------------------------------------------
                    ResolveCommandSequences(lTempChildNode)
                Next

            End If

            'recursion didn't catch all nodes because they have a sibling?
            '------------------------------------------------------------
            If Not iNode.NextSibling Is Nothing Then
                ResolveCommandSequences(iNode.NextSibling)
            End If

        End Sub

        ''' <summary>
        ''' Returns True when the value contains '&amp;', ';', a blank or '*'. Example: LDOC gives
        ''' False, cmd=LDOC&amp;X=1 gives True.
        ''' </summary>
        Private Function CheckSplitNecessary(ByVal iToCheck As String) As Boolean
            Dim lDelimiters() As Char = New Char() {"&"c, ";"c, " "c, "*"c}
            If iToCheck.ToUpper.IndexOfAny(lDelimiters) >= 0 Then
                Return True
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' Splits only on '&amp;', so parts joined by ';', blanks or '*' stay inside one parameter.
        ''' Example: "X=1&amp;Y&amp;Z=a=b" gives X=1, Y="" and Z="". A part with no '=', or with
        ''' more than one, keeps only the text before the first '=' as its name and gets an empty
        ''' value. Returns the value of a CMD part in upper case, the command's type, or Nothing.
        ''' </summary>
        Private Function SplitCommandSequenceStringsIntoParameters(ByRef iParentXmlElement As System.Xml.XmlElement, ByVal iContentToSplit As String) As String
            Dim lResultingParentString As String

            '1. Split the text on & and check the validity of the commands and its parameter
            '--------------------------------------------------------------------------------
            Dim lCurrentString As String
            Dim lSplitArr() As String
            lCurrentString = iContentToSplit
            lSplitArr = lCurrentString.Split(New Char() {"&"c})

            Dim lParamToSplit As String
            Dim lParamName As String
            Dim lParamValue As String
            For Each lParamToSplit In lSplitArr
                lParamName = Nothing
                lParamValue = Nothing

                'Split String into names and values when possible
                '------------------------------------------------
                ' might be param with value or without!
                ' ------------------------------------------
                Dim lValueSplit() As String
                lValueSplit = lParamToSplit.Split(New Char() {"="c})
                Select Case lValueSplit.Length
                    Case 2
                        lParamName = lValueSplit(0)
                        lParamValue = lValueSplit(1)
                    Case Else
                        lParamName = lValueSplit(0)
                        lParamValue = ""
                End Select
                ' The last CMD part wins; a bare cmd part without '=' yields an empty string as
                ' the type.
                If lParamName.ToUpper.Equals("CMD") Then lResultingParentString = lParamValue.ToUpper

                ' Parts with an empty name, as from a leading or doubled '&', produce no param.
                If Not lParamName Is Nothing AndAlso Not lParamName.Equals(String.Empty) AndAlso Not lParamValue Is Nothing Then
                    Dim lNewBI_PARAMElement As System.Xml.XmlElement
                    lNewBI_PARAMElement = iParentXmlElement.OwnerDocument.CreateElement("bi", "param", "http://xml.sap.com/2005/01/bi/wad/bisp")
                    lNewBI_PARAMElement.SetAttribute("name", lParamName)
                    lNewBI_PARAMElement.SetAttribute("value", lParamValue)
                    iParentXmlElement.AppendChild(lNewBI_PARAMElement)
                End If
                lCurrentString = String.Empty
            Next

            Return lResultingParentString
        End Function
#End Region

#Region "SAPBWTextInTextNodes"

        ''' <summary>
        ''' unpacks SAP_BW_TEXT found in the text nodes below the given node.
        ''' </summary>
        ''' <param name="iel">node to start from</param>
        ''' <param name="iAlsoSiblings">also handle the following siblings</param>
        Private Sub SAPBWTextInTextNodes(ByRef iel As System.Xml.XmlNode, Optional ByVal iAlsoSiblings As Boolean = False)
            Appl.Log.Debug.Assert(Not iel Is Nothing, "No information provided", "")
            Dim lXMLText As System.Xml.XmlText
            ' A text node is handled directly and ends the call; its siblings are reached through
            ' the loop of the parent call.
            If iel.NodeType = Xml.XmlNodeType.Text Then
                lXMLText = CType(iel, System.Xml.XmlText)
                ReplaceSAPBWTEXTinXmlTexts(lXMLText)
            Else
                ' go deeper
                ' recurse downwards if element has child nodes
                ' ---------------------------------------------
                If iel.HasChildNodes Then
                    Dim lChildNodesList As System.Xml.XmlNodeList
                    Dim lTEMPNODE As System.Xml.XmlNode
                    lChildNodesList = iel.ChildNodes
                    For Each lTEMPNODE In lChildNodesList
                        If TypeOf lTEMPNODE Is System.Xml.XmlElement Then
                            ' Child calls use the default False, because this loop already covers
                            ' the siblings.
                            SAPBWTextInTextNodes(lTEMPNODE)
                        ElseIf TypeOf lTEMPNODE Is System.Xml.XmlComment Then
                            ' do not delete any comments which may be in the documentes
                            ' do not delete information or do not change ...
                            ' ----------------------------------------------
                        ElseIf TypeOf lTEMPNODE Is System.Xml.XmlText Then
                            SAPBWTextInTextNodes(lTEMPNODE)
                        Else
                            ' Other node kinds, such as CDATA sections or processing instructions,
                            ' are only reported.
                            Appl.Log.Debug.Fail("node in the tree is unknown XML Element?!", "")
                        End If
                    Next
                End If

                ' recurse sidewards if element has siblings and it was told to recurse sidewards
                ' ------------------------------------------------------------------------------
                If iAlsoSiblings AndAlso Not iel.NextSibling Is Nothing Then
                    ' Only calls made with True follow the sibling chain, and they pass True on.
                    If TypeOf iel.NextSibling Is System.Xml.XmlNode Then
                        SAPBWTextInTextNodes(iel.NextSibling, True)
                    Else
                        Appl.Log.Debug.Fail("node in the tree is no XML Element?!", "")
                    End If
                End If

            End If
        End Sub

        ''' <summary>
        ''' replaces SAP_BW_TEXT in the given text node by bi:text elements.
        ''' </summary>
        ''' <param name="iText">text node</param>
        Private Sub ReplaceSAPBWTEXTinXmlTexts(ByVal iText As System.Xml.XmlText)
            ' For each [SAP_BW_TEXT: ... :SAP_BW_TEXT] span in the text, PROGRAM and KEY are read
            ' in either order and a bi:text element is appended to the end of the parent. If at
            ' least one marker was found, the whole text node, including any text around the
            ' markers, is removed. The keywords must be upper case, since the patterns have no
            ' ignore-case option.
            Dim lOriginalContent As String
            lOriginalContent = iText.Value
            Const BWTEXT_START As String = "[SAP_BW_TEXT:"
            Const BWTEXT_END As String = ":SAP_BW_TEXT]"

            Dim lPOS As Integer = 0

            ' so alar it is detetced that we deal with old stuff! -> 
            ' mapp!
            Dim lDEL As Boolean = False

            While (lPOS < lOriginalContent.Length)
                Dim lSAPBWTEXTSTARTATI_PROG As Integer
                Dim lSAPBWTEXTENDATI_KEY As Integer

                ' search for SAP_BW_TEXT
                ' ----------------------
                lSAPBWTEXTSTARTATI_PROG = lOriginalContent.IndexOf(BWTEXT_START, lPOS)
                If lSAPBWTEXTSTARTATI_PROG < 0 Then
                    Exit While
                End If
                lSAPBWTEXTENDATI_KEY = lOriginalContent.IndexOf(BWTEXT_END, lPOS)
                If lSAPBWTEXTENDATI_KEY <= 0 Then
                    Exit While
                End If
                lDEL = True

                ' Searching continues after the end marker, so markers are handled left to right.
                lPOS = lSAPBWTEXTENDATI_KEY + BWTEXT_END.Length

                ' inject bi:script
                ' ------------------

                ' create #SAP_BW_TEXT commands
                ' ----------------------------

                ' get the parameter
                ' ----------------
                Dim lTEMPPARAMLIST As String
                ' The span keeps both markers, which the patterns do not need to skip; DecodeName
                ' turns _xHHHH_ escapes back into characters before matching.
                lTEMPPARAMLIST = lOriginalContent.Substring(lSAPBWTEXTSTARTATI_PROG, lPOS - lSAPBWTEXTSTARTATI_PROG)
                lTEMPPARAMLIST = Xml.XmlConvert.DecodeName(lTEMPPARAMLIST)

                ' do the transformation
                ' ---------------------
                Dim lParamCollection As Text.RegularExpressions.MatchCollection
                Dim lProg As String
                Dim lKey As String

                '[SAP_BW_TEXT:PROGRAM='0PD_DS_VEN_O/M_SELECTIONS_DES_VENTILATIONS' KEY='ROOT']

                '!!!!!!!!!!  not quiet sure but I think there are apostrophs and not quotation marks??!!!!!!!!!!!!
                'this is the last cascade which needs handling
                Dim lParReg As New System.Text.RegularExpressions.Regex("\s*PROGRAM\s*=\s*['""]*([A-Z/a-z0-9_]+)['""]*\s+KEY\s*=\s*['""]*([A-Z/a-z0-9_]+)['""]*")
                ' Values may be wrapped in any number of single or double quotes and consist of
                ' letters, digits, '/' and '_'. Example: PROGRAM='P1' KEY='K1' gives P1 and K1.
                lParamCollection = lParReg.Matches(lTEMPPARAMLIST)


                Dim lFOUNDSTUFF As Boolean = False
                Dim lMatch As System.Text.RegularExpressions.Match

                For Each lMatch In lParamCollection

                    lFOUNDSTUFF = True
                    lProg = lMatch.Groups(1).Value
                    lKey = lMatch.Groups(2).Value


                    injectTextInText(iText, lProg, lKey)

                Next

                ' split in a different case!
                ' -------------------------
                If lFOUNDSTUFF = False Then
                    ' Only if PROGRAM before KEY found nothing is the reverse order tried;
                    ' KEY='K1' PROGRAM='P1' gives the same result.
                    Dim lParReg2 As New System.Text.RegularExpressions.Regex("\s*KEY\s*=\s*['""]*([A-Z/a-z0-9_]+)['""]*\s+PROGRAM\s*=\s*['""]*([A-Z/a-z0-9_]+)['""]*")
                    lParamCollection = lParReg2.Matches(lTEMPPARAMLIST)

                    For Each lMatch In lParamCollection

                        lProg = lMatch.Groups(2).Value
                        lKey = lMatch.Groups(1).Value

                        injectTextInText(iText, lProg, lKey)

                    Next

                End If

            End While

            ' if something was found eleminate bi:script
            ' ------------------------------------------
            If lDEL Then
                iText.ParentNode.RemoveChild(iText)
            End If

        End Sub

        ''' <summary>
        ''' unpacks all SAP_BW_TEXTS embedded in the given XML-Element.
        ''' </summary>
        ''' <param name="iel">XmlElement</param>
        ''' <remarks>
        ''' </remarks>
        Private Sub SAPBWTEXTInAttributes(ByVal iel As System.Xml.XmlElement)

            'for all attributes. check if there is SAP_BW_TEXT in them
            '---------------------------------------------------------
            Dim lttAT As System.Xml.XmlAttribute
            For Each lttAT In iel.Attributes
                SAPBWTEXTInAttribute(lttAT)
            Next

            'for all child elements. check if there is a SAP_BW_TEXT to unpack
            '-----------------------------------------------------------------
            Dim ttel As _
                    System.Xml.XmlNode
            For Each ttel In iel.ChildNodes
                If TypeOf ttel Is System.Xml.XmlElement Then
                    SAPBWTEXTInAttributes(CType(ttel, System.Xml.XmlElement))
                End If
            Next

            'for all sibling elements. check if there is a SAP_BW_TEXT to unpack
            '-------------------------------------------------------------------
            If Not iel.NextSibling Is Nothing Then
                Dim ttnode As System.Xml.XmlNode
                ttnode = iel.NextSibling
                If TypeOf ttnode Is System.Xml.XmlElement Then
                    SAPBWTEXTInAttributes(CType(ttnode, System.Xml.XmlElement))
                End If
            End If

        End Sub

        ''' <summary>
        ''' unpacks a the given xml attribute.
        ''' </summary>
        ''' <param name="iAt">Xml attribute</param>
        ''' <remarks>
        ''' </remarks>
        Private Sub SAPBWTEXTInAttribute(ByVal iAt As System.Xml.XmlAttribute)
            ' Handles two forms. One is SAP_BW_TEXT?PROGRAM=...&KEY=..., where the '&' may appear
            ' as the literal text &AMP;. The other is a whole value of the form [SAP_BW_TEXT: ...
            ' :SAP_BW_TEXT]. Both prefix checks are case-sensitive, while the patterns after them
            ' ignore case.
            Dim lAT As System.Xml.XmlAttribute
            lAT = iAt

            'find [SAP_BW_TEXT?PROGRAM=0SD_ES_MAIN&AMP;KEY=S_0SD__UEBERSCHRIFT_DESFORMULAREPORT_HOMBRI]

            Dim lRegEx As System.Text.RegularExpressions.Regex

            If lAT.Value.StartsWith("SAP_BW_TEXT?") Then
                ' &AMP; is tried first, then a plain '&'. The \b requires the key to end at a word
                ' boundary.
                lRegEx = New System.Text.RegularExpressions.Regex("(?i)SAP_BW_TEXT\?PROGRAM=([A-Z/a-z0-9_]+)&AMP;KEY=([A-Z/a-z0-9_]+)\b")
                Dim lMatch As System.Text.RegularExpressions.Match
                lMatch = lRegEx.Match(lAT.Value)
                Dim lProg As String
                Dim lKey As String

                'change [SAP_BW_TEXT?PROGRAM=0SD_ES_MAIN&AMP;KEY=S_0SD__UEBERSCHRIFT_DESFORMULAREPORT_HOMBRI] to
                '@attribute{name=ttunknown}{value=""}
                '     <bp:command type="ST_GET_TEXT">
                '         <bp:param name="PROGRAM" value="0SD_ES_MAIN"/>
                '            <bp:param name="KEY" value="S_0SD__UEBERSCHRIFT_DESFORMULAREPORT_HOMBRI"/>
                '     </bp:command>
                '/@attribute
                '------------------------------------------------------------------------------------
                If lMatch.Success Then
                    lProg = lMatch.Groups(1).Value
                    lKey = lMatch.Groups(2).Value
                    ' injectText moves the reference into a bi:text element. For a plain attribute
                    ' it sets the value to %DELETE%, which CheckAndMarkForDeleteIfEmpty then picks
                    ' up, while a bi:param value is only emptied and kept. Example:
                    ' SAP_BW_TEXT?PROGRAM=P1&AMP;KEY=K1 gives P1 and K1.
                    injectText(iAt, lProg, lKey)
                    CheckAndMarkForDeleteIfEmpty(iAt)
                Else
                    lRegEx = New System.Text.RegularExpressions.Regex("(?i)SAP_BW_TEXT\?PROGRAM=([A-Z/a-z0-9_]+)&KEY=([A-Z/a-z0-9_]+)\b")
                    lMatch = lRegEx.Match(lAT.Value)
                    If lMatch.Success Then
                        lProg = lMatch.Groups(1).Value
                        lKey = lMatch.Groups(2).Value
                        injectText(iAt, lProg, lKey)
                        CheckAndMarkForDeleteIfEmpty(iAt)
                    End If
                End If

            End If

            '
            'find [SAP_BW_TEXT:PROGRAM='0PD_DS_VEN_O/M_SELECTIONS_DES_VENTILATIONS' KEY='ROOT']

            'changestuff if found     
            '------------------------
            If lAT.Value.StartsWith("[SAP_BW_TEXT:") AndAlso lAT.Value.EndsWith(":SAP_BW_TEXT]") Then
                Dim lProg As String
                Dim lKey As String


                Dim lTEXTCMD As String
                ' Both markers are 13 characters long, so the inner text starts at 13 and is 26
                ' shorter than the value. Example: [SAP_BW_TEXT:PROGRAM=P KEY=K:SAP_BW_TEXT] has
                ' 41 characters and gives the 15 characters PROGRAM=P KEY=K.
                lTEXTCMD = System.Xml.XmlConvert.DecodeName(lAT.Value.Substring(13, lAT.Value.Length - (2 * ":SAP_BW_TEXT]".Length)))
                '[SAP_BW_TEXT:PROGRAM='0PD_DS_VEN_O/M_SELECTIONS_DES_VENTILATIONS' KEY='ROOT']


                lRegEx = New System.Text.RegularExpressions.Regex("(?i)\s*PROGRAM\s*=\s*['""]*([A-Z/a-z0-9_]+)['""]*\s+KEY\s*=\s*['""]*([A-Z/a-z0-9_]+)['""]*")
                Dim lMatch As System.Text.RegularExpressions.Match
                lMatch = lRegEx.Match(lTEXTCMD)
                If lMatch.Success Then
                    lProg = lMatch.Groups(1).Value
                    lKey = lMatch.Groups(2).Value
                    injectText(iAt, lProg, lKey)
                    CheckAndMarkForDeleteIfEmpty(iAt)
                    ' Returning skips the reverse-order attempt.
                    Return

                Else
                    lRegEx = New System.Text.RegularExpressions.Regex("(?i)\s*KEY\s*=\s*['""]*([A-Z/a-z0-9_]+)['""]*\s+PROGRAM\s*=\s*['""]*([A-Z/a-z0-9_]+)['""]*")
                    lMatch = lRegEx.Match(lTEXTCMD)
                    If lMatch.Success Then
                        lProg = lMatch.Groups(2).Value
                        lKey = lMatch.Groups(1).Value
                        injectText(iAt, lProg, lKey)
                        CheckAndMarkForDeleteIfEmpty(iAt)
                    End If
                End If

            End If
        End Sub

        ''' <summary>
        ''' appends a bi:text element to the parent of the given text node.
        ''' </summary>
        ''' <param name="iTextNode"></param>
        ''' <param name="iProg"></param>
        ''' <param name="iKey"></param>
        ''' <remarks>Attrszu<p>#SAP_BW_TEXT"PROGRAM=""<iProg>"";KEY=""<iKey>"""</p></remarks>
        Private Sub injectTextInText(ByVal iTextNode As System.Xml.XmlText, ByVal iProg As String, ByVal iKey As String)

            Appl.Log.Trace.Assert(Not iTextNode Is Nothing, "No information provided")
            Appl.Log.Trace.Assert(Not iTextNode.ParentNode Is Nothing, "No information provided")
            Dim lParentNode As System.Xml.XmlNode
            Dim lNewTextElement As System.Xml.XmlElement
            lParentNode = iTextNode.ParentNode
            lNewTextElement = lParentNode.OwnerDocument.CreateElement("bi", "text", "http://xml.sap.com/2005/01/bi/wad/bisp")
            lNewTextElement.SetAttribute("program", iProg)
            lNewTextElement.SetAttribute("key", iKey)
            ' InsertBefore with no reference node appends, so several markers in one text give
            ' bi:text elements in marker order after all existing children of the parent.
            lParentNode.InsertBefore(lNewTextElement, Nothing)

        End Sub

        ''' <summary>
        ''' Changes the given attribute to "@attribute{<i>Name</i>}{""}" and creates a subtree
        ''' looking like this:
        ''' </summary>
        ''' <param name="iAT"></param>
        ''' <param name="iProg">Name of Program for reference of Key</param>
        ''' <param name="iKey">Key</param>
        ''' <remarks>
        '''<xml>
        ''' <p>   &lt;bp:text program="ide" key="yourkey"/&gt;  </p>
        ''' </xml>
        ''' </remarks>
        Private Sub injectText(ByVal iAT As System.Xml.XmlAttribute, ByVal iProg As String, ByVal iKey As String)
            Dim lNewAtElement As System.Xml.XmlElement
            ' A value attribute of a bi:param gets the bi:text directly as a child of the param,
            ' with the value emptied. Any other attribute becomes a bi:attribute child named after
            ' it and placed first, and its value is set to %DELETE% so it is removed later.
            ' Example: title="[SAP_BW_TEXT:PROGRAM=P KEY=K:SAP_BW_TEXT]" on a div gives a first
            ' child bi:attribute name="title" holding bi:text program="P" key="K".
            If iAT.Name = "value" AndAlso iAT.OwnerElement.LocalName = "param" AndAlso iAT.OwnerElement.NamespaceURI = "http://xml.sap.com/2005/01/bi/wad/bisp" Then
                lNewAtElement = iAT.OwnerElement
                iAT.Value = ""
            Else
                lNewAtElement = iAT.OwnerElement.OwnerDocument.CreateElement("bi", "attribute", "http://xml.sap.com/2005/01/bi/wad/bisp")
                iAT.OwnerElement.InsertBefore(lNewAtElement, iAT.OwnerElement.FirstChild)
                iAT.Value = "%DELETE%"

                lNewAtElement.SetAttribute("name", iAT.Name)
            End If

            Dim lNewTextElement As System.Xml.XmlElement
            lNewTextElement = lNewAtElement.OwnerDocument.CreateElement("bi", "text", "http://xml.sap.com/2005/01/bi/wad/bisp")
            lNewAtElement.InsertBefore(lNewTextElement, Nothing)

            lNewTextElement.SetAttribute("program", iProg)
            lNewTextElement.SetAttribute("key", iKey)

        End Sub

#End Region

#Region "SAP_BW_URL"

        ''' <summary>
        ''' aplies SAP_BW_URL unfolding to xml attributes
        ''' </summary>
        ''' <param name="iel"></param>
        ''' <remarks>
        ''' </remarks>
        Private Sub SAP_BW_URLInAttributes(ByVal iel As System.Xml.XmlElement)
            Dim ttAT As System.Xml.XmlAttribute
            For Each ttAT In iel.Attributes
                SAP_BW_URLInAttribute(ttAT)
            Next
            Dim ttel As _
                    System.Xml.XmlNode
            For Each ttel In iel.ChildNodes
                If TypeOf ttel Is System.Xml.XmlElement Then
                    SAP_BW_URLInAttributes(CType(ttel, System.Xml.XmlElement))
                End If
            Next
            ' Deleting after both loops means an href marked in this element is removed only once
            ' its attribute collection has been enumerated; the shared list is emptied at every
            ' level.
            DeleteMarkedAttributes()
        End Sub



        ''' <summary>
        ''' replaces [SAP_BW_URL: ... :SAP_BW_URL] in attributes values by
        ''' bi commands and additional bi:attribute name={name of parent} and
        ''' value="!SUBSTITUTED!"
        ''' </summary>
        ''' <param name="iAT"></param>
        ''' <remarks>
        ''' </remarks>
        Private Sub SAP_BW_URLInAttribute(ByVal iAT As System.Xml.XmlAttribute)
            Dim lAT As System.Xml.XmlAttribute
            lAT = iAT

            ' The value only has to contain both markers; lfull records whether they enclose the
            ' whole value. Example: x [SAP_BW_URL:a=1:SAP_BW_URL] gives start 14 and length 3, so
            ' the URL is a=1, and lfull is False because the value does not start with the marker.
            If lAT.Value.IndexOf("[SAP_BW_URL:") >= 0 AndAlso lAT.Value.IndexOf(":SAP_BW_URL]") > 0 Then
                Dim lfull As Boolean
                lfull = False
                If lAT.Value.StartsWith("[SAP_BW_URL:") AndAlso lAT.Value.EndsWith(":SAP_BW_URL]") Then
                    lfull = True
                End If
                Dim lURL As String
                Dim lstartPos As Integer = lAT.Value.IndexOf("[SAP_BW_URL:") + "[SAP_BW_URL:".Length
                Dim lLength As Integer = lAT.Value.IndexOf(":SAP_BW_URL]") - lstartPos

                lURL = System.Xml.XmlConvert.DecodeName(lAT.Value.Substring(lstartPos, lLength))

                Dim lAtEndReached As Boolean = False
                Dim lArgList As New ArrayList
                Dim lArgName As String
                Dim lArgValue As String
                Dim lpos As Integer = 0
                ' Name/value pairs are read until GetNameValue fails or the URL is used up; each
                ' pair is stored as a two-element string array.
                While Not lAtEndReached AndAlso lpos < lURL.Length
                    If Not GetNameValue(lURL, lpos, lAtEndReached, lArgName, lArgValue) Then
                        lAtEndReached = True
                    End If
                    If Not lAtEndReached Then
                        If lArgValue.Trim(New Char() {"'"c}) Is String.Empty Then
                            lArgValue = lArgValue.Trim(New Char() {"'"c})
                        End If
                        lArgList.Add(New String() {lArgName, lArgValue})
                    End If
                End While

                ' For a full value the attribute now reads !SUBSTITUTED!. An href in that state is
                ' marked and removed when SAP_BW_URLInAttributes finishes the element, so only the
                ' bi:attribute with its command remains; other attributes keep !SUBSTITUTED!.
                injectCommand(lAT, lArgList, lfull)

                If lAT.Name = "href" AndAlso lAT.Value = "!SUBSTITUTED!" AndAlso TypeOf lAT.OwnerElement Is System.Xml.XmlElement Then
                    MarkAttributeForDeletion(lAT)
                End If

                If lAT.Name.ToUpper = "HREF" AndAlso lAT.Value.ToUpper = "!SUBSTITUTED!" AndAlso TypeOf lAT.OwnerElement Is System.Xml.XmlElement Then
                    MarkAttributeForDeletion(lAT)
                End If

            End If
        End Sub

        ''' <summary>
        ''' finds any next name=value or name="value" or name='value' pair in given string starting from
        ''' ipos.
        ''' </summary>
        ''' <param name="iString">string to parse</param>
        ''' <param name="iPos">pos for next csearch to be started at</param>
        ''' <param name="iAbort">abort flag</param>
        ''' <param name="lname">found name of attr value pair</param>
        ''' <param name="lvalue">found value of attr value pair</param>
        ''' <returns>
        ''' </returns>
        ''' <remarks>
        ''' </remarks>
        Private Function GetNameValue(ByVal iString As String, ByRef iPos As Integer, ByRef iAbort As Boolean, ByRef lname As String, ByRef lvalue As String) As Boolean
            lname = ""
            lvalue = ""
            ' Patterns are tried in this order from iPos: name="value", name='value', then
            ' name=value up to the next blank. Quoted values must not be empty, so name="" falls
            ' through to the unquoted pattern and keeps the two quote characters as its value.
            ' Example: cmd=LDOC X='a b' gives cmd=LDOC, then X=a b, with iPos moved past each
            ' match.
            Dim lRegEx As New System.Text.RegularExpressions.Regex("^\s*([A-Za-z_0-9]+)\s*=\s*""([^""]+)""")
            Dim lmatch As System.Text.RegularExpressions.Match
            lmatch = lRegEx.Match(iString.Substring(iPos))
            If lmatch.Success Then
                lname = lmatch.Groups(1).Value
                lvalue = lmatch.Groups(2).Value
                iPos = iPos + lmatch.Length
                Return True
            End If
            lRegEx = New System.Text.RegularExpressions.Regex("^\s*([A-Za-z_0-9]+)\s*=\s*'([^']+)'")
            lmatch = lRegEx.Match(iString.Substring(iPos))
            If lmatch.Success Then
                lname = lmatch.Groups(1).Value
                lvalue = lmatch.Groups(2).Value
                iPos = iPos + lmatch.Length
                Return True
            End If
            lRegEx = New System.Text.RegularExpressions.Regex("^\s*([A-Za-z_0-9]+)\s*=\s*(\S+)")
            lmatch = lRegEx.Match(iString.Substring(iPos))
            If lmatch.Success Then
                lname = lmatch.Groups(1).Value
                lvalue = lmatch.Groups(2).Value
                iPos = iPos + lmatch.Length
                Return True
            End If

            lRegEx = New System.Text.RegularExpressions.Regex("^\s*([A-Za-z_0-9]+)\s*=\s*(\S+)=$")
            lmatch = lRegEx.Match(iString.Substring(iPos))
            If lmatch.Success Then
                lname = lmatch.Groups(1).Value
                lvalue = ""
                iPos = iPos + lmatch.Groups(2).Index
                Return True
            End If
            ' When no pattern fits, as with a bare word without '=', the caller stops reading
            ' pairs.
            Return False
        End Function

        ''' <summary>
        ''' Changes the given attribute to "@attribute{<i>Name</i>}{""}" and creates a subtree
        ''' looking like this:
        ''' </summary>
        ''' <param name="iAT">Attribute to substitute</param>
        ''' <param name="iArgList"></param>
        ''' <remarks>
        ''' <xml>
        '''<p>      &lt;bp:command type="ST_GO_TO_URL"&gt;  </p>
        '''<p>          &lt;bp:param name="..." value="..."/&gt; </p>
        '''<p>          &lt;bp:param name="..." value="..."/&gt; </p>
        ''' <p>     &lt;/bp:command&gt; </p>
        ''' <p>     &lt;bp:attribute name="href"&gt; !SUBSTITUTED! &lt;/bp:attribute&gt; </p>
        ''' </xml>
        ''' </remarks>
        Private Sub injectCommand(ByVal iAT As System.Xml.XmlAttribute, ByVal iArgList As ArrayList, ByVal iFull As Boolean)
            Dim lNewAtElement As System.Xml.XmlElement
            lNewAtElement = iAT.OwnerElement.OwnerDocument.CreateElement("bi", "attribute", "http://xml.sap.com/2005/01/bi/wad/bisp")
            iAT.OwnerElement.InsertBefore(lNewAtElement, iAT.OwnerElement.FirstChild)
            Dim lMComment As System.Xml.XmlNode
            ' For a partial value the attribute is kept unchanged, and a MANUALWORK comment
            ' quoting it is placed first, ahead of the bi:attribute just inserted.
            If Not iFull Then
                lMComment = iAT.OwnerElement.OwnerDocument.CreateComment(" MANUALWORK: Created for Attribute: which looks like a comment:  " + iAT.Name + "=""" + iAT.Value + """")
                iAT.OwnerElement.InsertBefore(lMComment, iAT.OwnerElement.FirstChild)
            Else
                iAT.Value = "!SUBSTITUTED!"
            End If

            lNewAtElement.SetAttribute("name", iAT.Name)
            Dim lNewCommandElement As System.Xml.XmlElement
            lNewCommandElement = lNewAtElement.OwnerDocument.CreateElement("bi", "command", "http://xml.sap.com/2005/01/bi/wad/bisp")
            lNewAtElement.InsertBefore(lNewCommandElement, Nothing)
            ' Each pair with a non-empty name becomes a param with the name in upper case; a cmd
            ' pair with a value also sets the command type in upper case, the last one winning.
            ' Example: cmd=ldoc gives a command of type LDOC with the param CMD=ldoc.
            For Each al As String() In iArgList
                If Not al(0) = String.Empty Then
                    If al(0).ToLower() = "cmd" AndAlso al(1) <> String.Empty Then
                        lNewCommandElement.SetAttribute("type", al(1).ToUpper)
                    End If
                    Dim lNewParamElement As System.Xml.XmlElement
                    lNewParamElement = lNewAtElement.OwnerDocument.CreateElement("bi", "param", "http://xml.sap.com/2005/01/bi/wad/bisp")
                    lNewCommandElement.AppendChild(lNewParamElement)
                    lNewParamElement.SetAttribute("name", al(0).ToUpper)
                    If Not al(1) = String.Empty Then
                        lNewParamElement.SetAttribute("value", al(1))
                    Else
                        lNewParamElement.SetAttribute("value", "")
                    End If
                End If
            Next
        End Sub

#End Region

#Region "scripts"
        ''' <summary>
        ''' Recurses through all nodes in the tree and for <p>
        ''' all script nodes [SAP_BW_URL]
        ''' <p> for all href = script
        ''' <p> for all instances of
        ''' [SAP_BW_URL: ... :SAP_BW_URL] inserts new script node
        ''' which sets frames and substitutes the SAP_BW_URL command
        ''' </p>
        ''' </p>
        ''' </summary>
        ''' <param name="iel">Node to start from</param>
        ''' <param name="iInjectList">List of elements to be inserted before the given element.
        ''' First argument is the ToInsert, second argument ist the InsertBefore</param>
        ''' <remarks>
        ''' </remarks>
        Private Sub SAP_BW_URLInScripts(ByVal iel As System.Xml.XmlElement, ByVal iInjectList As ArrayList)
            Dim lDone As Boolean = False
            Dim lInjectList As ArrayList
            ' Only the outermost call, which receives no list, creates the inject list and inserts
            ' its entries at the end. Recursive calls add to the same list, so no element is
            ' placed next to a script while the tree above it is still being walked.
            If iInjectList Is Nothing Then
                lInjectList = New ArrayList
                lDone = True
            Else
                lInjectList = iInjectList
            End If

            ' Only script elements in the HTML namespace URI used here are examined; a script
            ' element in any other namespace is skipped.
            If iel.NamespaceURI = "http://www.w3.org/TR/REC-html40" And _
                    iel.LocalName = "script" Then
                SAP_BW_URLInScript(iel, lInjectList)
            End If

            Dim ttel As System.Xml.XmlNode
            For Each ttel In iel.ChildNodes
                If TypeOf ttel Is System.Xml.XmlElement Then
                    SAP_BW_URLInScripts(CType(ttel, System.Xml.XmlElement), lInjectList)
                End If
            Next
            If lDone Then
                InsertArrayList(iel, lInjectList)
            End If
        End Sub

        ''' <summary>
        ''' Unpacks SAP_BW_URL in a script Element
        ''' </summary>
        ''' <param name="iel"></param>
        ''' <param name="iInjectList">List of elements to be inserted before the given element.
        ''' First argument is the ToInsert, second argument ist the InsertBefore</param>
        ''' <remarks>
        ''' </remarks>
        Private Sub SAP_BW_URLInScript(ByVal iel As System.Xml.XmlElement, ByVal iInjectList As ArrayList)

            'find [SAP_BW_URL: ''bi_command=chart...:SAP_BW_URL]

            Dim lfull As Boolean
            Dim lURL As String
            Dim lPosofSTART As Integer = -1
            Dim lPosofEnd As Integer = -1


            Dim lScript As String
            lScript = iel.InnerText
            Dim lClone As String
            lClone = lScript

            Dim lCurrentPOS As Integer = 0

            While lCurrentPOS >= 0 AndAlso lCurrentPOS < lScript.Length AndAlso lScript.IndexOf("[SAP_BW_URL:", lCurrentPOS) >= 0 _
                    AndAlso lScript.IndexOf(":SAP_BW_URL]", lCurrentPOS) > 0

                lPosofSTART = lScript.IndexOf("[SAP_BW_URL:", lCurrentPOS)
                lPosofEnd = lScript.IndexOf(":SAP_BW_URL]", lCurrentPOS)

                ' A marker pair is used only when the opening marker directly follows a double
                ' quote and the closing marker is directly followed by one, as in a string
                ' literal; any other pair is skipped past its end marker.
                If Not (lScript.Substring(lPosofSTART - 1).StartsWith("""" + "[SAP_BW_URL:") AndAlso lScript.Substring(lPosofEnd).StartsWith(":SAP_BW_URL]" + """")) Then
                    lCurrentPOS = lPosofEnd + ":SAP_BW_URL]".Length
                    Continue While
                End If

                ' lfull is always False here, so collectCommand adds a MANUALWORK comment for
                ' every marker.
                lfull = False
                Dim lstartPos As Integer = lPosofSTART + "[SAP_BW_URL:".Length
                Dim lLength As Integer = lPosofEnd - lstartPos

                lURL = System.Xml.XmlConvert.DecodeName(lScript.Substring(lstartPos, lLength))

                Dim lBWURL As String
                lBWURL = MakeNewJSVarName("BWURL")

                Dim lAtEndReached As Boolean = False
                Dim lArgList As New ArrayList
                Dim lArgName As String
                Dim lArgValue As String
                Dim lpos As Integer = 0
                While Not lAtEndReached AndAlso lpos < lURL.Length
                    If Not GetNameValue(lURL, lpos, lAtEndReached, lArgName, lArgValue) Then
                        lAtEndReached = True
                    End If
                    If Not lAtEndReached Then
                        lArgList.Add(New String() {lArgName, lArgValue})
                    End If
                End While

                ' The removal covers the opening quote through the closing quote: its length end -
                ' start + 14 reaches from start - 1 to end + 12. Example: in
                ' x="[SAP_BW_URL:cmd=A:SAP_BW_URL]"; start is 3 and end is 20, so 31 characters
                ' from 2 are removed, and the script reads x= followed by the variable name and ;.
                lScript = lScript.Remove(lPosofSTART - 1, lPosofEnd + "[SAP_BW_URL:".Length + 1 - lPosofSTART + 1)
                lScript = lScript.Insert(lPosofSTART - 1, lBWURL)

                collectCommand(iel, lBWURL, lArgList, iInjectList, lfull)
                ' The next search starts past the inserted name, so the name is not searched
                ' again.
                lCurrentPOS = lPosofSTART + lBWURL.Length

            End While

            ' Setting InnerText replaces every child of the script with one text node, including
            ' the bi:javascriptvariable elements just inserted as first children; those survive
            ' because the inject list still refers to them, and InsertArrayList later places them
            ' before the script.
            If lScript <> lClone Then
                iel.InnerText = lScript
            End If
        End Sub

        '---------------------------------------------------------------------------------------------------------------------------
        ''' <summary>
        ''' Recurses through all nodes in the tree and for <p>
        ''' all script nodes [SAP_BW_TEXT]
        ''' <p> for all instances of
        ''' [SAP_BW_TEXT: ... :SAP_BW_TEXT] inserts new script node
        ''' which substitutes the SAP_BW_TEXT command
        ''' </p>
        ''' </summary>
        ''' <param name="iel">Node to start from</param>
        ''' <param name="iInjectList">List of elements to be inserted before the given element.
        ''' First argument is the ToInsert, second argument ist the InsertBefore</param>
        ''' <remarks>
        ''' </remarks>
        Private Sub SAP_BW_TEXTInScripts(ByVal iel As System.Xml.XmlElement, ByVal iInjectList As ArrayList)
            Dim lDone As Boolean = False
            Dim lInjectList As ArrayList
            ' Same split as in SAP_BW_URLInScripts: only the outermost call inserts the collected
            ' variables, after the full walk.
            If iInjectList Is Nothing Then
                lInjectList = New ArrayList
                lDone = True
            Else
                lInjectList = iInjectList
            End If

            If iel.NamespaceURI = "http://www.w3.org/TR/REC-html40" And _
                    iel.LocalName = "script" Then
                SAP_BW_TEXTInScript(iel, lInjectList)
            End If

            Dim ttel As System.Xml.XmlNode
            For Each ttel In iel.ChildNodes
                If TypeOf ttel Is System.Xml.XmlElement Then
                    SAP_BW_TEXTInScripts(CType(ttel, System.Xml.XmlElement), lInjectList)
                End If
            Next
            If lDone Then
                InsertArrayList(iel, lInjectList)
            End If
        End Sub

        ''' <summary>
        ''' Unpacks SAP_BW_TEXT in a script Element
        ''' </summary>
        ''' <param name="iel"></param>
        ''' <param name="iInjectList">List of elements to be inserted before the given element.
        ''' First argument is the ToInsert, second argument ist the InsertBefore</param>
        ''' <remarks>
        ''' </remarks>
        Private Sub SAP_BW_TEXTInScript(ByVal iel As System.Xml.XmlElement, ByVal iInjectList As ArrayList)
            Dim lTEXTCMD As String 'SAP_BW_TEXT text string

            Dim lPosofSTART As Integer = -1
            Dim lPosofEnd As Integer = -1


            Dim lScript As String
            lScript = iel.InnerText
            Dim lClone As String
            lClone = lScript

            Dim lCurrentPOS As Integer = 0

            While lCurrentPOS >= 0 AndAlso lCurrentPOS < lScript.Length AndAlso lScript.IndexOf("[SAP_BW_TEXT:", lCurrentPOS) >= 0 _
                    AndAlso lScript.IndexOf(":SAP_BW_TEXT]", lCurrentPOS) > 0

                lPosofSTART = lScript.IndexOf("[SAP_BW_TEXT:", lCurrentPOS)
                lPosofEnd = lScript.IndexOf(":SAP_BW_TEXT]", lCurrentPOS)

                ' As for URL markers, only double-quoted TEXT markers are replaced; any other pair
                ' is skipped past its end marker.
                If Not (lScript.Substring(lPosofSTART - 1).StartsWith("""" + "[SAP_BW_TEXT:") AndAlso lScript.Substring(lPosofEnd).StartsWith(":SAP_BW_TEXT]" + """")) Then
                    lCurrentPOS = lPosofEnd + ":SAP_BW_TEXT]".Length
                    Continue While
                End If


                'the start of the URL is in the actual iValue
                Dim lstartPos As Integer = lPosofSTART + "[SAP_BW_TEXT:".Length
                Dim lLength As Integer = lPosofEnd - lstartPos

                lTEXTCMD = System.Xml.XmlConvert.DecodeName(lScript.Substring(lstartPos, lLength))
                '[SAP_BW_TEXT:PROGRAM"='0PD_DS_VEN_O/M_SELECTIONS_DES_VENTILATIONS' KEY='ROOT']


                Dim lBWTEXT As String

                ' There is no ignore-case option, so PROGRAM and KEY must be upper case; a marker
                ' whose content fits neither order stays in the script.
                Dim lRegEx As New System.Text.RegularExpressions.Regex("\s*PROGRAM\s*=\s*['""]*([A-Z/a-z0-9_]+)['""]*\s+KEY\s*=\s*['""]*([A-Z/a-z0-9_]+)['""]*")
                Dim lMatch As System.Text.RegularExpressions.Match
                lMatch = lRegEx.Match(lTEXTCMD)
                Dim lProg As String
                Dim lKey As String
                If lMatch.Success Then
                    lProg = lMatch.Groups(1).Value
                    lKey = lMatch.Groups(2).Value
                Else
                    lRegEx = New System.Text.RegularExpressions.Regex("\s*KEY\s*=\s*['""]*([A-Z/a-z0-9_]+)['""]*\s+PROGRAM\s*=\s*['""]*([A-Z/a-z0-9_]+)['""]*")
                    lMatch = lRegEx.Match(lTEXTCMD)
                    If lMatch.Success Then
                        lProg = lMatch.Groups(2).Value
                        lKey = lMatch.Groups(1).Value
                    Else
                        lCurrentPOS = lPosofEnd + ":SAP_BW_TEXT]".Length
                        Continue While
                    End If

                End If

                lBWTEXT = MakeNewJSVarName("BWTEXT")

                collectText(iel, lBWTEXT, iInjectList, lProg, lKey)
                ' Both markers are 13 characters, so the removed length end - start + 15 reaches
                ' from the opening quote at start - 1 to the closing quote at end + 13.
                lScript = lScript.Remove(lPosofSTART - 1, lPosofEnd + "[SAP_BW_TEXT:".Length + 1 - lPosofSTART + 1)
                lScript = lScript.Insert(lPosofSTART - 1, lBWTEXT)

                lCurrentPOS = lPosofSTART + lBWTEXT.Length

            End While

            ' As in SAP_BW_URLInScript, the inject list keeps the new variables when InnerText
            ' replaces the children.
            If lScript <> lClone Then
                iel.InnerText = lScript
            End If

        End Sub
#End Region

        ''' <summary>
        ''' does nothing at the moment - shall find and replace [SAP_BW_TEXT in text nodes
        ''' </summary>
        ''' <param name="iUnsure">XML node to change</param>
        ''' <returns>
        ''' </returns>
        ''' <remarks>
        ''' </remarks>
        Private Function SAP_BW_TEXTRest(ByVal iUnsure As String) As String


        End Function

#Region "Variables"

        ''' <summary>
        ''' Injects the variable to scrip tag: inserts
        ''' <p>    &lt;bi:javascriptvariable name="iJSVarName"&gt;</p>
        ''' <p>          &lt;bi:text program="iProg" key="iKey"/&gt;</p>
        ''' <p>&lt;/bi:javascriptvariable&gt; </p>
        ''' </summary>
        ''' <param name="iScriptEl">Script element</param>
        ''' <param name="iJSVarName">Variable name</param>
        ''' <param name="cInjectList">List of elements to be inserted before the given element.
        ''' First argument is the ToInsert, second argument ist the InsertBefore</param>
        ''' <param name="iProg">Program to refer to key</param>
        ''' <param name="iKey">Key</param>
        ''' <remarks>
        ''' </remarks>
        Private Sub collectText(ByVal iScriptEl As System.Xml.XmlElement, ByVal iJSVarName As String, ByVal cInjectList As ArrayList, ByVal iProg As String, ByVal iKey As String)
            Dim lNewJSElement As System.Xml.XmlElement
            lNewJSElement = iScriptEl.OwnerDocument.CreateElement("bi", "javascriptvariable", "http://xml.sap.com/2005/01/bi/wad/bisp")
            iScriptEl.InsertBefore(lNewJSElement, iScriptEl.FirstChild)

            lNewJSElement.SetAttribute("name", iJSVarName)

            Dim lNewTextElement As System.Xml.XmlElement
            lNewTextElement = lNewJSElement.OwnerDocument.CreateElement("bi", "text", "http://xml.sap.com/2005/01/bi/wad/bisp")

            lNewTextElement.SetAttribute("program", iProg)
            lNewTextElement.SetAttribute("key", iKey)

            lNewJSElement.InsertBefore(lNewTextElement, Nothing)

            ' The entry pairs the new element with the script it must precede; InsertArrayList
            ' moves it there from inside the script.
            cInjectList.Add(New Object() {lNewJSElement, iScriptEl})
        End Sub

#End Region

#Region "Commands"

        ''' <summary>
        ''' Inserts each collected element before its reference element.
        ''' </summary>
        ''' <param name="iAnyEL"></param>
        ''' <param name="iInjectList"></param>
        ''' <remarks>
        ''' </remarks>
        Private Sub InsertArrayList(ByVal iAnyEL As System.Xml.XmlElement, ByVal iInjectList As ArrayList)
            Dim lBehaviour() As Object
            For Each lBehaviour In iInjectList
                Appl.Log.Debug.Assert(TypeOf lBehaviour(0) Is System.Xml.XmlElement, "No information provided", "")
                Appl.Log.Debug.Assert(TypeOf lBehaviour(1) Is System.Xml.XmlElement, "No information provided", "")
                Dim lel As System.Xml.XmlElement
                Dim lInsertBefore As System.Xml.XmlElement
                lel = CType(lBehaviour(0), System.Xml.XmlElement)
                lInsertBefore = CType(lBehaviour(1), System.Xml.XmlElement)
                ' InsertBefore takes the element from wherever it is and makes it the script's
                ' preceding sibling. Entries are applied in collection order, so several variables
                ' appear in the order their markers were found.
                lInsertBefore.ParentNode.InsertBefore(lel, lInsertBefore)
            Next
        End Sub

        ''' <summary>
        ''' Unpacks the SAP_BW_URL in a given string argument.
        ''' </summary>
        ''' <param name="iScriptEl">Script element</param>
        ''' <param name="iJSVarName">Variable name</param>
        ''' <param name="iArgList">List of Paaremeters</param>
        ''' <param name="cInjectList">List of elements to be inserted before the given element.
        ''' First argument is the ToInsert, second argument ist the InsertBefore</param>
        ''' <param name="iFull">Whole SAP_BW_URL is substitued</param>
        ''' <remarks>
        ''' Inserts new bi:javascriptinfufo immediately before the original script element
        ''' which represents a variable with the given version with a command node like
        ''' <p>    &lt;bi:javascriptvariable name="ITEMNAME"&gt;</p>
        ''' <p>            &lt;bi:command type="CMD"&gt;</p>
        ''' <p>                    &lt;bi:param name="PARAMNAME" value="paramvalue" /&gt; </p>
        ''' <p>                 ...</p>
        ''' <p>            &lt;/bi:command&gt; </p>
        ''' <p> &lt;/bi:javascriptvariable&gt; &lt;br /&gt;</p>
        ''' </remarks>
        Private Sub collectCommand(ByVal iScriptEl As System.Xml.XmlElement, ByVal iJSVarName As String, ByVal iArgList As ArrayList, ByVal cInjectList As ArrayList, ByVal iFull As Boolean)
            Dim lNewJSElement As System.Xml.XmlElement
            lNewJSElement = iScriptEl.OwnerDocument.CreateElement("bi", "javascriptvariable", "http://xml.sap.com/2005/01/bi/wad/bisp")
            iScriptEl.InsertBefore(lNewJSElement, iScriptEl.FirstChild)

            Dim lMComment As System.Xml.XmlNode
            If Not iFull Then
                ' The comment quotes the script's text as it is before any marker in it is
                ' replaced.
                lMComment = iScriptEl.OwnerDocument.CreateComment(" MANUALWORK: Created for Attribute: which looks like a comment:  " + iJSVarName + " (" + iScriptEl.InnerText + ")")
                iScriptEl.InsertBefore(lMComment, iScriptEl.FirstChild)
            End If

            lNewJSElement.SetAttribute("name", iJSVarName)
            Dim lNewCommandElement As System.Xml.XmlElement
            lNewCommandElement = lNewJSElement.OwnerDocument.CreateElement("bi", "command", "http://xml.sap.com/2005/01/bi/wad/bisp")
            lNewJSElement.InsertBefore(lNewCommandElement, Nothing)
            ' Same conversion of pairs as in injectCommand: upper-case param names, and a type
            ' from a cmd pair with a value.
            For Each al As String() In iArgList
                If Not al(0) = String.Empty Then
                    If al(0).ToLower() = "cmd" AndAlso al(1) <> String.Empty Then
                        lNewCommandElement.SetAttribute("type", al(1).ToUpper)
                    End If
                    Dim lNewParamElement As System.Xml.XmlElement
                    lNewParamElement = lNewJSElement.OwnerDocument.CreateElement("bi", "param", "http://xml.sap.com/2005/01/bi/wad/bisp")
                    lNewCommandElement.AppendChild(lNewParamElement)
                    lNewParamElement.SetAttribute("name", al(0).ToUpper)
                    If Not al(1) = String.Empty Then
                        lNewParamElement.SetAttribute("value", al(1))
                    Else
                        lNewParamElement.SetAttribute("value", "")
                    End If
                End If
            Next
            cInjectList.Add(New Object() {lNewJSElement, iScriptEl})
        End Sub


        ''' <summary>
        ''' Creates a BisP Javascript var name.
        ''' </summary>
        ''' <param name="iBaseName">Base name of the variable</param>
        ''' <returns>String containing name
        ''' </returns>
        ''' <remarks>
        ''' Contains BISPJSVar followed by iBaseName  and a counter
        ''' </remarks>
        Private Function MakeNewJSVarName(ByVal iBaseName As String) As String
            ' Example: the first call with BWURL returns BISPJSVAR_BWURL_1_ followed by the result
            ' of GetGuid25; the counter keeps names of one step instance distinct even before the
            ' suffix.
            mJSVarCNT += 1
            Return "BISPJSVAR_" + iBaseName + "_" + mJSVarCNT.ToString() + "_" + com.sap.bi.et.common.BExGUID.GetGuid25
        End Function

#End Region

        Private Sub ProcessCmd(ByVal iString As String)
            Dim lmatch As System.Text.RegularExpressions.Match
            lmatch = System.Text.RegularExpressions.Regex.Match(iString, "^[A-Z0-9a-z_]=[^&'""]&amp;[A-Z0-9a-z]+")
            If lmatch.Success Then
                Return
            End If
            lmatch = System.Text.RegularExpressions.Regex.Match(iString, "^[A-Z0-9a-z_]=[^&'""]&[A-Z0-9a-z]+=")
            If lmatch.Success Then
                Return
            End If
        End Sub

        ''' <summary>
        ''' Records one regex replacement as a successful step, with the text before and after it;
        ''' line and column come from the match index applied to lStep, the text after the
        ''' replacement.
        ''' </summary>
        Private Sub RecordEntry(ByVal iCount As Integer, ByVal lPrior As String, ByVal lStep As String, ByVal iMatch As System.Text.RegularExpressions.Match, ByVal iComment As String)
            Dim lLinenum As Integer
            Dim lColNum As Integer
            com.sap.bi.et.common.BExTextServices.Index2LinePos(lStep, iMatch.Index, lLinenum, lColNum)
            Me.RecordStep(Me.oTraceSW, _
                    IWADConversionStep.EnumStepState.OK, _
                    iComment, _
                  iMatch.Index, _
                    lLinenum, _
                    lColNum, _
                    iMatch.Length, _
                    lPrior, _
                    lStep, _
                    iMatch.Value)
        End Sub

        ''' <summary>
        '''    issues regular expression as in regexp but without group feature:         
        ''' 
        ''' </summary>
        ''' <param name="iInput">input string</param>
        ''' <param name="iInpat">input string regexp</param>
        ''' <param name="iRepat">output string regex</param>
        ''' <returns>
        ''' </returns>
        ''' <remarks>
        ''' expression can not contain $2 expressions, but $1 
        ''' expression will be substituted by url decoded content of first group (i.e. by 
        ''' first bracket )in iInput.
        ''' Protocol will be updated
        ''' </remarks>
        Private Function DoRegEx(ByVal iInput As String, ByVal iInpat As String, ByVal iRepat As String) As String
            Dim lRegExpr As System.Text.RegularExpressions.Regex
            lRegExpr = New System.Text.RegularExpressions.Regex(iInpat)
            Dim lLoopCnt As Integer
            Dim lDOLLMatch As System.Text.RegularExpressions.Match
            Dim lWkString As String
            lWkString = iInput
            lLoopCnt = 0

            'Limit iteration steps to avoid deadlock (especially in case of errors)
            '----------------------------------------------------------------------
            While lRegExpr.Matches(lWkString).Count > 0 And lLoopCnt < cEndlesslimit

                lLoopCnt += 1
                ' Each round replaces only the first match, and Regex.Replace expands $1 in iRepat
                ' from that match's first group. A replacement that matches the pattern again
                ' keeps the loop going until cEndlesslimit rounds; every round raises oCount and
                ' is recorded.
                lDOLLMatch = lRegExpr.Match(lWkString, 0)
                oCount += 1
                Dim lPrior As String
                lPrior = lWkString

                'modify content
                '---------------
                lWkString = lRegExpr.Replace(lWkString, iRepat, 1, 0)

                'record step
                '-----------
                RecordEntry(oCount, lPrior, lWkString, lDOLLMatch, "bi:jspattribute & " + lDOLLMatch.Value)
            End While

            Return lWkString
        End Function


        Private Function DoRegExEnc(ByVal iInput As String, ByVal iInpat As String, ByVal iRepat As String) As String
            Dim lRegExpr As System.Text.RegularExpressions.Regex
            lRegExpr = New System.Text.RegularExpressions.Regex(iInpat)
            Dim lLoopCnt As Integer
            Dim lDOLLMatch As System.Text.RegularExpressions.Match
            Dim lWkString As String
            lWkString = iInput
            lLoopCnt = 0

            'Limit iteration steps to avoid deadlock (especially in case of errors)
            '----------------------------------------------------------------------
            While lRegExpr.Matches(lWkString).Count > 0 And lLoopCnt < cEndlesslimit

                lLoopCnt += 1
                lDOLLMatch = lRegExpr.Match(lWkString, 0)
                oCount += 1
                Dim lPrior As String
                lPrior = lWkString

                'modify content
                '---------------
                'wenn match data geben sonst
                'string from iRepat
                If lDOLLMatch.Success Then

                    lWkString = lWkString.Remove(lDOLLMatch.Index, lDOLLMatch.Length)

                    Dim lReplaceString As String

                    lReplaceString = iRepat.Replace("$1", com.sap.bi.et.common.EscapingServices.EncStringUTF7(lDOLLMatch.Groups(1).Value))

                    lWkString = lWkString.Insert(lDOLLMatch.Index, lReplaceString)


                End If

                lWkString = lRegExpr.Replace(lWkString, iRepat, 1, 0)

                'record step
                '-----------
                RecordEntry(oCount, lPrior, lWkString, lDOLLMatch, "bi:jspattribute & " + lDOLLMatch.Value)
            End While

            Return lWkString
        End Function


#Region "deleted Elements Attributes etc"
        ' deleted Elements, Attributes etc
        ' --------------------------------
        Private Sub MarkAttributeForDeletion(ByRef iAttribute As System.Xml.XmlAttribute)
            Appl.Log.Debug.Assert(Not iAttribute Is Nothing, "No information provided", "")

            If lAttributeList Is Nothing Then
                lAttributeList = New ArrayList
            End If
            ' Only recorded here; DeleteMarkedAttributes removes the attribute later, outside any
            ' enumeration of an attribute collection.
            lAttributeList.Add(iAttribute)
        End Sub

        ''' <summary>
        ''' Removes each recorded attribute from its owner by name, in marking order, and empties
        ''' the list.
        ''' </summary>
        Private Sub DeleteMarkedAttributes()
            Dim cnt As Integer
            cnt = lAttributeList.Count

            If cnt = 0 Then
                Return
            End If
            Dim lIndex As Integer
            Dim lAttribute As System.Xml.XmlAttribute
            lIndex = 0
            While lIndex < cnt

                lAttribute = CType(lAttributeList.Item(lIndex), System.Xml.XmlAttribute)
                Dim lOwnerELEM As System.Xml.XmlElement
                lOwnerELEM = lAttribute.OwnerElement
                ' An attribute marked twice, as an href can be by the two checks in
                ' SAP_BW_URLInAttribute, has no owner after its first removal, so the second entry
                ' is skipped.
                If Not lOwnerELEM Is Nothing Then

                    lOwnerELEM.RemoveAttribute(lAttribute.Name)
                End If
                lIndex += 1
            End While
            lAttributeList.Clear()

        End Sub

        ''' <summary>
        ''' Only attributes that injectText set to %DELETE% are marked; bi:param values emptied to
        ''' "" stay.
        ''' </summary>
        Private Sub CheckAndMarkForDeleteIfEmpty(ByRef iAttribute As System.Xml.XmlAttribute)
            Appl.Log.Debug.Assert(Not iAttribute Is Nothing, "No information provided", "")
            'Sub searches for attributes {value="%DELETE%"} -> remove attribute
            '------------------------------------------------------
            If iAttribute.Value = "%DELETE%" Then
                MarkAttributeForDeletion(iAttribute)
            End If
        End Sub


        ''' <summary>
        ''' Queues a move of iElement under iNewParent, after iPredecessingSibling when given,
        ''' otherwise to the end; the sibling must already be a child of the new parent.
        ''' </summary>
        Private Sub markElementForMove( _
            ByRef iElement As System.Xml.XmlElement, _
            ByRef iNewParent As System.Xml.XmlNode, _
            Optional ByRef iPredecessingSibling As System.Xml.XmlNode = Nothing)

            Appl.Log.Debug.Assert(Not iElement Is Nothing, "No information provided", "")
            Appl.Log.Debug.Assert(Not iNewParent Is Nothing, "No information provided", "")

            If Not iPredecessingSibling Is Nothing Then
                Appl.Log.Debug.Assert(iPredecessingSibling.ParentNode Is iNewParent, "No information provided", "")
            End If

            Dim lListOfThree As ArrayList
            If iPredecessingSibling Is Nothing Then
                lListOfThree = New ArrayList(2)
            Else
                lListOfThree = New ArrayList(3)
            End If

            lListOfThree.Add(iElement)
            lListOfThree.Add(iNewParent)
            If Not iPredecessingSibling Is Nothing Then
                lListOfThree.Add(iPredecessingSibling)
            End If
            lAlMarkedElementsForMove.Add(lListOfThree)

        End Sub

        ''' <summary>
        ''' Applies queued moves in the order they were marked and empties the queue; with
        ''' appending, moved params keep their original order.
        ''' </summary>
        Private Sub moveMarkedElements()
            Dim lCnt As Integer
            Dim lListOfThree As ArrayList
            Dim lElem As System.Xml.XmlElement
            Dim lNewParent As System.Xml.XmlNode
            Dim lPredSibling As System.Xml.XmlNode
            If lAlMarkedElementsForMove.Count > 0 Then
                lCnt = 0
                Do While lCnt < lAlMarkedElementsForMove.Count
                    lListOfThree = CType(lAlMarkedElementsForMove(lCnt), ArrayList)
                    lCnt += 1
                    lElem = CType(lListOfThree(0), System.Xml.XmlElement)
                    lNewParent = CType(lListOfThree(1), System.Xml.XmlNode)
                    If lListOfThree.Count > 2 Then
                        lPredSibling = CType(lListOfThree(2), System.Xml.XmlNode)
                    End If

                    If lPredSibling Is Nothing Then
                        lNewParent.AppendChild(lElem)
                    Else
                        lNewParent.InsertAfter(lElem, lPredSibling)
                    End If

                Loop
                lAlMarkedElementsForMove.Clear()

            End If

        End Sub

        ''' <summary>
        ''' Queues iElement for removal from iParent, which must be its current parent; the same
        ''' relation is asserted again when the removal is carried out.
        ''' </summary>
        Private Sub markElementForDeletion(ByRef iElement As System.Xml.XmlElement, ByRef iParent As System.Xml.XmlNode)
            Appl.Log.Debug.Assert(Not iElement Is Nothing, "No information provided", "")
            Appl.Log.Debug.Assert(Not iParent Is Nothing, "No information provided", "")
            Appl.Log.Debug.Assert(TypeOf iElement Is System.Xml.XmlElement, "No information provided", "")
            Appl.Log.Debug.Assert(TypeOf iParent Is System.Xml.XmlNode, "No information provided", "")
            Appl.Log.Debug.Assert(iElement.ParentNode Is iParent, "No information provided", "")

            'create the new listoftwo to use in deleteMarkedElements()
            '---------------------------------------------------------
            Dim lListOfTwo As New ArrayList(2)
            lListOfTwo.Add(iElement)
            lListOfTwo.Add(iParent)
            lAlMarkedElementsForDelete.Add(lListOfTwo)

        End Sub

        ''' <summary>
        ''' Removes queued elements in marking order and empties the queue; the recorded parent must
        ''' still be each element's parent at this point.
        ''' </summary>
        Private Sub deleteMarkedElements()
            If lAlMarkedElementsForDelete.Count > 0 Then
                Dim lElement As System.Xml.XmlElement
                Dim lCnt As Integer
                lCnt = 0
                Do While lCnt < lAlMarkedElementsForDelete.Count
                    Dim lListOfTwo As ArrayList
                    Dim lParentNode As System.Xml.XmlNode
                    lListOfTwo = CType(lAlMarkedElementsForDelete(lCnt), ArrayList)
                    lCnt += 1
                    lElement = CType(lListOfTwo(0), System.Xml.XmlElement)
                    lParentNode = CType(lListOfTwo(1), System.Xml.XmlNode)
                    Appl.Log.Debug.Assert(lParentNode Is lElement.ParentNode, "No information provided", "")
                    lParentNode.RemoveChild(lElement)
                Loop
                lAlMarkedElementsForDelete.Clear()
            End If
        End Sub

        Private Function MarkElementForDeletionIfNotAlreadyMarked(ByRef iElement As System.Xml.XmlElement, ByRef iParent As System.Xml.XmlNode) As Boolean
            For Each lListOfTwo As ArrayList In lAlMarkedElementsForDelete
                Dim lParentNode As System.Xml.XmlNode
                Dim lElem As System.Xml.XmlElement
                lElem = CType(lListOfTwo(0), System.Xml.XmlElement)
                lParentNode = CType(lListOfTwo(1), System.Xml.XmlNode)
                Appl.Log.Debug.Assert(Not lElem Is Nothing, "No information provided", "")
                Appl.Log.Debug.Assert(Not lParentNode Is Nothing, "No information provided", "")
                If lElem Is iElement AndAlso lParentNode Is iParent Then
                    Exit For
                End If
            Next
            markElementForDeletion(iElement, iParent)
            Return True
        End Function

        ''' <summary>
        ''' Shared by all instances, so anchor ids continue across steps and documents handled in
        ''' the same process.
        ''' </summary>
        Private Shared pNextUniqueID As Integer = 1000

        ' get unique Anchorid
        ' -------------------
        Private Function GetUniqueAnchorId() As String
            Dim lANCHORID As Integer
            lANCHORID = pNextUniqueID
            pNextUniqueID = pNextUniqueID + 1

            ' The counter runs from 1000 to 9999 and then starts again at 1000. Example: the call
            ' that returns 9999 resets the counter, so the next call returns 1000.
            If pNextUniqueID = 10000 Then
                pNextUniqueID = 1000
            End If

            Return lANCHORID.ToString
        End Function
#End Region
    End Class

End Namespace
