' Stand-in for the host program's backend server connection (com.sap.bi.et.Communication.CommunicationFactory).
' The real factory hands out function proxies of a live server connection. This stand-in serves the same calls
' from a local repository folder named by the environment variable WAD_SERVER_REPOSITORY.
'
' Repository layout (the folder the variable points at):
'   mig/data1.xsl ... mig/data9.xsl        migration stylesheet fragments of RZX2_MIG3X70_DATA_GET, in the order
'                                          the unconnected path reads data1.xsl ... data9.xsl. A missing file is
'                                          returned as Nothing (the identity transform).
'   templates/<TMPLID>/items.xml           library items of a stored template for RZX2_TEMPLATE_GET:
'                                          <items><item ITEMID="..." REN_NAME="..."/></items>
'   templates/<TMPLID>/blobs/<name>.xml    one blob of the template; BLOBID is the file name without extension
'                                          (the chart item's name), the content its chart customizing XML.
'
' The small repository in stubs/data/repository (copied to the build output as data/repository) holds:
'   TMPLID  "WADTEST_3X"
'   library item ITEMID "LIB_TABLE_1", REN_NAME "CL_RSR_WWW_ITEM_GRID"
'   chart item name (BLOBID) "CHART_1"
'   no migration fragments (all nine stay Nothing).

Imports System.IO

Namespace com.sap.bi.et.Communication

    ''' <summary>
    ''' Hands out the server function proxies. Connected is True while WAD_SERVER_REPOSITORY names an existing folder.
    ''' </summary>
    Public Class CommunicationFactory

        ''' <summary>Name of the environment variable that points at the repository folder.</summary>
        Public Const RepositorySetting As String = "WAD_SERVER_REPOSITORY"

        Private Shared oRZX2 As New Global.com.sap.bi.et.Communication.RZX2.RZX2Proxy
        Private Shared oRSWAD As New Global.com.sap.bi.et.Communication.RSWAD.RSWADProxy

        ''' <summary>
        ''' True when the setting points at an existing repository folder. It is read on every access.
        ''' </summary>
        Public Shared ReadOnly Property Connected() As Boolean
            Get
                Return Not RepositoryFolder Is Nothing
            End Get
        End Property

        ''' <summary>
        ''' Proxy of the function group RZX2 (migration stylesheets and stored templates).
        ''' </summary>
        Public Shared ReadOnly Property RZX2() As Global.com.sap.bi.et.Communication.RZX2.RZX2Proxy
            Get
                Return oRZX2
            End Get
        End Property

        ''' <summary>
        ''' Proxy of the function group RSWAD (web publishing service).
        ''' </summary>
        Public Shared ReadOnly Property RSWAD() As Global.com.sap.bi.et.Communication.RSWAD.RSWADProxy
            Get
                Return oRSWAD
            End Get
        End Property

        ''' <summary>
        ''' Full path of the repository folder, or Nothing when the setting is empty or names no folder.
        ''' A relative path is taken from the current folder, else from the application's base folder.
        ''' </summary>
        Friend Shared ReadOnly Property RepositoryFolder() As String
            Get
                Dim lStrSetting As String = Environment.GetEnvironmentVariable(RepositorySetting)
                If lStrSetting Is Nothing OrElse lStrSetting.Trim.Length = 0 Then Return Nothing
                lStrSetting = lStrSetting.Trim
                If Directory.Exists(lStrSetting) Then Return Path.GetFullPath(lStrSetting)
                If Not Path.IsPathRooted(lStrSetting) Then
                    Dim lStrBased As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, lStrSetting)
                    If Directory.Exists(lStrBased) Then Return Path.GetFullPath(lStrBased)
                End If
                Return Nothing
            End Get
        End Property

    End Class

End Namespace
