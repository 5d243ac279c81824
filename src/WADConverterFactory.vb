''' <summary>
''' Maps each output conversion kind to a converter type by its enum position, builds each converter
''' on first request through its parameterless constructor, and caches one instance per kind.
''' OutputConvert locks that instance, resets it, feeds in the text and returns its output only when
''' Convert reports Success.
''' </summary>
Public Class WADConverterFactory

    Public Enum EnumWADOutputConversions
        NOOP
        T2JSP11
        NIY
    End Enum

    ''' <summary>
    ''' The order must match EnumWADOutputConversions: NOOP is 0, T2JSP11 is 1 and NIY is 2.
    ''' </summary>
    Private Shared smOutputConverterTypes As System.Type() _
        = New System.Type() {GetType(NOOP.NOOPConverter10), _
                             GetType(T2JSP11.T2JSP11ConverterOut10), _
                             GetType(NIY.NIYConverter10)}
    Private Shared smOutputConverters As IWADConversion() = _
        CType(Array.CreateInstance(GetType(IWADConversion), _
                smOutputConverterTypes.Length), IWADConversion())

    Public Shared Function GetDefaultOutputConverter(ByVal iType As EnumWADOutputConversions) As IWADConversion
        Dim li As Integer = CType(iType, Integer)
        If smOutputConverters(li) Is Nothing Then smOutputConverters(li) = CreateConverter(iType)
        Return smOutputConverters(li)
    End Function

    Private Shared Function CreateConverter(ByVal iType As EnumWADOutputConversions) As IWADConversion
        Dim li As Integer = CType(iType, Integer)
        If li >= 0 AndAlso (smOutputConverterTypes.Length > li) Then
            Return CType(smOutputConverterTypes(li).GetConstructor(System.Type.EmptyTypes).Invoke(New Object() {}), _
                          IWADConversion)
        End If
        Return Nothing
    End Function

    Public Shared Function OutputConvert(ByVal iType As EnumWADOutputConversions, ByVal iStrIn As String, ByRef eStrOut As String) As Boolean
        Dim lConv As IWADConversion = GetDefaultOutputConverter(iType)
        ' Locking the shared instance keeps concurrent callers of the same kind from interleaving
        ' Reset, input and Convert.
        SyncLock lConv
            lConv.Reset()
            lConv.TextIN = iStrIn
            ' On failure, eStrOut keeps whatever value the caller passed in.
            If Not lConv.Convert() = IWADConversion.EnumConversionResult.Success Then Return False
            eStrOut = lConv.TextOut

        End SyncLock
        Return True
    End Function

End Class
