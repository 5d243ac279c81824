' Stand-in for the host program's common library: XML documents and XSLT
' (com.sap.bi.et.common.BExXMLServices: BExXMLDoc, BExXSLTArgumentList, BExXMLShared,
' BExXMLServiceException).
Imports System.IO
Imports System.Text
Imports System.Xml
Imports System.Xml.XPath
Imports System.Xml.Xsl

Namespace com.sap.bi.et.common.BExXMLServices

    ''' <summary>
    ''' An XmlDocument with the common library's conveniences: indented text, files named relative to
    ''' the trace root, XSLT transforms that return new documents, and a cache file that gives the
    ''' document a URN (its file name) for stylesheets and browsers.
    ''' </summary>
    Public Class BExXMLDoc
        Inherits XmlDocument

        Private mURN As String

        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' The document as indented text, without an XML declaration. Every top-level node is
        ''' written, each on its own lines.
        ''' </summary>
        Public Function ToIndentString() As String
            Dim lSettings As New XmlWriterSettings
            lSettings.Indent = True
            lSettings.IndentChars = "  "
            lSettings.OmitXmlDeclaration = True
            lSettings.ConformanceLevel = ConformanceLevel.Fragment
            lSettings.NewLineHandling = NewLineHandling.None
            Dim lSW As New StringWriter
            Using lWriter As XmlWriter = XmlWriter.Create(lSW, lSettings)
                For Each lNode As XmlNode In Me.ChildNodes
                    If lNode.NodeType = XmlNodeType.XmlDeclaration Then Continue For
                    lNode.WriteTo(lWriter)
                Next
            End Using
            Return lSW.ToString
        End Function

        ''' <summary>Loads the document from a file (a full name, or one relative to the current folder).</summary>
        Public Sub LoadFile(ByVal iFile As String)
            Try
                Me.Load(iFile)
            Catch e As Exception When TypeOf e Is XmlException OrElse TypeOf e Is IOException OrElse TypeOf e Is UnauthorizedAccessException
                Throw New BExXMLServiceException("Loading " & iFile & " failed: " & e.Message, e)
            End Try
            mURN = Path.GetFullPath(iFile)
        End Sub

        ''' <summary>
        ''' Writes the document to a file named relative to the trace root (as StringToFile does; a
        ''' full name is used as it is), indented when iIndent is True.
        ''' </summary>
        Public Sub ToFile(ByVal iFile As String, ByVal iIndent As Boolean)
            SaveTo(BExFileServices.TraceFullName(iFile), iIndent)
        End Sub

        ''' <summary>
        ''' Saves the document as UTF-8 (an empty document gives an empty file). Failures raise
        ''' BExXMLServiceException.
        ''' </summary>
        Private Sub SaveTo(ByVal iFullName As String, ByVal iIndent As Boolean)
            Try
                Dim lDir As String = Path.GetDirectoryName(iFullName)
                If Not String.IsNullOrEmpty(lDir) Then Directory.CreateDirectory(lDir)
                Dim lSettings As New XmlWriterSettings
                lSettings.Indent = iIndent
                lSettings.Encoding = New UTF8Encoding(False)
                lSettings.ConformanceLevel = ConformanceLevel.Auto
                Using lWriter As XmlWriter = XmlWriter.Create(iFullName, lSettings)
                    Me.Save(lWriter)
                End Using
            Catch e As Exception When TypeOf e Is XmlException OrElse TypeOf e Is IOException OrElse TypeOf e Is UnauthorizedAccessException _
                                      OrElse TypeOf e Is InvalidOperationException OrElse TypeOf e Is ArgumentException
                Throw New BExXMLServiceException("Writing " & iFullName & " failed: " & e.Message, e)
            End Try
        End Sub

        ''' <summary>
        ''' Makes sure the document is stored in a cache file under the trace root, so URN names a
        ''' file holding the current content. The file is rewritten on each call.
        ''' </summary>
        Public Sub AssureCached()
            If mURN Is Nothing OrElse Not mURN.StartsWith(CacheDir(), StringComparison.OrdinalIgnoreCase) Then
                mURN = Path.Combine(CacheDir(), Guid.NewGuid.ToString("N") & ".xml")
            End If
            SaveTo(mURN, False)
        End Sub

        ''' <summary>
        ''' The full file name the document was loaded from or cached in; a document that has
        ''' neither is cached first.
        ''' </summary>
        Public ReadOnly Property URN() As String
            Get
                If mURN Is Nothing Then AssureCached()
                Return mURN
            End Get
        End Property

        ''' <summary>The file: URL of a URN (a file name); other URLs are returned as they are.</summary>
        Public Function AsLocalURL(ByVal iURN As String) As String
            If String.IsNullOrEmpty(iURN) Then Return String.Empty
            If iURN.Contains("://") OrElse iURN.StartsWith("about:", StringComparison.OrdinalIgnoreCase) Then Return iURN
            Return New Uri(Path.GetFullPath(iURN)).AbsoluteUri
        End Function

        ''' <summary>
        ''' Runs the stylesheet on this document and returns the result as a new document (this
        ''' one is unchanged). The stylesheet may use document() and embedded script is off.
        ''' Failures raise BExXMLServiceException whose inner exception tells the cause; a stylesheet
        ''' that does not compile gives an inner XsltCompileException.
        ''' </summary>
        Public Function Transform(ByVal iXslt As BExXMLDoc, Optional ByVal iArgs As BExXSLTArgumentList = Nothing, Optional ByVal iFlags As Integer = 0) As BExXMLDoc
            If iXslt Is Nothing Then Throw New BExXMLServiceException("No stylesheet given", New ArgumentNullException("iXslt"))
            Dim lXslt As XslCompiledTransform = Compile(iXslt)
            Return Run(lXslt, iArgs)
        End Function

        ''' <summary>
        ''' Runs the stylesheet named by the rule (the full name of an .xsl file) and returns the
        ''' result as a new document.
        ''' </summary>
        Public Function TransformByRule(ByVal iRule As Object, ByVal iArgs As BExXSLTArgumentList) As BExXMLDoc
            Return Run(CompileRule(iRule), iArgs)
        End Function

        ''' <summary>Runs the stylesheet named by the rule and replaces this document's content with the result.</summary>
        Public Sub TransformInplaceByRule(ByVal iRule As Object, ByVal iArgs As BExXSLTArgumentList)
            Dim lResult As BExXMLDoc = TransformByRule(iRule, iArgs)
            Me.RemoveAll()
            For Each lNode As XmlNode In lResult.ChildNodes
                Me.AppendChild(Me.ImportNode(lNode, True))
            Next
        End Sub

        Private Shared Function CompileRule(ByVal iRule As Object) As XslCompiledTransform
            Dim lFile As String = If(iRule Is Nothing, Nothing, iRule.ToString)
            If String.IsNullOrEmpty(lFile) Then Throw New BExXMLServiceException("No transformation rule given", New ArgumentNullException("iRule"))
            Dim lDoc As New BExXMLDoc
            lDoc.LoadFile(lFile)
            Return Compile(lDoc)
        End Function

        ''' <summary>
        ''' A stylesheet loaded from a file keeps the file as its base URI, so xsl:include and
        ''' document() resolve relative names.
        ''' </summary>
        Private Shared Function Compile(ByVal iXslt As XmlDocument) As XslCompiledTransform
            Dim lXslt As New XslCompiledTransform
            Try
                lXslt.Load(iXslt, New XsltSettings(True, False), New XmlUrlResolver)
            Catch e As XsltCompileException
                Throw New BExXMLServiceException("The stylesheet does not compile: " & e.Message, e)
            Catch e As Exception When TypeOf e Is XsltException OrElse TypeOf e Is XmlException
                Throw New BExXMLServiceException("The stylesheet does not compile: " & e.Message, New XsltCompileException(e, iXslt.BaseURI, 0, 0))
            End Try
            Return lXslt
        End Function

        Private Function Run(ByVal iXslt As XslCompiledTransform, ByVal iArgs As BExXSLTArgumentList) As BExXMLDoc
            Dim lResult As New BExXMLDoc
            Try
                Dim lSW As New StringWriter
                Dim lSettings As XmlWriterSettings = iXslt.OutputSettings.Clone
                lSettings.ConformanceLevel = ConformanceLevel.Auto
                lSettings.OmitXmlDeclaration = True
                Using lWriter As XmlWriter = XmlWriter.Create(lSW, lSettings)
                    iXslt.Transform(New System.Xml.XPath.XPathDocument(New StringReader(Me.OuterXml)), If(iArgs Is Nothing, Nothing, iArgs.XsltArguments), lWriter, New XmlUrlResolver)
                End Using
                Dim lText As String = lSW.ToString
                If lText.Trim.Length > 0 Then lResult.LoadXml(lText)
            Catch e As Exception When TypeOf e Is XsltException OrElse TypeOf e Is XmlException OrElse TypeOf e Is IOException OrElse TypeOf e Is InvalidOperationException
                Throw New BExXMLServiceException("The transformation failed: " & e.Message, e)
            End Try
            Return lResult
        End Function

        Private Shared Function CacheDir() As String
            Dim lDir As String = Path.Combine(BExFileServices.GetTraceDirFullRoot(), "xmlcache")
            Directory.CreateDirectory(lDir)
            Return lDir & Path.DirectorySeparatorChar
        End Function

    End Class

    ''' <summary>
    ''' Parameters handed to a stylesheet: strings (AddParam) and XML files loaded as node sets
    ''' (AddFileParam). Parameters are in no namespace.
    ''' </summary>
    Public Class BExXSLTArgumentList

        Private ReadOnly mArgs As New XsltArgumentList

        Public Sub New()
        End Sub

        ''' <summary>Adds (or replaces) a string parameter.</summary>
        Public Sub AddParam(ByVal iName As String, ByVal iValue As String)
            mArgs.RemoveParam(iName, String.Empty)
            mArgs.AddParam(iName, String.Empty, If(iValue, String.Empty))
        End Sub

        ''' <summary>Loads the XML file and adds (or replaces) it as a node-set parameter (its root).</summary>
        Public Sub AddFileParam(ByVal iName As String, ByVal iFile As String)
            Dim lDoc As XPathDocument
            Try
                lDoc = New XPathDocument(iFile)
            Catch e As Exception When TypeOf e Is XmlException OrElse TypeOf e Is IOException OrElse TypeOf e Is UnauthorizedAccessException OrElse TypeOf e Is ArgumentException
                Throw New BExXMLServiceException("Loading parameter " & iName & " from " & iFile & " failed: " & e.Message, e)
            End Try
            mArgs.RemoveParam(iName, String.Empty)
            mArgs.AddParam(iName, String.Empty, lDoc.CreateNavigator)
        End Sub

        Friend ReadOnly Property XsltArguments() As XsltArgumentList
            Get
                Return mArgs
            End Get
        End Property

    End Class

    ''' <summary>Shared XML helpers.</summary>
    Public Class BExXMLShared

        ''' <summary>
        ''' Copies iNode (of any document) deeply, with its attributes, into iParent's document and
        ''' adds the copy below iParent. iIntoParentNamespace True puts the copied elements that are
        ''' in no namespace into iParent's namespace (with iParent's prefix); iWithComments False
        ''' leaves comments and processing instructions out of the copy; iAsFirst True puts the copy
        ''' before iParent's first child instead of after its last.
        ''' </summary>
        Public Shared Sub CopyExternalNodeAndAddBelow(ByVal iParent As XmlElement, ByVal iNode As XmlElement, _
                                                      ByVal iIntoParentNamespace As Boolean, _
                                                      ByVal iWithComments As Boolean, _
                                                      ByVal iAsFirst As Boolean)
            If iParent Is Nothing OrElse iNode Is Nothing Then Return
            Dim lCopy As XmlElement = CopyElement(iParent.OwnerDocument, iNode, iParent, iIntoParentNamespace, iWithComments)
            If iAsFirst AndAlso iParent.HasChildNodes Then
                iParent.InsertBefore(lCopy, iParent.FirstChild)
            Else
                iParent.AppendChild(lCopy)
            End If
        End Sub

        Private Shared Function CopyElement(ByVal iDoc As XmlDocument, ByVal iSource As XmlElement, ByVal iParent As XmlElement, _
                                            ByVal iIntoParentNamespace As Boolean, ByVal iWithComments As Boolean) As XmlElement
            Dim lCopy As XmlElement
            If iIntoParentNamespace AndAlso iSource.NamespaceURI.Length = 0 AndAlso iParent.NamespaceURI.Length > 0 Then
                lCopy = iDoc.CreateElement(iParent.Prefix, iSource.LocalName, iParent.NamespaceURI)
            Else
                lCopy = iDoc.CreateElement(iSource.Prefix, iSource.LocalName, iSource.NamespaceURI)
            End If
            For Each lAttr As XmlAttribute In iSource.Attributes
                lCopy.Attributes.Append(CType(iDoc.ImportNode(lAttr, True), XmlAttribute))
            Next
            For Each lChild As XmlNode In iSource.ChildNodes
                Select Case lChild.NodeType
                    Case XmlNodeType.Element
                        lCopy.AppendChild(CopyElement(iDoc, CType(lChild, XmlElement), iParent, iIntoParentNamespace, iWithComments))
                    Case XmlNodeType.Comment, XmlNodeType.ProcessingInstruction
                        If iWithComments Then lCopy.AppendChild(iDoc.ImportNode(lChild, True))
                    Case Else
                        lCopy.AppendChild(iDoc.ImportNode(lChild, True))
                End Select
            Next
            Return lCopy
        End Function

    End Class

    ''' <summary>A failure in the XML services; InnerException holds the cause.</summary>
    Public Class BExXMLServiceException
        Inherits Exception

        Public Sub New(ByVal iMessage As String)
            MyBase.New(iMessage)
        End Sub

        Public Sub New(ByVal iMessage As String, ByVal iInner As Exception)
            MyBase.New(iMessage, iInner)
        End Sub

    End Class

End Namespace
