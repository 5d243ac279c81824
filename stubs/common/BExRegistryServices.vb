' Stand-in for the host program's common library: settings in the registry
' (com.sap.bi.et.common.BExRegistryServices).
Imports Microsoft.Win32

Namespace com.sap.bi.et.common

    ''' <summary>
    ''' Settings kept in the current user's registry under Software\WADConv\&lt;section&gt;
    ''' (under Mono a per-user file store). A value that is missing or cannot be read gives the default.
    ''' </summary>
    Public Class BExRegistryServices

        Private Const cBaseKey As String = "Software\WADConv\"

        ''' <summary>Reads a string value, or iDefault.</summary>
        Public Shared Function RegistryGet(ByVal iSection As String, ByVal iName As String, ByVal iDefault As String) As String
            Dim lValue As Object = ReadValue(iSection, iName)
            If lValue Is Nothing Then Return iDefault
            Return lValue.ToString
        End Function

        ''' <summary>Reads an integer value, or iDefault when it is missing or not a number.</summary>
        Public Shared Function RegistryGetInt(ByVal iSection As String, ByVal iName As String, ByVal iDefault As Integer) As Integer
            Dim lValue As Object = ReadValue(iSection, iName)
            If lValue Is Nothing Then Return iDefault
            If TypeOf lValue Is Integer Then Return CInt(lValue)
            Dim lResult As Integer
            If Integer.TryParse(lValue.ToString, lResult) Then Return lResult
            Return iDefault
        End Function

        ''' <summary>Writes an integer value (the key is created when needed).</summary>
        Public Shared Sub RegistrySetInt(ByVal iSection As String, ByVal iName As String, ByVal iValue As Integer)
            Using lKey As RegistryKey = Registry.CurrentUser.CreateSubKey(cBaseKey & iSection)
                lKey.SetValue(iName, iValue, RegistryValueKind.DWord)
            End Using
        End Sub

        Private Shared Function ReadValue(ByVal iSection As String, ByVal iName As String) As Object
            Try
                Using lKey As RegistryKey = Registry.CurrentUser.OpenSubKey(cBaseKey & iSection)
                    If lKey Is Nothing Then Return Nothing
                    Return lKey.GetValue(iName)
                End Using
            Catch e As Exception When TypeOf e Is System.Security.SecurityException OrElse TypeOf e Is System.IO.IOException OrElse TypeOf e Is UnauthorizedAccessException
                BExTrace.WriteLine("REGISTRY", "reading " & iSection & "\" & iName & " failed: " & e.Message)
                Return Nothing
            End Try
        End Function

    End Class

End Namespace
