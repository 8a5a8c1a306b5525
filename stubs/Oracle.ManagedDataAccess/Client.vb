' Stand-in for Oracle's managed client (Oracle.ManagedDataAccess.Client), handing the work to PostgreSQL through Npgsql.
Imports System.Data
Imports System.Globalization
Imports Npgsql
Imports NpgsqlTypes
Imports Oracle.ManagedDataAccess.Types

Namespace Client

    Public Enum OracleDbType
        Varchar2 = 126
    End Enum

    Public Class OracleException
        Inherits Exception

        Public Sub New(message As String, inner As Exception)
            MyBase.New(message, inner)
        End Sub
    End Class

    ''' <summary>A connection. Every command on it joins its open transaction, as in Oracle's client.</summary>
    Public Class OracleConnection
        Implements IDisposable

        Friend ReadOnly Npg As NpgsqlConnection
        Friend CurrentTransaction As OracleTransaction

        Public Sub New(connectionString As String)
            Npg = New NpgsqlConnection(connectionString)
        End Sub

        Public ReadOnly Property State As ConnectionState
            Get
                Return Npg.State
            End Get
        End Property

        Public Sub Open()
            Npg.Open()
        End Sub

        Public Function BeginTransaction() As OracleTransaction
            CurrentTransaction = New OracleTransaction(Me, Npg.BeginTransaction())
            Return CurrentTransaction
        End Function

        Public Sub Close()
            If CurrentTransaction IsNot Nothing Then CurrentTransaction.Rollback()
            Npg.Close()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Close()
            Npg.Dispose()
        End Sub
    End Class

    Public Class OracleTransaction
        Implements IDisposable

        Private ReadOnly conn_ As OracleConnection
        Friend ReadOnly Npg As NpgsqlTransaction

        Friend Sub New(conn As OracleConnection, tx As NpgsqlTransaction)
            conn_ = conn
            Npg = tx
        End Sub

        Public ReadOnly Property Connection As OracleConnection
            Get
                Return conn_
            End Get
        End Property

        Private done_ As Boolean

        Public Sub Commit()
            Npg.Commit()
            Finish()
        End Sub

        Public Sub Rollback()
            If Not done_ Then Npg.Rollback()
            Finish()
        End Sub

        Private Sub Finish()
            done_ = True
            If conn_.CurrentTransaction Is Me Then conn_.CurrentTransaction = Nothing
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Rollback()
        End Sub
    End Class

    Public Class OracleParameter
        Public Property ParameterName As String
        Public Property OracleDbType As OracleDbType
        Public Property Size As Integer
        Public Property Value As Object
        Public Property Direction As ParameterDirection = ParameterDirection.Input

        Public Sub New(parameterName As String, type As OracleDbType, size As Integer)
            Me.ParameterName = parameterName
            Me.OracleDbType = type
            Me.Size = size
        End Sub
    End Class

    Public Class OracleParameterCollection
        Inherits System.Collections.ObjectModel.Collection(Of OracleParameter)

        Public Shadows Function Add(p As OracleParameter) As OracleParameter
            MyBase.Add(p)
            Return p
        End Function
    End Class

    ''' <summary>
    ''' A command. Parameters bind by position, as Oracle's client does unless BindByName is set: the
    ''' n-th placeholder in the text takes the n-th parameter, whatever its name.
    ''' </summary>
    Public Class OracleCommand
        Implements IDisposable

        Public Property CommandText As String
        Public Property Connection As OracleConnection
        Public ReadOnly Property Parameters As New OracleParameterCollection

        Public Sub New(commandText As String, connection As OracleConnection)
            Me.CommandText = commandText
            Me.Connection = connection
        End Sub

        Public Function ExecuteNonQuery() As Integer
            Return Run(Function(c)
                           Using r = c.ExecuteReader()
                               ReadReturning(r)
                               Do While r.NextResult()
                               Loop
                               ' Any negative count becomes 0 here, while Oracle's client returns
                               ' -1 for statements other than INSERT, UPDATE and DELETE.
                               Return Math.Max(r.RecordsAffected, 0)
                           End Using
                       End Function)
        End Function

        Public Function ExecuteScalar() As Object
            Return Run(Function(c)
                           Using r = c.ExecuteReader()
                               If r.FieldCount = 0 OrElse Not r.Read() Then Return Nothing
                               Return ToOracleValue(r, 0)
                           End Using
                       End Function)
        End Function

        ''' <summary>Fills a table with the rows of the query, column names upper-case as Oracle gives them.</summary>
        Friend Function FillTable(table As DataTable) As Integer
            Return Run(Function(c)
                           Using r = c.ExecuteReader()
                               If r.FieldCount = 0 Then Return 0
                               Dim schema = r.GetColumnSchema()
                               Dim cols As New List(Of DataColumn)
                               For i = 0 To r.FieldCount - 1
                                   ' Every column name is upper-cased, even a quoted lower-case
                                   ' alias, which Oracle's client returns with its case kept.
                                   Dim name = r.GetName(i).ToUpperInvariant()
                                   Dim col = table.Columns(name)
                                   If col Is Nothing Then col = table.Columns.Add(name, OracleFieldType(r.GetFieldType(i), schema(i).NumericPrecision, schema(i).NumericScale))
                                   cols.Add(col)
                               Next
                               Dim count = 0
                               Do While r.Read()
                                   Dim row = table.NewRow()
                                   For i = 0 To r.FieldCount - 1
                                       row(cols(i)) = If(r.IsDBNull(i), DBNull.Value, Convert.ChangeType(ToOracleValue(r, i), cols(i).DataType, CultureInfo.InvariantCulture))
                                   Next
                                   table.Rows.Add(row)
                                   count += 1
                               Loop
                               Return count
                           End Using
                       End Function)
        End Function

        ' NUMBER columns come back as Oracle's client types them: Int16/Int32/Int64 for NUMBER(p) by
        ' precision, Single/Double/Decimal for NUMBER(p,s), Decimal for NUMBER.
        Private Shared Function OracleFieldType(t As Type, precision As Integer?, scale As Integer?) As Type
            If t Is GetType(Decimal) AndAlso precision.HasValue AndAlso precision.Value > 0 Then
                Dim p = precision.Value
                If scale.GetValueOrDefault() = 0 Then
                    If p < 5 Then Return GetType(Short)
                    If p < 10 Then Return GetType(Integer)
                    If p < 19 Then Return GetType(Long)
                    Return GetType(Decimal)
                End If
                If p < 8 Then Return GetType(Single)
                If p < 16 Then Return GetType(Double)
                Return GetType(Decimal)
            End If
            If t Is GetType(Short) OrElse t Is GetType(Integer) OrElse t Is GetType(Long) OrElse t Is GetType(Single) OrElse t Is GetType(Double) Then Return GetType(Decimal)
            If t Is GetType(Date) OrElse t Is GetType(String) OrElse t Is GetType(Decimal) OrElse t Is GetType(Byte()) Then Return t
            Return GetType(String)
        End Function

        Private Shared Function ToOracleValue(r As NpgsqlDataReader, i As Integer) As Object
            If r.IsDBNull(i) Then Return DBNull.Value
            Dim v = r.GetValue(i)
            If TypeOf v Is Short OrElse TypeOf v Is Integer OrElse TypeOf v Is Long OrElse TypeOf v Is Single OrElse TypeOf v Is Double Then Return Convert.ToDecimal(v, CultureInfo.InvariantCulture)
            If TypeOf v Is Date OrElse TypeOf v Is String OrElse TypeOf v Is Decimal OrElse TypeOf v Is Byte() Then Return v
            If TypeOf v Is DateTimeOffset Then Return CType(v, DateTimeOffset).LocalDateTime
            Return Convert.ToString(v, CultureInfo.InvariantCulture)
        End Function

        Private outParams_ As New List(Of OracleParameter)

        Private Sub ReadReturning(r As NpgsqlDataReader)
            If outParams_.Count = 0 Then Return
            If Not r.Read() Then Return
            For i = 0 To Math.Min(outParams_.Count, r.FieldCount) - 1
                outParams_(i).Value = ToOracleValue(r, i)
            Next
        End Sub

        ' Runs the translated text with the parameters bound by position. Inside a transaction a
        ' failed statement is undone alone, as Oracle does, leaving the transaction usable.
        Private Function Run(Of T)(work As Func(Of NpgsqlCommand, T)) As T
            Dim prepared = OracleSql.Prepare(CommandText)
            Dim placeholders = prepared.InCount
            Dim outCount = prepared.OutCount
            If Parameters.Count < placeholders + outCount Then
                Throw New OracleException("ORA-01008: not all variables bound", Nothing)
            End If
            outParams_ = New List(Of OracleParameter)
            Dim tx = If(Connection.CurrentTransaction Is Nothing, Nothing, Connection.CurrentTransaction.Npg)
            Using c As New NpgsqlCommand(prepared.Text, Connection.Npg, tx)
                For i = 0 To placeholders - 1
                    Dim p = Parameters(i)
                    ' The parameter's OracleDbType, Size and Direction play no part in binding
                    ' here, while Oracle's client binds each value as its given OracleDbType.
                    Dim np As New NpgsqlParameter With {.NpgsqlDbType = NpgsqlDbType.Unknown}
                    np.Value = BindValue(p.Value)
                    c.Parameters.Add(np)
                Next
                For i = placeholders To placeholders + outCount - 1
                    outParams_.Add(Parameters(i))
                Next
                If tx IsNot Nothing Then tx.Save("oracle_stmt")
                Try
                    Dim result = work(c)
                    If tx IsNot Nothing Then tx.Release("oracle_stmt")
                    Return result
                Catch ex As PostgresException
                    If tx IsNot Nothing Then tx.Rollback("oracle_stmt")
                    ' The exception carries PostgreSQL's message text and no Oracle error number,
                    ' while Oracle's client gives an ORA- message and sets Number.
                    Throw New OracleException(ex.MessageText, ex)
                End Try
            End Using
        End Function

        ' Values go as text of unknown type, so the server types them from where they stand; an empty
        ' string is NULL, as in Oracle.
        Private Shared Function BindValue(v As Object) As Object
            If v Is Nothing OrElse TypeOf v Is DBNull Then Return DBNull.Value
            Dim s As String
            If TypeOf v Is Date Then
                s = CDate(v).ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)
            Else
                s = Convert.ToString(v, CultureInfo.InvariantCulture)
            End If
            If s = "" Then Return DBNull.Value
            Return s
        End Function

        ''' <summary>
        ''' Empty in this stub, unlike Oracle's client, whose Dispose releases the command's
        ''' resources.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class OracleDataAdapter
        Implements IDisposable

        Private ReadOnly cmd_ As OracleCommand

        Public Sub New(selectCommand As OracleCommand)
            cmd_ = selectCommand
        End Sub

        Public Function Fill(table As DataTable) As Integer
            Return cmd_.FillTable(table)
        End Function

        Public Function Fill(dataSet As DataSet, srcTable As String) As Integer
            Dim table = If(dataSet.Tables.Contains(srcTable), dataSet.Tables(srcTable), dataSet.Tables.Add(srcTable))
            Return cmd_.FillTable(table)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace
