Imports com.sap.bi.et.common.appl
Imports com.sap.bi.et.common.BExSB

''' -----------------------------------------------------------------------------
''' Project	 : WEBAD
''' Class	 : WADConv.WADOutputFormat
''' 
''' -----------------------------------------------------------------------------
''' <summary>%define generally all output Formats</summary>
''' -----------------------------------------------------------------------------
Public Class WADOutputFormat
#Region "Member"

    ''' <summary>
    ''' Each value doubles as an index into the shared tables below and as the filter position, so
    ''' values and table order must stay in step.
    ''' </summary>
    Enum EnumFormats As Integer
        BISPUTF8 = 0
        BISPLENC = 1
        HTMLUTF8 = 2
        JSP11UTF8 = 3
        JSP11LENC = 4
        BW3xUTF8 = 5
        BW3xLENC = 6
        HTMLLENC = 8
    End Enum

    Shared smOutputConverterEnums(1) As WADConverterFactory.EnumWADOutputConversions
    ''' <summary>
    ''' The tables are parallel: entry n of each belongs to the format whose value is n.
    ''' </summary>
    Shared smDropDownStrings() As String = {"Bisp (UTF-8) ", "Bisp (Local Encoding) "}
    Shared smFileExtensions() As String = {".bisp", ".bisp"}
    ''' <summary>
    ''' Encoding.Default is the system ANSI code page, the "local encoding" in the list.
    ''' Encoding.UTF8 makes the writer emit a byte order mark.
    ''' </summary>
    Shared smEncoding() As System.Text.Encoding = {System.Text.Encoding.UTF8, System.Text.Encoding.Default}

    Private mValue As EnumFormats


#End Region

#Region "Constructor"
    Sub New(ByVal iEnumFormat As EnumFormats)
        mValue = iEnumFormat
    End Sub
#End Region

#Region "Methods"
    Public Shared Function FileExtension(ByVal iEnumFormat As EnumFormats) As String
        Return smFileExtensions(iEnumFormat)
    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>Gets the filename filter for a given template type</summary>
    ''' -----------------------------------------------------------------------------
    Public Shared Function FilterString(ByVal iEnumFormat As EnumFormats) As String
        Return smDropDownStrings(iEnumFormat)
    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>Gets a filename filer for the filesave dropdown</summary>
    ''' -----------------------------------------------------------------------------
    Public Shared Function FilterStrings() As String
        Dim strFilter As String = ""
        Dim en As Integer
        ' The loop is bounded by the extension table, so the description table needs at least as
        ' many entries. Result: "Bisp (UTF-8) |*.bisp|Bisp (Local Encoding) |*.bisp".
        For en = 0 To smFileExtensions.Length - 1
            If en = 0 Then
                strFilter = smDropDownStrings(en) & "|" & "*" & smFileExtensions(en)
            Else
                strFilter = strFilter & "|" & smDropDownStrings(en) & "|" & "*" & smFileExtensions(en)
            End If
        Next
        Return strFilter
    End Function

    Public Shared Function GetOutputConverterEnum(ByVal iEnumFormat As WADOutputFormat.EnumFormats) As WADConverterFactory.EnumWADOutputConversions
        Return smOutputConverterEnums(iEnumFormat)
    End Function

    Public Shared Function FilterIndex(ByVal iEnumFormat As WADOutputFormat.EnumFormats) As Integer
        Return iEnumFormat
    End Function
    Public Shared Function FilterIndex2OutputFormat(ByVal iInteger As Integer) As WADOutputFormat.EnumFormats
        Dim lFormat As WADOutputFormat.EnumFormats
        ' A number without an entry in the tables, such as 2, 7 or -1, falls back to BISPUTF8
        ' instead of throwing at the lookup.
        If iInteger >= 0 AndAlso iInteger < smFileExtensions.Length Then
            lFormat = CType(iInteger, WADOutputFormat.EnumFormats)
        Else
            lFormat = WADOutputFormat.EnumFormats.BISPUTF8
        End If
        Return lFormat
    End Function



    ''' -----------------------------------------------------------------------------
    ''' <summary>Does the Conversion and writes the output to a file</summary>
    ''' -----------------------------------------------------------------------------
    Public Shared Function ConvertToFile(ByVal iEnumFormat As EnumFormats, ByVal iStr As String, ByVal iFullFileName As String) As Boolean

        Dim lstro As String
        ' A format without an entry in the tables fails like a failed conversion. On a failed
        ' conversion no file is opened, so an existing file stays untouched.
        If iEnumFormat < 0 OrElse iEnumFormat >= smEncoding.Length Then Return (False)
        If Not WADConverterFactory.OutputConvert(GetOutputConverterEnum(iEnumFormat), iStr, lstro) Then
            Return (False)
        End If

        Try
            ' Append is False, so an existing file is overwritten.
            ' Using closes the file also when Write throws, so it is not left locked.
            Using lSw As New System.IO.StreamWriter(iFullFileName, False, smEncoding(iEnumFormat))
                lSw.Write(lstro)
            End Using
        Catch de As System.IO.DirectoryNotFoundException
            BExSBMgr.SetSBMessage(New BExSBMsgFileIOError(iFullFileName, de))
            Return (False)
        Catch pe As System.IO.PathTooLongException
            BExSBMgr.SetSBMessage(New BExSBMsgFileIOError(iFullFileName, pe))
            Return (False)
        Catch ioe As System.IO.IOException
            BExSBMgr.SetSBMessage(New BExSBMsgFileIOError(iFullFileName, ioe))
            Return (False)
        Catch ue As System.UnauthorizedAccessException
            BExSBMgr.SetSBMessage(New BExSBMsgFileIOError(iFullFileName, ue))
            Return (False)
        Catch e As Exception
            Log.Debug.Fail("IO EX ", "")
            BExSBMgr.SetSBMessage(New BExSBMsgFileIOError(iFullFileName, e))
            Return (False)
        End Try
        Return (True)
    End Function
#End Region

#Region "Properties"

    Shared sDefaultOutputFormat As EnumFormats = EnumFormats.BISPUTF8
    Public Shared Property DefaultOutputFormat() As EnumFormats
        Get
            Return sDefaultOutputFormat
        End Get
        Set(ByVal Value As EnumFormats)
            sDefaultOutputFormat = Value
            ' The setter writes the registry at once, so the choice survives a restart.
            com.sap.bi.et.common.BExRegistryServices.RegistrySetInt("WAD", "OUTPUTFORMAT", Value)
        End Set
    End Property

    ''' <summary>
    ''' Runs once before first use of the class and replaces the initial value. BISPUTF8 is the
    ''' default passed to the read and is also used if the read throws or gives a format without
    ''' an entry in the tables.
    ''' </summary>
    Shared Sub New()
        Try
            sDefaultOutputFormat = FilterIndex2OutputFormat(com.sap.bi.et.common.BExRegistryServices.RegistryGetInt("WAD", "OUTPUTFORMAT", EnumFormats.BISPUTF8))
        Catch
            sDefaultOutputFormat = EnumFormats.BISPUTF8
        End Try

    End Sub

#End Region

End Class
