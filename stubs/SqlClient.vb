' Stand-in for SQL Server and its client: hands the T-SQL that the project sends on to SQLite
' (Data Source=file). Only the members and the T-SQL forms that the project uses are here.
Namespace System.Data.SqlClient

    ''' <summary>
    ''' SqlClient gives SqlException no public constructor; this one is built from a SQLite error
    ''' and carries its message.
    ''' </summary>
    Public Class SqlException
        Inherits DbException

        Public Sub New(ByVal inner As SqliteException)
            MyBase.New(inner.Message, inner)
        End Sub
    End Class

    Public Class SqlConnection
        Friend ReadOnly Inner As New SqliteConnection()

        Public Property ConnectionString As String
            Get
                Return Inner.ConnectionString
            End Get
            Set(ByVal value As String)
                Inner.ConnectionString = value
            End Set
        End Property

        Public ReadOnly Property State As ConnectionState
            Get
                Return Inner.State
            End Get
        End Property

        Public Sub Open()
            Inner.Open()
        End Sub

        ' Closing with a transaction open rolls it back.
        Public Sub Close()
            Inner.Close()
        End Sub

        Public Function CreateCommand() As SqlCommand
            Return New SqlCommand("", Me)
        End Function

        ''' <summary>
        ''' transactionName is ignored here, while SqlClient gives the transaction that name.
        ''' </summary>
        Public Function BeginTransaction(ByVal iso As IsolationLevel, ByVal transactionName As String) As SqlTransaction
            Return New SqlTransaction With {.Connection = Me, .Inner = Inner.BeginTransaction(iso)}
        End Function
    End Class

    Public Class SqlTransaction
        Friend Inner As SqliteTransaction
        Public Property Connection As SqlConnection

        Public Sub Commit()
            Inner.Commit()
        End Sub

        ' As in SQL Server, a rollback to the transaction's own name undoes the whole transaction.
        Public Sub Rollback(ByVal transactionName As String)
            Try
                Inner.Rollback()
            Catch ex As SqliteException
                Throw New SqlException(ex)
            End Try
        End Sub
    End Class

    Public Class SqlParameterCollection
        Inherits Dictionary(Of String, Object)

        Public Sub New()
            MyBase.New(StringComparer.OrdinalIgnoreCase)
        End Sub

        Public Sub AddWithValue(ByVal parameterName As String, ByVal value As Object)
            ' A name added twice replaces the earlier value in this dictionary, while SqlClient's
            ' collection would hold a second parameter. This one also returns nothing, where
            ' SqlClient returns the new SqlParameter.
            Me(parameterName) = value
        End Sub
    End Class

    Public Class SqlCommand
        Public Property Connection As SqlConnection
        Public Property Transaction As SqlTransaction
        Public Property CommandText As String
        Public ReadOnly Property Parameters As New SqlParameterCollection

        Public Sub New()
        End Sub

        Public Sub New(ByVal cmdText As String, ByVal connection As SqlConnection)
            CommandText = cmdText
            Me.Connection = connection
        End Sub

        Public Function ExecuteNonQuery() As Integer
            Dim rows As Integer = 0
            Execute(Sub(c) rows += c.ExecuteNonQuery())
            Return rows
        End Function

        Public Function ExecuteReader() As SqlDataReader
            Return ExecuteReader(CommandBehavior.Default)
        End Function

        ' With CommandBehavior.CloseConnection, closing the reader closes the connection.
        Public Function ExecuteReader(ByVal behavior As CommandBehavior) As SqlDataReader
            Dim reader As SqliteDataReader = Nothing
            Execute(Sub(c) reader = c.ExecuteReader(behavior))
            Return New SqlDataReader(reader)
        End Function

        ' Runs a batch of statements that each start on a line of their own. DECLARE @X and SET @X = (...)
        ' keep the variable for the later statements; variables and parameters match without regard to case.
        Private Sub Execute(ByVal run As Action(Of SqliteCommand))
            Dim values As New Dictionary(Of String, Object)(Parameters, StringComparer.OrdinalIgnoreCase)
            Try
                ' Each piece of the split batch runs as its own SQLite command, where SQL Server
                ' receives the whole batch at once. A statement is only split off when it starts a
                ' line.
                For Each statement In Regex.Split(CommandText, "^(?=[ \t]*(?:DECLARE|INSERT|UPDATE|DELETE|SET[ \t]+@)\b)", RegexOptions.Multiline Or RegexOptions.IgnoreCase)
                    Dim declared = Regex.Match(statement, "^\s*DECLARE\s+(@\w+)", RegexOptions.IgnoreCase)
                    Dim assigned = Regex.Match(statement, "^\s*SET\s+(@\w+)\s*=(.*)$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
                    If declared.Success Then
                        values(declared.Groups(1).Value) = DBNull.Value
                    ElseIf assigned.Success Then
                        values(assigned.Groups(1).Value) = If(Command("SELECT " & assigned.Groups(2).Value, values).ExecuteScalar(), DBNull.Value)
                    ElseIf statement.Trim() <> "" Then
                        run(Command(statement, values))
                    End If
                Next
            Catch ex As SqliteException
                Throw New SqlException(ex)
            End Try
        End Sub

        Private Function Command(ByVal sql As String, ByVal values As Dictionary(Of String, Object)) As SqliteCommand
            Dim c = Connection.Inner.CreateCommand()
            c.Transaction = Transaction?.Inner
            c.CommandText = Translate(sql)
            For Each name In Regex.Matches(c.CommandText, "@\w+").Select(Function(m) m.Value).Distinct()
                If values.ContainsKey(name) Then c.Parameters.AddWithValue(name, If(values(name), DBNull.Value))
            Next
            Return c
        End Function

        ' The T-SQL forms that the project uses, in SQLite's words; string literals are left as they are.
        ' A + beside a string literal joins strings; any other + adds.
        Private Shared Function Translate(ByVal sql As String) As String
            Dim parts = Regex.Split(sql, "('(?:[^']|'')*')")
            For i = 0 To parts.Length - 1 Step 2
                Dim s = Regex.Replace(parts(i), "\bISNULL\s*\(", "IFNULL(", RegexOptions.IgnoreCase)
                s = Regex.Replace(s, "\bGETDATE\s*\(\s*\)", "datetime('now', 'localtime')", RegexOptions.IgnoreCase)
                s = Regex.Replace(s, "\bCONVERT\s*\(\s*VARCHAR\s*\(\s*\d+\s*\)\s*,\s*([\w.]+)\s*,\s*103\s*\)", "strftime('%d/%m/%Y', $1)", RegexOptions.IgnoreCase)
                If i > 0 Then s = Regex.Replace(s, "^\s*\+", " ||")
                If i < parts.Length - 1 Then s = Regex.Replace(s, "\+\s*$", "|| ")
                parts(i) = s
            Next
            Return String.Concat(parts)
        End Function
    End Class

    Public Class SqlDataReader
        Friend ReadOnly Inner As SqliteDataReader

        Friend Sub New(ByVal reader As SqliteDataReader)
            Inner = reader
        End Sub

        Public Function Read() As Boolean
            Return Inner.Read()
        End Function

        Public ReadOnly Property HasRows As Boolean
            Get
                Return Inner.HasRows
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal name As String) As Object
            Get
                Return Inner(name)
            End Get
        End Property

        Public Sub Close()
            Inner.Close()
        End Sub
    End Class

    Public Class SqlDataAdapter
        Public Property SelectCommand As SqlCommand

        Public Sub New()
        End Sub

        Public Sub New(ByVal selectCommandText As String, ByVal selectConnection As SqlConnection)
            SelectCommand = New SqlCommand(selectCommandText, selectConnection)
        End Sub

        Public Sub New(ByVal selectCommand As SqlCommand)
            Me.SelectCommand = selectCommand
        End Sub

        Public Function Fill(ByVal dataSet As DataSet) As Integer
            Return Fill(If(dataSet.Tables("Table"), dataSet.Tables.Add("Table")))
        End Function

        ' Numbers come as Decimal, as from SQL Server's numeric columns, so that a column whose first row
        ' is a whole number keeps the decimals of the later rows; a column takes the type of its first value.
        Public Function Fill(ByVal dataTable As DataTable) As Integer
            Dim rows As New List(Of Object())
            Using reader = SelectCommand.ExecuteReader().Inner
                While reader.Read()
                    Dim values(reader.FieldCount - 1) As Object
                    For i = 0 To values.Length - 1
                        Dim value = reader.GetValue(i)
                        values(i) = If(TypeOf value Is Long OrElse TypeOf value Is Double, Convert.ToDecimal(value), value)
                    Next
                    rows.Add(values)
                End While
                For i = 0 To reader.FieldCount - 1
                    Dim ordinal = i
                    Dim first = rows.Select(Function(r) r(ordinal)).FirstOrDefault(Function(v) v IsNot DBNull.Value)
                    If Not dataTable.Columns.Contains(reader.GetName(i)) Then dataTable.Columns.Add(reader.GetName(i), If(first?.GetType(), GetType(Object)))
                Next
                For Each values In rows
                    Dim row = dataTable.NewRow()
                    For i = 0 To values.Length - 1
                        row(reader.GetName(i)) = values(i)
                    Next
                    dataTable.Rows.Add(row)
                Next
            End Using
            Return rows.Count
        End Function
    End Class
End Namespace
