' Stand-in for the host program's common library: file services and the trace folder
' (com.sap.bi.et.common.BExFileServices).
Imports System.IO
Imports System.Text

Namespace com.sap.bi.et.common

    ''' <summary>
    ''' File services of the common library. Trace files go below the trace root: the folder named
    ''' by the environment variable WAD_TRACE_ROOT, or else the folder "wadtrace" under the temp
    ''' folder. Names relative to the root (as GetUniqueTraceDir returns them) are used by
    ''' StringToFile and BExXMLDoc.ToFile; StringToFileFN takes full names.
    ''' </summary>
    Public Class BExFileServices

        ''' <summary>The environment variable that names the trace root.</summary>
        Public Const TraceRootVariable As String = "WAD_TRACE_ROOT"

        Private Shared ReadOnly sLock As New Object
        Private Shared sUniqueCounter As Integer

        ''' <summary>
        ''' Full name of the trace root, ending with a directory separator. The folder is created if
        ''' it does not exist.
        ''' </summary>
        Public Shared Function GetTraceDirFullRoot() As String
            Dim lRoot As String = Environment.GetEnvironmentVariable(TraceRootVariable)
            If String.IsNullOrEmpty(lRoot) Then lRoot = Path.Combine(Path.GetTempPath(), "wadtrace")
            lRoot = Path.GetFullPath(lRoot)
            If Not lRoot.EndsWith(Path.DirectorySeparatorChar.ToString) Then lRoot &= Path.DirectorySeparatorChar
            Directory.CreateDirectory(lRoot)
            Return lRoot
        End Function

        ''' <summary>
        ''' Creates a new folder below the trace root, named after iName with a time stamp and a
        ''' counter, and returns its name relative to the root, ending with a separator.
        ''' </summary>
        Public Shared Function GetUniqueTraceDir(ByVal iName As String) As String
            Dim lRoot As String = GetTraceDirFullRoot()
            Dim lBase As String = SafeName(iName) & "_" & DateTime.Now.ToString("yyyyMMdd_HHmmss")
            SyncLock sLock
                Do
                    sUniqueCounter += 1
                    Dim lRel As String = lBase & "_" & sUniqueCounter.ToString("D4")
                    Dim lFull As String = Path.Combine(lRoot, lRel)
                    If Not Directory.Exists(lFull) AndAlso Not File.Exists(lFull) Then
                        Directory.CreateDirectory(lFull)
                        Return lRel & Path.DirectorySeparatorChar
                    End If
                Loop
            End SyncLock
        End Function

        ''' <summary>Full name of a name relative to the trace root; full names stay as they are.</summary>
        Friend Shared Function TraceFullName(ByVal iFile As String) As String
            If Path.IsPathRooted(iFile) Then Return iFile
            Return Path.Combine(GetTraceDirFullRoot(), iFile)
        End Function

        ''' <summary>Writes the text (UTF-8) to a file named relative to the trace root.</summary>
        Public Shared Sub StringToFile(ByVal iFile As String, ByVal iText As String)
            StringToFileFN(TraceFullName(iFile), iText)
        End Sub

        ''' <summary>Writes the text (UTF-8) to the file with the given full name; its folder is created.</summary>
        Public Shared Sub StringToFileFN(ByVal iFile As String, ByVal iText As String)
            Dim lDir As String = Path.GetDirectoryName(Path.GetFullPath(iFile))
            If Not String.IsNullOrEmpty(lDir) Then Directory.CreateDirectory(lDir)
            File.WriteAllText(iFile, If(iText, String.Empty), New UTF8Encoding(False))
        End Sub

        ''' <summary>
        ''' True when the file exists. A relative name is looked for in the current folder and then
        ''' in the application's base folder.
        ''' </summary>
        Public Shared Function FileExists(ByVal iFile As String) As Boolean
            If String.IsNullOrEmpty(iFile) Then Return False
            Return ResolveExisting(iFile) IsNot Nothing
        End Function

        ''' <summary>Reads the whole file (its byte order mark decides the encoding, else UTF-8).</summary>
        Public Shared Function FileToString(ByVal iFile As String) As String
            Dim lFull As String = ResolveExisting(iFile)
            If lFull Is Nothing Then Throw New FileNotFoundException("File not found: " & iFile, iFile)
            Return File.ReadAllText(lFull)
        End Function

        ''' <summary>Creates an empty temporary file and returns its full name.</summary>
        Public Shared Function GetTempFileNameFN() As String
            Return Path.GetTempFileName()
        End Function

        Private Shared Function ResolveExisting(ByVal iFile As String) As String
            If Path.IsPathRooted(iFile) Then Return If(File.Exists(iFile), iFile, Nothing)
            Dim lCandidate As String = Path.GetFullPath(iFile)
            If File.Exists(lCandidate) Then Return lCandidate
            lCandidate = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, iFile)
            If File.Exists(lCandidate) Then Return lCandidate
            Return Nothing
        End Function

        Private Shared Function SafeName(ByVal iName As String) As String
            If String.IsNullOrEmpty(iName) Then Return "trace"
            Dim lOut As New StringBuilder
            Dim lInvalid() As Char = Path.GetInvalidFileNameChars()
            For Each lChar As Char In iName
                lOut.Append(If(Array.IndexOf(lInvalid, lChar) >= 0 OrElse lChar = " "c, "_"c, lChar))
            Next
            Return lOut.ToString
        End Function

    End Class

End Namespace
