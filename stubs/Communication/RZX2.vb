' Stand-in for the host program's backend server function group RZX2 (com.sap.bi.et.Communication.RZX2): the
' proxy of RZX2_MIG3X70_DATA_GET and RZX2_TEMPLATE_GET with their typed tables. It serves the calls from the
' local repository folder named by WAD_SERVER_REPOSITORY (layout: see CommunicationFactory.vb).

Imports System.IO
Imports System.Xml

Namespace com.sap.bi.et.Communication.RZX2

    ''' <summary>
    ''' Proxy of the function group RZX2, answering from the repository folder.
    ''' </summary>
    Public Class RZX2Proxy

        ''' <summary>Length of one blob data line; every blob is padded up to the next multiple of it.</summary>
        Friend Const BlobLineLength As Integer = 255

        ''' <summary>
        ''' Returns the migration stylesheet fragments mig/data1.xsl ... mig/data9.xsl of the repository, in the
        ''' order of the parameters. A missing fragment stays Nothing. RetCode (and Msgs.RETCODE) is 0, or 1 with a
        ''' message when there is no repository.
        ''' </summary>
        Public Sub RZX2_MIG3X70_DATA_GET(ByRef XSLTLowRFC As String, ByRef XSLTHighRFC As String, _
                                         ByRef XSLTTransformRFC As String, ByRef XSLTFinalizerRFC As String, _
                                         ByRef XSLTTemplatePropertiesRFC As String, ByRef XSLTAttrsRFC As String, _
                                         ByRef XSLTLowFILE As String, ByRef XSLTHighFILE As String, _
                                         ByRef XSLTTransformFILE As String, ByRef Message As String, _
                                         ByRef RetCode As Integer, ByRef Msgs As BICS_PROV_T_MESSAGE)
            If Msgs Is Nothing Then Msgs = New BICS_PROV_T_MESSAGE
            Msgs.Clear()
            Dim lFragments(8) As String
            Dim lStrRepository As String = CommunicationFactory.RepositoryFolder
            If lStrRepository Is Nothing Then
                Message = "No server connection: " & CommunicationFactory.RepositorySetting & " names no repository folder."
                Msgs.AddMessage("E", "001", Message)
                RetCode = 1
            Else
                For lIndex As Integer = 0 To 8
                    Dim lStrFile As String = Path.Combine(Path.Combine(lStrRepository, "mig"), "data" & (lIndex + 1).ToString & ".xsl")
                    If File.Exists(lStrFile) Then lFragments(lIndex) = File.ReadAllText(lStrFile)
                Next
                Message = ""
                RetCode = 0
            End If
            XSLTLowRFC = lFragments(0)
            XSLTHighRFC = lFragments(1)
            XSLTTransformRFC = lFragments(2)
            XSLTFinalizerRFC = lFragments(3)
            XSLTTemplatePropertiesRFC = lFragments(4)
            XSLTAttrsRFC = lFragments(5)
            XSLTLowFILE = lFragments(6)
            XSLTHighFILE = lFragments(7)
            XSLTTransformFILE = lFragments(8)
            Msgs.RETCODE = RetCode
        End Sub

        ''' <summary>
        ''' Creates the nine empty tables of RZX2_TEMPLATE_GET. Needs no server.
        ''' </summary>
        Public Sub RZX2_TEMPLATE_GET_CreateTables(ByRef eItParams As RSZW_IPAR_TMPLGETTable, _
                                                  ByRef eTemplate As RSZW_TEMPLATETable, _
                                                  ByRef eBlobData As RSZW_BLOBDATATable, _
                                                  ByRef eBlobInfo As RSZW_BLOBINFOTable, _
                                                  ByRef eItem As RSZW_ITEMTable, _
                                                  ByRef eItemAttr As RSZW_ITEMATTRTable, _
                                                  ByRef eItemBlobData As RSZW_BLOBDATATable, _
                                                  ByRef eItemBlobInfo As RSZW_BLOBINFOTable, _
                                                  ByRef eEtParams As RSZW_EPAR_TMPLGETTable)
            eItParams = New RSZW_IPAR_TMPLGETTable
            eTemplate = New RSZW_TEMPLATETable
            eBlobData = New RSZW_BLOBDATATable
            eBlobInfo = New RSZW_BLOBINFOTable
            eItem = New RSZW_ITEMTable
            eItemAttr = New RSZW_ITEMATTRTable
            eItemBlobData = New RSZW_BLOBDATATable
            eItemBlobInfo = New RSZW_BLOBINFOTable
            eEtParams = New RSZW_EPAR_TMPLGETTable
        End Sub

        ''' <summary>
        ''' Reads the stored template whose TMPLID is in the first row of iItParams: its library items into eItem
        ''' (ITEMID, REN_NAME) and its blobs into eBlobInfo (BLOBID, BLOBLEN) and eBlobData. The blobs are put back
        ''' to back in eBlobInfo order, each followed by 255 - (BLOBLEN Mod 255) zero bytes, and the whole is cut
        ''' into LINE rows of 255 bytes. An unknown template, or no repository, gives empty tables and a message;
        ''' a found one gives an empty message.
        ''' </summary>
        Public Sub RZX2_TEMPLATE_GET(ByRef eNProv As Integer, ByRef eMessage As String, _
                                     ByRef iItParams As RSZW_IPAR_TMPLGETTable, _
                                     ByRef eTemplate As RSZW_TEMPLATETable, _
                                     ByRef eBlobData As RSZW_BLOBDATATable, _
                                     ByRef eBlobInfo As RSZW_BLOBINFOTable, _
                                     ByRef eItem As RSZW_ITEMTable, _
                                     ByRef eItemAttr As RSZW_ITEMATTRTable, _
                                     ByRef eItemBlobData As RSZW_BLOBDATATable, _
                                     ByRef eItemBlobInfo As RSZW_BLOBINFOTable, _
                                     ByRef eEtParams As RSZW_EPAR_TMPLGETTable)
            If iItParams Is Nothing Then iItParams = New RSZW_IPAR_TMPLGETTable
            Dim lItParamsUnused As RSZW_IPAR_TMPLGETTable = Nothing
            RZX2_TEMPLATE_GET_CreateTables(lItParamsUnused, eTemplate, eBlobData, eBlobInfo, eItem, eItemAttr, eItemBlobData, eItemBlobInfo, eEtParams)
            eNProv = 0

            Dim lStrTemplateId As String = Nothing
            If iItParams.Count > 0 AndAlso Not iItParams(0) Is Nothing Then lStrTemplateId = iItParams(0).TMPLID
            Dim lStrRepository As String = CommunicationFactory.RepositoryFolder
            If lStrRepository Is Nothing Then
                eMessage = "No server connection: " & CommunicationFactory.RepositorySetting & " names no repository folder."
                Return
            End If
            Dim lStrTemplateFolder As String = FindTemplateFolder(lStrRepository, lStrTemplateId)
            If lStrTemplateFolder Is Nothing Then
                eMessage = "Template '" & lStrTemplateId & "' does not exist."
                Return
            End If

            ReadItems(Path.Combine(lStrTemplateFolder, "items.xml"), eItem)
            ReadBlobs(Path.Combine(lStrTemplateFolder, "blobs"), eBlobInfo, eBlobData)
            eMessage = ""
        End Sub

        ''' <summary>
        ''' Folder templates/iTemplateId of the repository (the name compared without case), or Nothing.
        ''' </summary>
        Private Shared Function FindTemplateFolder(ByVal iRepository As String, ByVal iTemplateId As String) As String
            If iTemplateId Is Nothing OrElse iTemplateId.Trim.Length = 0 Then Return Nothing
            Dim lStrTemplates As String = Path.Combine(iRepository, "templates")
            If Not Directory.Exists(lStrTemplates) Then Return Nothing
            For Each lStrFolder As String In Directory.GetDirectories(lStrTemplates)
                If String.Compare(Path.GetFileName(lStrFolder), iTemplateId.Trim, StringComparison.OrdinalIgnoreCase) = 0 Then
                    Return lStrFolder
                End If
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' Adds one row per item element of items.xml (attributes ITEMID and REN_NAME). A missing file adds none.
        ''' </summary>
        Private Shared Sub ReadItems(ByVal iFile As String, ByVal eItem As RSZW_ITEMTable)
            If Not File.Exists(iFile) Then Return
            Dim lDoc As New XmlDocument
            lDoc.Load(iFile)
            For Each lElement As XmlElement In lDoc.SelectNodes("/items/item")
                Dim lRow As New RSZW_ITEM
                lRow.ITEMID = lElement.GetAttribute("ITEMID")
                lRow.REN_NAME = lElement.GetAttribute("REN_NAME")
                eItem.Add(lRow)
            Next
        End Sub

        ''' <summary>
        ''' Adds one blob per file of the blobs folder, in file name order: BLOBID is the file name without its
        ''' extension, the content the file's bytes without a UTF-8 byte order mark.
        ''' </summary>
        Private Shared Sub ReadBlobs(ByVal iFolder As String, ByVal eBlobInfo As RSZW_BLOBINFOTable, ByVal eBlobData As RSZW_BLOBDATATable)
            If Not Directory.Exists(iFolder) Then Return
            Dim lFiles() As String = Directory.GetFiles(iFolder)
            Array.Sort(lFiles, StringComparer.Ordinal)
            Dim lBuffer As New MemoryStream
            For Each lStrFile As String In lFiles
                Dim lBytes() As Byte = File.ReadAllBytes(lStrFile)
                Dim lIntStart As Integer = 0
                If lBytes.Length >= 3 AndAlso lBytes(0) = &HEF AndAlso lBytes(1) = &HBB AndAlso lBytes(2) = &HBF Then lIntStart = 3
                Dim lInfo As New RSZW_BLOBINFO
                lInfo.BLOBID = Path.GetFileNameWithoutExtension(lStrFile)
                lInfo.BLOBLEN = lBytes.Length - lIntStart
                eBlobInfo.Add(lInfo)
                lBuffer.Write(lBytes, lIntStart, lInfo.BLOBLEN)
                ' The padding is what the reading side skips: an exact multiple of the line length gets a full line.
                Dim lPadding(BlobLineLength - (lInfo.BLOBLEN Mod BlobLineLength) - 1) As Byte
                lBuffer.Write(lPadding, 0, lPadding.Length)
            Next
            Dim lAll() As Byte = lBuffer.ToArray
            For lIntOffset As Integer = 0 To lAll.Length - 1 Step BlobLineLength
                Dim lRow As New RSZW_BLOBDATA
                lRow.LINE = New Byte(BlobLineLength - 1) {}
                Array.Copy(lAll, lIntOffset, lRow.LINE, 0, BlobLineLength)
                eBlobData.Add(lRow)
            Next
        End Sub

    End Class

    ''' <summary>Messages and return code of an RZX2 call.</summary>
    Public Class BICS_PROV_T_MESSAGE
        Inherits BICSMessageTable
    End Class

    ''' <summary>Import parameter row of RZX2_TEMPLATE_GET: the template asked for.</summary>
    Public Class RSZW_IPAR_TMPLGET
        Public TMPLID As String
    End Class

    ''' <summary>Table of RSZW_IPAR_TMPLGET rows.</summary>
    Public Class RSZW_IPAR_TMPLGETTable
        Inherits RFCTable(Of RSZW_IPAR_TMPLGET)
    End Class

    ''' <summary>Template header row (no column is read by the callers).</summary>
    Public Class RSZW_TEMPLATE
    End Class

    ''' <summary>Table of RSZW_TEMPLATE rows.</summary>
    Public Class RSZW_TEMPLATETable
        Inherits RFCTable(Of RSZW_TEMPLATE)
    End Class

    ''' <summary>One blob data line of 255 bytes.</summary>
    Public Class RSZW_BLOBDATA
        Public LINE As Byte()
    End Class

    ''' <summary>Table of RSZW_BLOBDATA rows.</summary>
    Public Class RSZW_BLOBDATATable
        Inherits RFCTable(Of RSZW_BLOBDATA)
    End Class

    ''' <summary>Blob directory row: the blob's name and its length in bytes without padding.</summary>
    Public Class RSZW_BLOBINFO
        Public BLOBID As String
        Public BLOBLEN As Integer
    End Class

    ''' <summary>Table of RSZW_BLOBINFO rows.</summary>
    Public Class RSZW_BLOBINFOTable
        Inherits RFCTable(Of RSZW_BLOBINFO)
    End Class

    ''' <summary>Library item row: the item's ID and its rendering class.</summary>
    Public Class RSZW_ITEM
        Public ITEMID As String
        Public REN_NAME As String
    End Class

    ''' <summary>Table of RSZW_ITEM rows.</summary>
    Public Class RSZW_ITEMTable
        Inherits RFCTable(Of RSZW_ITEM)
    End Class

    ''' <summary>Item attribute row (no column is read by the callers).</summary>
    Public Class RSZW_ITEMATTR
    End Class

    ''' <summary>Table of RSZW_ITEMATTR rows.</summary>
    Public Class RSZW_ITEMATTRTable
        Inherits RFCTable(Of RSZW_ITEMATTR)
    End Class

    ''' <summary>Export parameter row of RZX2_TEMPLATE_GET (no column is read by the callers).</summary>
    Public Class RSZW_EPAR_TMPLGET
    End Class

    ''' <summary>Table of RSZW_EPAR_TMPLGET rows.</summary>
    Public Class RSZW_EPAR_TMPLGETTable
        Inherits RFCTable(Of RSZW_EPAR_TMPLGET)
    End Class

End Namespace
