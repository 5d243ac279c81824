''' <summary>
''' The step log: CONVERSIONSTEP holds one row per logged match or event of a step, CONVERSIONSUMMARY
''' the summary of a conversion.
''' </summary>
Public Class CONVERSIONLOG
    Inherits DataSet

    ''' <summary>
    ''' Adds the step table first and the summary table second, so Tables(0) is CONVERSIONSTEP and
    ''' Tables(1) is CONVERSIONSUMMARY; DataSetName names the DataSet in its XML form.
    ''' </summary>
    Public Sub New()
        DataSetName = "CONVERSIONLOG"
        Tables.Add(New CONVERSIONSTEPDataTable)
        Tables.Add(New CONVERSIONSUMMARYDataTable)
    End Sub

    ''' <summary>
    ''' A typed step table: the NewRowFromBuilder override makes every row it creates, whether
    ''' through NewRow or this class's NewCONVERSIONSTEPRow, a CONVERSIONSTEPRow.
    ''' </summary>
    Public Class CONVERSIONSTEPDataTable
        Inherits DataTable

        Public Sub New()
            MyBase.New("CONVERSIONSTEP")
            ' Each column name must match the string its row property indexes; the step detail
            ' form also filters on STEPID and sorts on NO, so renaming these breaks both.
            Columns.Add("STEPID", GetType(String))
            Columns.Add("STEPNO", GetType(Integer))
            Columns.Add("NO", GetType(Integer))
            Columns.Add("APOS", GetType(Integer))
            Columns.Add("LINE", GetType(Integer))
            Columns.Add("POS", GetType(Integer))
            Columns.Add("LEN", GetType(Integer))
            Columns.Add("COMMENT", GetType(String))
            Columns.Add("STATE", GetType(String))
            Columns.Add("MATCHVALUE", GetType(String))
            Columns.Add("AFTER", GetType(String))
            Columns.Add("PRIOR", GetType(String))
        End Sub

        ''' <summary>
        ''' The cast holds because NewRow builds its rows through NewRowFromBuilder below; the row
        ''' stays detached until it is added to Rows.
        ''' </summary>
        Public Function NewCONVERSIONSTEPRow() As CONVERSIONSTEPRow
            Return CType(NewRow(), CONVERSIONSTEPRow)
        End Function

        ''' <summary>
        ''' DataTable calls this for each new row, including rows built while loading data, so all
        ''' rows of this table are CONVERSIONSTEPRow.
        ''' </summary>
        Protected Overrides Function NewRowFromBuilder(ByVal iBuilder As DataRowBuilder) As DataRow
            Return New CONVERSIONSTEPRow(iBuilder)
        End Function

        ''' <summary>
        ''' Reports the row class to DataTable, which uses it when it makes arrays of rows.
        ''' </summary>
        Protected Overrides Function GetRowType() As System.Type
            Return GetType(CONVERSIONSTEPRow)
        End Function
    End Class

    Public Class CONVERSIONSTEPRow
        Inherits DataRow

        ''' <summary>
        ''' Friend, so rows come only from the table's builder, never from outside code.
        ''' </summary>
        Friend Sub New(ByVal iBuilder As DataRowBuilder)
            MyBase.New(iBuilder)
        End Sub

        Public Property STEPID() As String
            Get
                ' No column sets a default, so a field never written holds DBNull, and CStr of
                ' DBNull throws InvalidCastException; every string getter here behaves the same
                ' way.
                Return CStr(Me("STEPID"))
            End Get
            Set(ByVal Value As String)
                Me("STEPID") = Value
            End Set
        End Property

        Public Property STEPNO() As Integer
            Get
                ' CInt of an unset DBNull field throws too, so each integer column must be written
                ' before it is read.
                Return CInt(Me("STEPNO"))
            End Get
            Set(ByVal Value As Integer)
                Me("STEPNO") = Value
            End Set
        End Property

        Public Property NO() As Integer
            Get
                Return CInt(Me("NO"))
            End Get
            Set(ByVal Value As Integer)
                Me("NO") = Value
            End Set
        End Property

        Public Property APOS() As Integer
            Get
                Return CInt(Me("APOS"))
            End Get
            Set(ByVal Value As Integer)
                Me("APOS") = Value
            End Set
        End Property

        Public Property LINE() As Integer
            Get
                Return CInt(Me("LINE"))
            End Get
            Set(ByVal Value As Integer)
                Me("LINE") = Value
            End Set
        End Property

        Public Property POS() As Integer
            Get
                Return CInt(Me("POS"))
            End Get
            Set(ByVal Value As Integer)
                Me("POS") = Value
            End Set
        End Property

        Public Property LEN() As Integer
            Get
                Return CInt(Me("LEN"))
            End Get
            Set(ByVal Value As Integer)
                Me("LEN") = Value
            End Set
        End Property

        Public Property COMMENT() As String
            Get
                Return CStr(Me("COMMENT"))
            End Get
            Set(ByVal Value As String)
                Me("COMMENT") = Value
            End Set
        End Property

        Public Property STATE() As String
            Get
                Return CStr(Me("STATE"))
            End Get
            Set(ByVal Value As String)
                Me("STATE") = Value
            End Set
        End Property

        Public Property MATCHVALUE() As String
            Get
                Return CStr(Me("MATCHVALUE"))
            End Get
            Set(ByVal Value As String)
                Me("MATCHVALUE") = Value
            End Set
        End Property

        Public Property AFTER() As String
            Get
                Return CStr(Me("AFTER"))
            End Get
            Set(ByVal Value As String)
                Me("AFTER") = Value
            End Set
        End Property

        Public Property PRIOR() As String
            Get
                Return CStr(Me("PRIOR"))
            End Get
            Set(ByVal Value As String)
                Me("PRIOR") = Value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Declares no columns, so a row added here carries no fields until columns are added to the
    ''' table.
    ''' </summary>
    Public Class CONVERSIONSUMMARYDataTable
        Inherits DataTable

        Public Sub New()
            MyBase.New("CONVERSIONSUMMARY")
        End Sub
    End Class

End Class
