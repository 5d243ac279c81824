' Migrates a web template's XML as one step of a conversion pipeline. Execute takes the step's
' input text, declares the cc chart namespace and parses it. It enriches chart items with chart
' customizing decoded from the template's blobs, writes library item ids and their real classes
' back into the document, and comments out items and commands that have no type. It then runs five
' XSLT stylesheets in order. The stylesheets come from the shared sMIGXSLT cache, built once per
' process from the server or, when not connected, from local files. Template tables come from
' loadTemplate, which keeps the first successful server answer in instance fields, so the chart
' and library item passes share them and whichever calls first picks the template.
Imports System.Windows.Forms
Imports com.sap.bi.et.common
Imports com.sap.bi.et.common.appl
Imports com.sap.bi.et.common.BExTrace
Imports com.sap.bi.et.Communication
Imports sysCommunication = com.sap.bi.et.Communication
Imports com.sap.bi.et.common.BExXMLServices
Imports com.sap.bi.et.wad.wadconst
Imports System.Xml
Imports com.sap.bi.et.wad.WADServices

Namespace T32T
'----------------------------------------------------------------------------------------------------
Friend Class ConversionStepMIGTRANSFORM1
    Inherits ConversionStep
    ''' <summary>
    ''' Shared by all instances: sMIGXSLT fills slots 0 to 8 of a ten-slot array on its first read,
    ''' and the field stays Nothing until then.
    ''' </summary>
    Shared sXSLTStore() As String
    ''' <summary>
    ''' Holds the message string returned by the template fetch, not the template content.
    ''' </summary>
    Private pTemplate As String
    ''' <summary>
    ''' These nine tables hold the result of the RZX2_TEMPLATE_GET call made by loadTemplate; ptitem
    ''' supplies item classes, and ptblobinfo with ptblobdata supply the chart customizing blobs.
    ''' </summary>
    Private pitparams As sysCommunication.RZX2.RSZW_IPAR_TMPLGETTable
    Private pttemplate As sysCommunication.RZX2.RSZW_TEMPLATETable
    Private ptblobdata As sysCommunication.RZX2.RSZW_BLOBDATATable
    Private ptblobinfo As sysCommunication.RZX2.RSZW_BLOBINFOTable
    Private ptitem As sysCommunication.RZX2.RSZW_ITEMTable
    Private ptitemattr As sysCommunication.RZX2.RSZW_ITEMATTRTable
    Private ptitemblobdata As sysCommunication.RZX2.RSZW_BLOBDATATable
    Private ptitemblobinfo As sysCommunication.RZX2.RSZW_BLOBINFOTable
    Private petparams As sysCommunication.RZX2.RSZW_EPAR_TMPLGETTable
    ''' <summary>
    ''' Set only after RZX2_TEMPLATE_GET returns without throwing; while it is False, each
    ''' loadTemplate call fetches again with the name it was given.
    ''' </summary>
    Private pLoaded As Boolean = False 'Flag indicates if everything is loaded once

    '================================================================================================================================
    Public Sub New(ByVal iNo As Integer, _
               ByVal idtaSteplist As CONVERSIONLOG.CONVERSIONSTEPDataTable, _
               ByVal iTraceSW As TraceSwitch)
        ' Passes the step number, the display name, the step list and the trace switch to the base
        ' class's Init.
        Me.Init(iNo, "Migration Transform", idtaSteplist, iTraceSW)
    End Sub

    ''' <summary>
    ''' Builds the migration stylesheets once and caches them. Each source string is inserted into
    ''' the identity stylesheet at its BOTTOM marker, so each entry is a complete stylesheet even
    ''' when its source is empty. The array is stored before any fetch, so whatever the first build
    ''' produced, including after a failed server call, is returned on every later read.
    ''' </summary>
    Public Shared ReadOnly Property sMIGXSLT() As String()
        Get
            If TrcApp.TraceVerbose Then
            End If 'TraceMethodStart
            If sXSLTStore Is Nothing Then 'first call - init XSLT
                ' Ten slots are created but only 0 to 8 are filled; slot 9 stays Nothing.
                sXSLTStore = CType(Array.CreateInstance(GetType(String), 10), String())
                Dim lCpro As New sysCommunication.RZX2.BICS_PROV_T_MESSAGE
                Dim lStrXSLTLowRFC As String
                Dim lStrXSLTLowFILE As String
                Dim lStrXSLTHighRFC As String
                Dim lStrXSLTHighFILE As String
                Dim lStrXSLTTransformRFC As String
                Dim lStrXSLTTransformFILE As String
                Dim lStrXSLTFinalizerRFC As String
                Dim lStrXSLTTemplatePropertiesRFC As String
                Dim lStrXSLTAttrsRFC As String
                Dim lStrMessage As String

                ' With a connection, the nine sources come from one RFC; otherwise they come from
                ' data1.xsl to data9.xsl, where dataN fills slot N-1.
                If CommunicationFactory.Connected Then
                    ' ServerCall and Free bracket the RFC; exceptions are caught inside, so Free
                    ' runs after a success and after a failure alike.
                    appl.State.ServerCall("RZX2.RZX2_MIG3X70_DATA_GET")
                    Try
                        ' The out arguments arrive in slot order: low, high, transform, finalizer,
                        ' template properties and attributes, followed by the three file variants.
                        ' Execute applies only slots 0 to 4.
                        CommunicationFactory.RZX2.RZX2_MIG3X70_DATA_GET(lStrXSLTLowRFC, lStrXSLTHighRFC, lStrXSLTTransformRFC, _
                                                                        lStrXSLTFinalizerRFC, lStrXSLTTemplatePropertiesRFC, _
                                                                        lStrXSLTAttrsRFC, lStrXSLTLowFILE, lStrXSLTHighFILE, lStrXSLTTransformFILE, _
                                                                        lStrMessage, lCpro.RETCODE, lCpro)
                        WADRFCMessageDisplay.processRFCResult(lCpro, lCpro.RETCODE, lStrMessage, "RZX2_MIG3X70_DATA_GET")
                    Catch exc As Exception
                        ' An exception is turned into a return code and logged; the property still
                        ' builds the store from whatever strings were set before the failure.
                        lCpro.RETCODE = WADRFCMessageDisplay.ProcessRFCException(exc, lCpro.RETCODE, "RZX2_MIG3X70_DATA_GET")
                        Log.Debug.Exception("XSLT-Conversion: ", exc)
                    End Try
                    appl.State.Free()
                    If lCpro.RETCODE <> 0 Then
                    End If
                    'xslts are the transformation templates 
                Else
                    ' A file that does not exist leaves its source Nothing.
                    If BExFileServices.FileExists("data1.xsl") Then lStrXSLTLowRFC = BExFileServices.FileToString("data1.xsl")
                    If BExFileServices.FileExists("data2.xsl") Then lStrXSLTHighRFC = BExFileServices.FileToString("data2.xsl")
                    If BExFileServices.FileExists("data3.xsl") Then lStrXSLTTransformRFC = BExFileServices.FileToString("data3.xsl")
                    If BExFileServices.FileExists("data4.xsl") Then lStrXSLTFinalizerRFC = BExFileServices.FileToString("data4.xsl")
                    If BExFileServices.FileExists("data5.xsl") Then lStrXSLTTemplatePropertiesRFC = BExFileServices.FileToString("data5.xsl")
                    If BExFileServices.FileExists("data6.xsl") Then lStrXSLTAttrsRFC = BExFileServices.FileToString("data6.xsl")
                    If BExFileServices.FileExists("data7.xsl") Then lStrXSLTLowFILE = BExFileServices.FileToString("data7.xsl")
                    If BExFileServices.FileExists("data8.xsl") Then lStrXSLTHighFILE = BExFileServices.FileToString("data8.xsl")
                    If BExFileServices.FileExists("data9.xsl") Then lStrXSLTTransformFILE = BExFileServices.FileToString("data9.xsl")
                End If
                ' String.Replace with a Nothing value removes the marker, so a missing source
                ' yields the bare identity stylesheet.
                Dim lStrIdentity As String = Resources.XSLT_IDENTITY_STRING

                ' Example: offline, with data3.xsl absent, slot 2 holds the identity stylesheet
                ' with its marker removed.
                sXSLTStore(0) = lStrIdentity.Replace("<!--BOTTOM-->", lStrXSLTLowRFC)
                sXSLTStore(1) = lStrIdentity.Replace("<!--BOTTOM-->", lStrXSLTHighRFC)
                sXSLTStore(2) = lStrIdentity.Replace("<!--BOTTOM-->", lStrXSLTTransformRFC)
                sXSLTStore(3) = lStrIdentity.Replace("<!--BOTTOM-->", lStrXSLTFinalizerRFC)
                sXSLTStore(4) = lStrIdentity.Replace("<!--BOTTOM-->", lStrXSLTTemplatePropertiesRFC)
                sXSLTStore(5) = lStrIdentity.Replace("<!--BOTTOM-->", lStrXSLTAttrsRFC)
                sXSLTStore(6) = lStrIdentity.Replace("<!--BOTTOM-->", lStrXSLTLowFILE)
                sXSLTStore(7) = lStrIdentity.Replace("<!--BOTTOM-->", lStrXSLTHighFILE)
                sXSLTStore(8) = lStrIdentity.Replace("<!--BOTTOM-->", lStrXSLTTransformFILE)
            End If 'first call
            ' The same array instance is returned on every read, so a write into it would be seen
            ' by every instance.
            Return sXSLTStore
        End Get
    End Property

    '================================================================================================================================
    Friend Overrides Function Execute() As Boolean
        ResetList()

        ' Every later stage works on the parsed document; oTextOut is written only after all
        ' transformations succeed.
        Dim lStrXMLIntermediateDoc As String = oTextIn 'intermediate result of the conversion

        ' applying the transformations to the lines sent to the migration consultant
        lStrXMLIntermediateDoc = AddCCNamespace(lStrXMLIntermediateDoc)

        ' loading the converted document
        Dim lXMLPageDoc As New BExXMLDoc
        ' Parsing happens after AddCCNamespace, so the root already declares the cc prefix used by
        ' the chart customizing elements added below.
        lXMLPageDoc.LoadXml(lStrXMLIntermediateDoc)

        Dim lXmlElement As System.Xml.XmlElement

        ' FIRST STEP CAN ALWAYS BE EXECUTED. IT ADDS INFORMATION FOR THE MIGRATION
        ' IT IS UNSPECIFIC INFORMATION AND NOT REFERED TO A ANY TEMPLATE

        ' Enrich Items containing chart customizing information with template definitions (new format for rendering) 
        lXmlElement = lXMLPageDoc.DocumentElement
        ' This runs before FindAndRememberLibraryItems, so its TEMPLATE_ID is the one passed to
        ' loadTemplate. loadTemplate loads only until the server has answered once, and later calls
        ' reuse these tables.
        EnrichItemsWithChartCustomizingIfNecessary(lXmlElement)

        ' Re-read from the document before each pass because each sub takes the element ByRef.
        lXmlElement = lXMLPageDoc.DocumentElement
        FindAndRememberLibraryItems(lXmlElement)

        lXmlElement = lXMLPageDoc.DocumentElement
        ' Runs after FindAndRememberLibraryItems, which fills the type attribute of library items
        ' from the template tables. If it ran earlier, such items with no type of their own would
        ' be commented out instead of migrated.
        RemoveEmptyItemsCommandsDataproviders(lXmlElement)

        ' EVERY FOLLOWING STEP MUST CHECK WETHER THE CORRECT TEMPLATE IS APPLIED
        ' THIS CAN BE DONE ONE WTIH THE "selectchoose statement" IN XSLT

        For i As Integer = 0 To 4
            'fires the migration transformations in the array sMIGXSLT in the given order and applies them to oPage
            Dim lXmlStyleSheet As New BExXMLDoc
            ' Only slots 0 to 4 are applied, in index order, and each one works on the output of
            ' the one before. A stylesheet that does not parse ends the step with False before
            ' oTextOut is set.
            Try
                lXmlStyleSheet.LoadXml(sMIGXSLT(i))
            Catch e As Exception
                Log.Debug.Exception("Loading Migration Transformation " & i.ToString & " failed ", e)
                Return False
            End Try

            ' With verbose tracing, each stylesheet and the document it is about to transform are
            ' written to the trace directory as migration_xslt_i.xsl and migration_source_i.xml.
            ' For i = 0 both paths are also stored on CtlConversionShort.
            If TrcApp.TraceVerbose Then
                Dim lStrXSLTFILEName As String = BExFileServices.GetTraceDirFullRoot() & "migration_xslt_" & i.ToString & ".xsl"
                BExFileServices.StringToFileFN(lStrXSLTFILEName, lXmlStyleSheet.OuterXml)
                Dim lStrFILEName As String = BExFileServices.GetTraceDirFullRoot() & "migration_source_" & i.ToString & ".xml"

                BExFileServices.StringToFileFN(lStrFILEName, lXMLPageDoc.OuterXml)
                If i = 0 Then
                    CtlConversionShort.mInputXML = lStrFILEName
                    CtlConversionShort.mInputXSLT = lStrXSLTFILEName
                End If
            End If

            Try
                ' The document is replaced by the result, so the next pass sees this pass's
                ' output.
                lXMLPageDoc = lXMLPageDoc.Transform(lXmlStyleSheet, New BExXSLTArgumentList, 0)
            Catch e As Exception
                Log.Debug.Exception("Executing Migration Transformation " & i.ToString & " failed ", e)

                ' A compile error in the stylesheet itself is shown to the user, with a copy of
                ' the stylesheet saved to a temporary file. Any other failure is only logged,
                ' together with the stylesheet text.
                If Not (e.InnerException Is Nothing) AndAlso TypeOf (e.InnerException) Is System.Xml.Xsl.XsltCompileException Then

                    Log.Debug.Exception("Executing Migration Transformation " & i.ToString & " failed ", e)
                    Dim strMIGXSLFile As String = BExFileServices.GetTempFileNameFN
                    BExFileServices.StringToFileFN(strMIGXSLFile, lXmlStyleSheet.OuterXml)
                    Message.MsgBox("Migration Transformation is flawed, this is very likely an SAP Error, Please check the respective MIG entries in RSZWMDITEMDATA" & vbNewLine & _
                                   " The erronous XSL transformation is in " & strMIGXSLFile & vbNewLine & _
                                   " The Error is " & e.Message & "-" & e.InnerException.Message)
                    Log.Trace.Fail("XSLT-Transformation Erronous ", "")
                Else
                    Log.Push(Log.Level.Errors, "Migration XSLT:" & lXmlStyleSheet.OuterXml)
                    Log.Trace.Exception(e, "Migration Transformation failed, please contact SAP supply migration source file")
                End If
                ' Either way, the step returns before oTextOut and oState are set.
                Return False
            End Try
        Next

        'NO POST PROCESSING SHOULD NECCESSARY FOR MIGRATION STEP. IF SO, ADD ANOTHER CONDITION AND RAPPROCHMENT BY
        'SETS OF TEMPLATES/ TS IN THE REPOSITORY TABLES

        'assign result in XML format to class attribute
        oTextOut = lXMLPageDoc.ToIndentString
        ' Reached only after all five transformations succeeded.
        oState = IWADConversion.EnumState.Executed
        Return True
    End Function


    '================================================================================================================================
    Private Function AddCCNamespace(ByVal iXmlString As String) As String
        ' Finds the first occurrence of the exact bi declaration text, quotes included, and writes
        ' it back followed by the cc declaration. Example: an input root of <x xmlns:bi="...">
        ' becomes <x xmlns:bi="..."  xmlns:cc="...">. The rest of the string is unchanged.
        Dim lnIndex As Integer = iXmlString.IndexOf("xmlns:bi=""http://xml.sap.com/2005/01/bi/wad/bisp""")
        Dim lStrReturn As String
        If lnIndex <> -1 Then
            lStrReturn = iXmlString.Substring(0, lnIndex)
            lStrReturn &= "xmlns:bi=""http://xml.sap.com/2005/01/bi/wad/bisp""  xmlns:cc=""http://xml.sap.com/2005/01/graphics/chartengine/cu"""
            ' Resumes after the matched declaration, using its length, so that the declaration is
            ' not copied twice.
            lStrReturn &= iXmlString.Substring(lnIndex + "xmlns:bi=""http://xml.sap.com/2005/01/bi/wad/bisp""".Length)

        End If
        Return lStrReturn
    End Function

    '================================================================================================================================
    Private Function AddHNamespace(ByVal iXmlString As String) As String
        ' Makes the same textual insertion as AddCCNamespace, but adds the h prefix bound to the
        ' HTML 4.0 namespace.
        Dim lnIndex As Integer = iXmlString.IndexOf("xmlns:bi=""http://xml.sap.com/2005/01/bi/wad/bisp""")
        Dim lStrReturn As String
        If lnIndex <> -1 Then
            lStrReturn = iXmlString.Substring(0, lnIndex)
            lStrReturn &= "xmlns:bi=""http://xml.sap.com/2005/01/bi/wad/bisp""  xmlns:h=""http://www.w3.org/TR/REC-html40"""
            lStrReturn &= iXmlString.Substring(lnIndex + "xmlns:bi=""http://xml.sap.com/2005/01/bi/wad/bisp""".Length)

        End If
        Return lStrReturn
    End Function

    ''' <summary>
    ''' Replaces every bi:item, and then every bi:command, whose type attribute is empty with a
    ''' comment that holds its markup.
    ''' </summary>
    Private Sub RemoveEmptyItemsCommandsDataproviders(ByRef iRootXmlElement As System.Xml.XmlElement)
        ' The query runs over the whole owner document, not only below the element passed in.
        Dim lNodeList As System.Xml.XmlNodeList = iRootXmlElement.OwnerDocument.SelectNodes("//bi:item", BINamespaceManager.xmlnsmgr)

        Dim lNode As XmlNode
        Dim lXmlElement As XmlElement
        Dim lStrTypeAttribute As String


        For Each lNode In lNodeList
            If (TypeOf (lNode) Is XmlElement) Then
                lXmlElement = CType(lNode, XmlElement)
                '<bi:item name="11" type="CL_RSR_WWW_TEMPLATE_PROPERTIES">
                lStrTypeAttribute = lXmlElement.GetAttribute("type")
                ' GetAttribute yields an empty string for a missing attribute, so a missing type
                ' and type="" are treated alike.
                If lStrTypeAttribute Is Nothing OrElse lStrTypeAttribute.Equals(String.Empty) Then
                    CommentXmlElement(lXmlElement)
                End If
            End If
        Next

        '<bi:command name="11" type="ive">
        lNodeList = iRootXmlElement.OwnerDocument.SelectNodes("//bi:command", BINamespaceManager.xmlnsmgr)

        For Each lNode In lNodeList
            If (TypeOf (lNode) Is XmlElement) Then
                lXmlElement = CType(lNode, XmlElement)

                lStrTypeAttribute = lXmlElement.GetAttribute("type")
                If lStrTypeAttribute Is Nothing OrElse lStrTypeAttribute.Equals(String.Empty) Then
                    CommentXmlElement(lXmlElement)

                End If
            End If
        Next

    End Sub

    ''' <summary>
    ''' The comment holds the element's full outer XML so it can be restored by hand. It is appended
    ''' as the parent's last child before the element is removed, so it ends up after all siblings
    ''' rather than at the element's old position.
    ''' </summary>
    Private Sub CommentXmlElement(ByRef iToCommentXmlElement As System.Xml.XmlElement)
        ' The parent is taken first because ParentNode becomes Nothing once the element is
        ' removed.
        Dim lXmlParentNode As System.Xml.XmlNode = iToCommentXmlElement.ParentNode
        Dim lXmlNode As System.Xml.XmlComment
        ' replace node by a comment holding it
        lXmlNode = iToCommentXmlElement.OwnerDocument.CreateComment("This object´s type is unspecified and can not be determined, therefor the element was commented for the migration. Please adjust it manually: " & vbNewLine & iToCommentXmlElement.OuterXml)
        lXmlParentNode.AppendChild(lXmlNode)
        lXmlParentNode.RemoveChild(iToCommentXmlElement)
    End Sub

    ''' <summary>
    ''' For each bi:param named ITEM_ID inside a bi:item, registers the item's name with its ITEM_ID
    ''' value through Converter.AddLibraryItem. It then sets the item's type to the REN_NAME of the
    ''' first matching row in the template's item table. ContainsRWI is reset here and becomes True
    ''' once any pair is registered.
    ''' </summary>
    Private Sub FindAndRememberLibraryItems(ByRef iXmlElement As System.Xml.XmlElement)
        Converter.ContainsRWI = False
        Dim lXmlNodeList As System.Xml.XmlNodeList = _
            iXmlElement.SelectNodes("//bi:item/bi:param[@name=""ITEM_ID""]", BINamespaceManager.xmlnsmgr)
        If Not lXmlNodeList Is Nothing AndAlso lXmlNodeList.Count > 0 Then
            Dim lStrTemplate As String
            Dim llXmlNode As System.Xml.XmlNode
            Dim lItemElement As System.Xml.XmlElement
            For Each llXmlNode In lXmlNodeList
                Dim lStrItem As String = ""
                Dim lStrItemID As String = ""
                Dim lStrRealItemType As String = ""

                If TypeOf (llXmlNode) Is System.Xml.XmlElement Then
                    lItemElement = CType(llXmlNode, System.Xml.XmlElement)
                    lStrItem = CType(lItemElement.ParentNode, System.Xml.XmlElement).GetAttribute("name")

                    ' Items whose name starts with __ANCHORID, in any case, are neither registered
                    ' nor retyped.
                    If Not lStrItem.ToUpper.StartsWith("__ANCHORID") Then
                        lStrItemID = lItemElement.GetAttribute("value")

                        If Not lStrItem Is Nothing AndAlso Not lStrItem Is String.Empty _
                        AndAlso Not lStrItemID Is Nothing AndAlso Not lStrItemID Is String.Empty Then
                            Converter.AddLibraryItem(lStrItem, lStrItemID)
                            Converter.ContainsRWI = True
                        End If

                        ' TEMPLATE_ID is looked up again for each library item, from the first
                        ' template properties item in the document; when none is found,
                        ' lStrTemplate keeps the value from an earlier pass.
                        Dim lXmlNodeTemplate As System.Xml.XmlNode = iXmlElement.SelectSingleNode _
                            ("//bi:item[@type=""CL_RSR_WWW_TEMPLATE_PROPERTIES""]", BINamespaceManager.xmlnsmgr)
                        If Not lXmlNodeTemplate Is Nothing AndAlso TypeOf (lXmlNodeTemplate) Is System.Xml.XmlElement Then

                            Dim lXmlNodaTE As System.Xml.XmlNode = _
                                CType(lXmlNodeTemplate, System.Xml.XmlElement).SelectSingleNode("bi:param[@name=""TEMPLATE_ID""]", BINamespaceManager.xmlnsmgr)
                            If Not lXmlNodaTE Is Nothing AndAlso TypeOf (lXmlNodaTE) Is System.Xml.XmlElement Then

                                lStrTemplate = CType(lXmlNodaTE, System.Xml.XmlElement).GetAttribute("value")
                            End If
                        End If
                        ' Once a fetch has succeeded this returns at once, so the tables used
                        ' below may belong to the template fetched by
                        ' EnrichItemsWithChartCustomizingIfNecessary.
                        loadTemplate(lStrTemplate)

                        '<param name="TEMPLATE_ID" value="WAD_35_STANDARD"/>
                        ' Find Classname from RSZW_ITEM
                        Dim lblnISRWI As Boolean = False
                        For Each lItem As sysCommunication.RZX2.RSZW_ITEM In ptitem
                            ' ITEMID is matched ignoring case. A matching row with an empty
                            ' REN_NAME is logged as a debug failure and the search continues.
                            ' Example: ITEM_ID "my_chart" matches a row with ITEMID "MY_CHART",
                            ' and that row's REN_NAME becomes the item's type.
                            If lItem.ITEMID.ToUpper.Equals(lStrItemID.ToUpper) Then
                                lStrRealItemType = lItem.REN_NAME

                                ' Pick the first item that is clearly an item.
                                ' Regardless whether there are other classes than the first one that will serve.
                                ' There was no embedded other template anyhow in 3x. A pure RWI item is only of a certain class.
                                If Not lStrRealItemType Is Nothing AndAlso Not lStrRealItemType Is String.Empty Then
                                    lblnISRWI = True
                                    Exit For
                                Else
                                    Log.Debug.Fail("no item class provided! corrupt information stored in backend!")
                                End If
                            End If
                        Next
                        If lblnISRWI Then
                            ' The type is written on the enclosing bi:item, which is what lets
                            ' RemoveEmptyItemsCommandsDataproviders keep it later.
                            CType(lItemElement.ParentNode, System.Xml.XmlElement).SetAttribute("type", lStrRealItemType)
                        Else
                            Log.Debug.Fail("no matching item type found?!?")
                        End If
                    End If

                End If
            Next
        End If



    End Sub


    ''' <summary>
    ''' Builds an empty cc:SAPChartCustomizing element in the reference element's document, bound to
    ''' the chart engine namespace, and copies only the version attribute when it is not empty. The
    ''' caller copies the children afterwards. The element is created in the target document because
    ''' a node of the separately parsed customizing document cannot be appended there directly.
    ''' </summary>
    Private Function ApplyPrefixAndNamespaceToSAPChartCustomizing(ByRef iSAPChartCustomizingElement As System.Xml.XmlElement, _
                                                                  ByRef iReferenceXmlElement As System.Xml.XmlElement) As System.Xml.XmlElement

        Dim lSAPChartCustomizingElement As System.Xml.XmlElement = iReferenceXmlElement.OwnerDocument.CreateElement("cc", "SAPChartCustomizing", "http://xml.sap.com/2005/01/graphics/chartengine/cu")
        Dim lStrAttribute As String = iSAPChartCustomizingElement.GetAttribute("version")
        If Not lStrAttribute Is Nothing AndAlso lStrAttribute <> String.Empty Then
            lSAPChartCustomizingElement.SetAttribute("version", iSAPChartCustomizingElement.GetAttribute("version"))
        End If
        Return lSAPChartCustomizingElement
    End Function

    ''' <summary>
    ''' Fetches the template's tables in one server call. CreateTables supplies the empty tables,
    ''' one input row carries the template name, and the filled tables are copied into the instance
    ''' fields.
    ''' </summary>
    Private Sub loadTemplate(ByVal iTemplateName As String)

        ' The template name is used only up to the first call that the server answers. Later calls
        ' with another name return the cached tables of that template.
        If Not pLoaded Then 'do that only once
            appl.State.ServerCall("RZX2.RZX2_TEMPLATE_GET")
            Dim lNProv As Integer
            Dim lStrmessage As String
            Dim litparams As sysCommunication.RZX2.RSZW_IPAR_TMPLGETTable
            Dim lttemplate As sysCommunication.RZX2.RSZW_TEMPLATETable
            Dim ltblobdata As sysCommunication.RZX2.RSZW_BLOBDATATable
            Dim ltblobinfo As sysCommunication.RZX2.RSZW_BLOBINFOTable
            Dim ltitem As sysCommunication.RZX2.RSZW_ITEMTable
            Dim ltitemattr As sysCommunication.RZX2.RSZW_ITEMATTRTable
            Dim ltitemblobdata As sysCommunication.RZX2.RSZW_BLOBDATATable
            Dim ltitemblobinfo As sysCommunication.RZX2.RSZW_BLOBINFOTable
            Dim letparams As sysCommunication.RZX2.RSZW_EPAR_TMPLGETTable

            Try
                CommunicationFactory.RZX2.RZX2_TEMPLATE_GET_CreateTables(litparams, lttemplate, ltblobdata, ltblobinfo, _
                                                                         ltitem, ltitemattr, ltitemblobdata, ltitemblobinfo, letparams)
            Catch ex As Exception
                Log.Debug.Exception(ex)
            End Try


            Dim lparm As sysCommunication.RZX2.RSZW_IPAR_TMPLGET
            lparm = New sysCommunication.RZX2.RSZW_IPAR_TMPLGET()

            ' The input table carries exactly one row, whose TMPLID is the requested template
            ' name.
            lparm.TMPLID = iTemplateName
            litparams.Add(lparm)

            ' Server errors are logged and not rethrown. Whatever the tables hold is stored, but
            ' pLoaded is set only when the call returned, so a call that threw is made again.
            Try
                CommunicationFactory.RZX2.RZX2_TEMPLATE_GET(lNProv, lStrmessage, _
                                                            litparams, lttemplate, ltblobdata, ltblobinfo, _
                                                            ltitem, ltitemattr, ltitemblobdata, ltitemblobinfo, letparams)
                pLoaded = True
            Catch ex As Exception
                Log.Debug.Exception(ex)
            End Try
            appl.State.Free()
            'save converted template params for future use
            pTemplate = lStrmessage
            pitparams = litparams
            pttemplate = lttemplate
            ptblobdata = ltblobdata
            ptblobinfo = ltblobinfo
            ptitem = ltitem
            ptitemattr = ltitemattr
            ptitemblobdata = ltitemblobdata
            ptitemblobinfo = ltitemblobinfo
            petparams = letparams
        End If 'load once
    End Sub

    ''' <summary>
    ''' For chart items that are not temporary, decodes the chart customizing XML stored as blobs of
    ''' the template and appends it to the item as a CHART_CUSTOMIZING param wrapping a
    ''' cc:SAPChartCustomizing element. A blob belongs to the item whose name equals its BLOBID.
    ''' </summary>
    Private Sub EnrichItemsWithChartCustomizingIfNecessary(ByRef iXmlElement As System.Xml.XmlElement)
        Log.Debug.Assert(Not iXmlElement Is Nothing, "No information provided", "")
        Dim lItems As New System.Collections.ArrayList()
        For Each lNode As System.Xml.XmlNode In iXmlElement.SelectNodes("//bi:item", BINamespaceManager.xmlnsmgr)
            If TypeOf (lNode) Is System.Xml.XmlElement Then
                Dim llXmlElement As System.Xml.XmlElement = CType(lNode, System.Xml.XmlElement)
                ' Items with __temporary="X", in any case, are left out; a missing attribute reads
                ' as empty, so the item is kept.
                If Not llXmlElement.GetAttribute("__temporary").ToUpper.Equals("X") Then
                    lItems.Add(llXmlElement)
                End If

            End If
        Next

        Dim lChartitems As New System.Collections.ArrayList()

        For Each lItem As System.Xml.XmlElement In lItems
            ' The type is compared ignoring case.
            If lItem.GetAttribute("type").ToUpper.Equals("CL_RSR_WWW_ITEM_CHART") Then lChartitems.Add(lItem)

        Next

        ' With no chart items, or with no TEMPLATE_ID, nothing is loaded or changed.
        If lChartitems.Count > 0 Then
            Dim lStrTemplate As String = ""

            Dim lItemTemplate As System.Xml.XmlElement = CType(iXmlElement.SelectSingleNode _
                ("//bi:item[@type=""CL_RSR_WWW_TEMPLATE_PROPERTIES""]/bi:param[@name=""TEMPLATE_ID""]", BINamespaceManager.xmlnsmgr), System.Xml.XmlElement)
            If Not lItemTemplate Is Nothing Then
                lStrTemplate = lItemTemplate.GetAttribute("value")
            End If

            If Not lStrTemplate Is Nothing AndAlso Not lStrTemplate.Equals(String.Empty) Then
                loadTemplate(lStrTemplate)
                Dim lRSZW_BLOBINFO As sysCommunication.RZX2.RSZW_BLOBINFO
                ' The blob stream is treated as consecutive slots: each blob is followed by filler
                ' up to its next multiple of 255.
                If ptblobinfo.Count > 0 Then
                    ' Calculate whole blob size
                    Dim lIntBlobSize As Integer = 0
                    Dim lPaddings(ptblobinfo.Count - 1) As Integer
                    ' Foreach blob lPaddings 
                    For Each lRSZW_BLOBINFO In ptblobinfo
                        Dim lIntBloblen As Integer = lRSZW_BLOBINFO.BLOBLEN ' Xsd.Int32
                        ' Example: a BLOBLEN of 300 gives 300 Mod 255 = 45 and a filler of 210, so
                        ' the blob takes 510 bytes. A length that is already a multiple of 255,
                        ' such as 510, still gets a filler of 255.
                        Dim lIntPadding As Integer = lIntBloblen Mod 255       ' number of bytes to add to 'round up' to next multiple of 255
                        Dim lIntLastControlChars As Integer = 255 - lIntPadding ' number of potential control chars
                        ' IndexOf gives the blob's position, so lPaddings follows the order of
                        ' ptblobinfo.
                        lPaddings(ptblobinfo.IndexOf(lRSZW_BLOBINFO)) = lIntLastControlChars
                        lIntBlobSize = lIntBlobSize + lIntBloblen + lIntLastControlChars

                    Next
                    ' All LINE arrays of ptblobdata are copied back to back into one buffer of the
                    ' computed size. Bytes beyond that size are dropped, and if the lines hold
                    ' fewer bytes, the tail stays zero.
                    Dim lByteDatas(lIntBlobSize - 1) As Byte
                    Dim lIntOFfSet As Integer = 0
                    For Each lRSZW_BLOBDATA As sysCommunication.RZX2.RSZW_BLOBDATA In ptblobdata
                        For Each lByte As Byte In lRSZW_BLOBDATA.LINE
                            If lIntOFfSet >= lIntBlobSize Then Exit For  ' Abort if already too many bytes are read.
                            lByteDatas(lIntOFfSet) = lByte
                            lIntOFfSet += 1
                        Next
                    Next
                    ' Cuts the buffer into one array per blob, in ptblobinfo order: BLOBLEN bytes
                    ' are taken, then that blob's filler is skipped. Example: blobs of 300 and 100
                    ' bytes are read from 0 to 299, 210 bytes are skipped, then 510 to 609 is
                    ' read.
                    Dim lholder As New System.Collections.ArrayList(ptblobinfo.Count)
                    Dim lIntCount As Integer = 0
                    Dim lSplittedIntOffSet As Integer = 0
                    For lIntCount = 0 To ptblobinfo.Count - 1
                        Dim lintSubOffset As Integer = 0

                        Dim lIntBloblen As Integer = ptblobinfo(lIntCount).BLOBLEN ' Xsd.Int32
                        ' take out the right data.
                        Dim lop(lIntBloblen - 1) As Byte
                        lholder.Add(lop)
                        Do While lintSubOffset < lIntBloblen
                            lop(lintSubOffset) = lByteDatas(lSplittedIntOffSet)
                            lintSubOffset += 1
                            lSplittedIntOffSet += 1
                        Loop

                        ' skip padding
                        lintSubOffset = 0
                        ' The filler loop only advances the read offset.
                        lIntBloblen = lPaddings(lIntCount)
                        Do While lintSubOffset < lIntBloblen
                            lintSubOffset += 1
                            lSplittedIntOffSet += 1
                        Loop
                    Next

                    Dim lstrings As New System.Collections.ArrayList(ptblobinfo.Count)
                    ' Leading zero bytes are dropped before decoding. lIntOffset is the same
                    ' variable as lIntOFfSet above, because Visual Basic names ignore case, and it
                    ' is reset to 0 for each blob.
                    For Each lByteData() As Byte In lholder
                        ' remove leading null bytes

                        lIntOffset = 0

                        For Each dd As Byte In lByteData
                            If Not dd = 0 Then

                                Exit For
                            Else
                                lIntOffset = lIntOffset + 1
                            End If
                        Next
                        ' Example: an array that starts with two zero bytes gives an offset of 2
                        ' and is replaced by a copy that is two bytes shorter.
                        If Not lIntOffset = 0 Then
                            Dim lOtherBytearray(lByteData.Length - lIntOffset - 1) As Byte
                            Dim lInte As Integer = 0
                            Do Until lIntOffset >= lByteData.Length
                                lOtherBytearray(lInte) = lByteData(lIntOffset)
                                lIntOffset += 1
                                lInte += 1
                            Loop
                            lByteData = lOtherBytearray
                        End If

                        ' lstrings keeps the ptblobinfo order, so index i holds the text of blob
                        ' i.
                        lstrings.Add(EscapingServices.DecUTF8ByteArrayToString(lByteData))
                    Next
                    ' find strings for blobs
                    Dim LXDOHashtable As New System.Collections.Hashtable
                    For Each lChartitem As System.Xml.XmlElement In lChartitems
                        Dim ItemNameOfChartCustomizing As String = lChartitem.GetAttribute("name")
                        ' If no BLOBID equals the item name, lIntIndex stays -1 and the item gets
                        ' no chart customizing.
                        Dim lIntIndex As Integer = -1
                        For Each lRSZW_BLOBINFO In ptblobinfo
                            ' BLOBID is compared with the item name exactly, case included.
                            If ItemNameOfChartCustomizing.Equals(lRSZW_BLOBINFO.BLOBID) Then

                                lIntIndex = ptblobinfo.IndexOf(lRSZW_BLOBINFO)

                                Exit For
                            End If
                        Next
                        If lIntIndex = -1 Then Continue For
                        Dim lDomDocForchartcustomizing As New XmlDocument()
                        Dim lBlnParsed As Boolean = True
                        Try

                            lDomDocForchartcustomizing.LoadXml(lstrings(lIntIndex))
                        Catch eR As Exception ' handle the case where an invalid entry is in the Chart Customizing node
                            Dim lStrInvalidString As String = lstrings(lIntIndex)
                            If lStrInvalidString.EndsWith(">") Then
                                ' the last character is > its most probable, that "</SAPChartCustomizing>" was not in this string, therefor the element is omitted

                                Message.MsgBox(WADR3Text.WADText("580", "The Chart Customizing for Chart Item '&1' is invalid.", lChartitem.GetAttribute("name")) & " " & WADR3Text.WADText("581", "It will not be part of the migrated Template. ") & " " & WADR3Text.WADText("582", "Please adjust, then try to migrate the Template again."), MsgBoxStyle.Critical)
                                lBlnParsed = False
                            Else
                                'cut of unneccesary trailing characters
                                Dim lIntIndex2 As Integer = lStrInvalidString.IndexOf("</SAPChartCustomizing>")
                                If lIntIndex2 = -1 Then
                                    Message.MsgBox(WADR3Text.WADText("580", "The Chart Customizing for Chart Item '&1' is invalid.", lChartitem.GetAttribute("name")) & " " & WADR3Text.WADText("581", "It will not be part of the migrated Template. ") & " " & WADR3Text.WADText("582", "Please adjust, then try to migrate the Template again."), MsgBoxStyle.Critical)
                                    lBlnParsed = False
                                Else
                                    ' Keeps everything up to and including the closing tag, plus
                                    ' the one character after it. That character exists because
                                    ' this branch is reached only when the string does not end
                                    ' with '>'.
                                    Dim lSubstring As String = lStrInvalidString.Substring(0, lIntIndex2 + "</SAPChartCustomizing>".Length + 1)

                                    Try
                                        lDomDocForchartcustomizing.LoadXml(lSubstring)
                                    Catch e2 As Exception
                                        Message.MsgBox(WADR3Text.WADText("580", "The Chart Customizing for Chart Item '&1' is invalid.", lChartitem.GetAttribute("name")) & " " & WADR3Text.WADText("581", "It will not be part of the migrated Template. ") & " " & WADR3Text.WADText("582", "Please adjust, then try to migrate the Template again."), MsgBoxStyle.Critical)

                                        lBlnParsed = False
                                    End Try

                                End If
                            End If

                        End Try
                        If lBlnParsed Then
                            ' Keyed by item name; the root of the separately parsed document is
                            ' stored here and copied into the page in the next loop.
                            LXDOHashtable.Add(ItemNameOfChartCustomizing, lDomDocForchartcustomizing.DocumentElement)
                        Else
                            ' A chart customizing that cannot be parsed is left out, so only its
                            ' own item gets no CHART_CUSTOMIZING.
                            Continue For
                        End If
                    Next
                    ' place the parsed blob info to right pos
                    For Each lChartitem As System.Xml.XmlElement In lChartitems
                        Dim ItemNameOfChartCustomizing As String = lChartitem.GetAttribute("name")

                        ' Chart items without a blob or with an unparsable one have no entry and
                        ' are skipped.
                        Dim lchartCustomizing As System.Xml.XmlElement = CType(LXDOHashtable(ItemNameOfChartCustomizing), System.Xml.XmlElement)

                        ' An item that already has a CHART_CUSTOMIZING param is left unchanged.
                        If Not lChartitem.SelectSingleNode("./bi:param[@name=""CHART_CUSTOMIZING""]", BINamespaceManager.xmlnsmgr) Is Nothing Then
                            Log.Debug.Fail("there was a chart customizing node in the 3.x format????")
                        ElseIf Not lchartCustomizing Is Nothing Then
                            ' The new param is created in the page's bi namespace with the bi
                            ' prefix.
                            Dim lXMLElementfo As System.Xml.XmlElement = lChartitem.OwnerDocument.CreateElement("bi", "param", "http://xml.sap.com/2005/01/bi/wad/bisp")

                            lXMLElementfo.SetAttribute("name", "CHART_CUSTOMIZING")
                            lChartitem.AppendChild(lXMLElementfo)

                            Dim lSAPChartCustomizing As System.Xml.XmlElement = ApplyPrefixAndNamespaceToSAPChartCustomizing(lchartCustomizing, _
                                                                                                                        lChartitem)
                            lXMLElementfo.AppendChild(lSAPChartCustomizing)
                            ' Only element children are copied, through
                            ' CloneNodesAndAddThemBelowXmlElement, because the parsed customizing
                            ' belongs to another document.
                            For Each lChildNode As System.Xml.XmlNode In lchartCustomizing.ChildNodes
                                If TypeOf (lChildNode) Is System.Xml.XmlElement Then
                                    CloneNodesAndAddThemBelowXmlElement(lSAPChartCustomizing, CType(lChildNode, System.Xml.XmlElement))
                                Else
                                    Log.Debug.Fail("chart customizing node should only have xml.xmlelement type children but has not?!?")
                                End If
                            Next

                        End If


                    Next

                End If
            End If
        End If

    End Sub
    ''' <summary>
    ''' Delegates to BExXMLShared.CopyExternalNodeAndAddBelow to add the element from the chart
    ''' customizing document below the given parent, passing the three False flags as they stand.
    ''' </summary>
    Private Sub CloneNodesAndAddThemBelowXmlElement(ByRef iParentXmlElement As System.Xml.XmlElement, ByRef iToCloneXmlElement As System.Xml.XmlElement)
        BExXMLShared.CopyExternalNodeAndAddBelow(iParentXmlElement, iToCloneXmlElement, False, False, False)
    End Sub
End Class
End Namespace
