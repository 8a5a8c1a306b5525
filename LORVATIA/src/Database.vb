Imports System.Configuration
Imports Oracle.ManagedDataAccess.Client

''' <summary>
''' One query or statement per call on its own connection. A failure leaves its message in
''' ErrorMsg ("" when the last call succeeded); GetDatatable then returns Nothing.
''' </summary>
Public Class db
    Implements IDisposable

    Private errMsg_ As String = ""

    Public ReadOnly Property ErrorMsg() As String
        Get
            Return errMsg_
        End Get
    End Property

    Friend Shared Function ConnectionString() As String
        Return ConfigurationManager.ConnectionStrings("LORVATIA").ConnectionString
    End Function

    ''' <summary>A command on conn with the values bound in order.</summary>
    Friend Shared Function Command(sql As String, conn As OracleConnection, params() As SQLParam) As OracleCommand
        Dim cmd As New OracleCommand(sql, conn)
        If params IsNot Nothing Then
            For Each p In params
                cmd.Parameters.Add(New OracleParameter(p.ParameterName, p.DbType, p.Size) With {.Value = p.Value})
            Next
        End If
        Return cmd
    End Function

    Friend Shared Function Rows(cmd As OracleCommand) As DataTable
        Dim dt As New DataTable
        Using da As New OracleDataAdapter(cmd)
            da.Fill(dt)
        End Using
        Return dt
    End Function

    ' 0 when there is no row or a NULL.
    Friend Shared Function Count(cmd As OracleCommand) As Integer
        Dim v = cmd.ExecuteScalar()
        If v Is Nothing OrElse IsDBNull(v) Then Return 0
        Return CInt(v)
    End Function

    Friend Shared Function NonQuery(cmd As OracleCommand) As Boolean
        cmd.ExecuteNonQuery()
        Return True
    End Function

    Private Function Run(Of T)(sql As String, params() As SQLParam, work As Func(Of OracleCommand, T), failed As T) As T
        errMsg_ = ""
        Try
            Using conn As New OracleConnection(ConnectionString())
                conn.Open()
                Using cmd = Command(sql, conn, params)
                    Return work(cmd)
                End Using
            End Using
        Catch ex As Exception
            errMsg_ = ex.Message
            Return failed
        End Try
    End Function

    Public Function GetDatatable(sql As String, ParamArray params() As SQLParam) As DataTable
        Return Run(sql, params, AddressOf Rows, Nothing)
    End Function

    Public Function GetDatatableWithName(sql As String, tableName As String) As DataTable
        Dim dt = GetDatatable(sql)
        If dt IsNot Nothing Then dt.TableName = tableName
        Return dt
    End Function

    Public Function GetDataset_DatatableName(sql As String, tableName As String) As DataSet
        Return Run(sql, Nothing, Function(cmd)
                                     Dim ds As New DataSet
                                     Using da As New OracleDataAdapter(cmd)
                                         da.Fill(ds, tableName)
                                     End Using
                                     Return ds
                                 End Function, Nothing)
    End Function

    ''' <summary>The first column of the first row as text; "" when there is no row, a NULL or an error.</summary>
    Public Function GetString(sql As String, ParamArray params() As SQLParam) As String
        Return Run(sql, params, Function(cmd)
                                    Dim v = cmd.ExecuteScalar()
                                    If v Is Nothing OrElse IsDBNull(v) Then Return ""
                                    Return v.ToString
                                End Function, "")
    End Function

    ''' <summary>The first column of the first row as a number (a count); 0 when there is no row or an error.</summary>
    Public Function ExecuteScalar(sql As String, ParamArray params() As SQLParam) As Integer
        Return Run(sql, params, AddressOf Count, 0)
    End Function

    Public Function GetInteger(sql As String, ParamArray params() As SQLParam) As Integer
        Return ExecuteScalar(sql, params)
    End Function

    ''' <summary>Runs a statement in its own transaction; True when it succeeded.</summary>
    Public Function Execute(sql As String, ParamArray params() As SQLParam) As Boolean
        Return Run(sql, params, AddressOf NonQuery, False)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub
End Class

''' <summary>A bind value for db. Oracle binds by position, so the n-th placeholder takes the n-th parameter.</summary>
Public Class SQLParam
    Public ParameterName As String
    Public Value As Object
    Public DbType As OracleDbType
    Public Size As Integer

    Public Sub New(ByVal name As String, ByVal value As Object, ByVal type As OracleDbType, ByVal size As Integer)
        ParameterName = name
        Me.Value = value
        DbType = type
        Me.Size = size
    End Sub
End Class

Namespace Database

    ''' <summary>A bind value for DbConnection, bound by position like SQLParam.</summary>
    Public Class SQLParams
        Inherits SQLParam

        Public Sub New(ByVal name As String, ByVal value As Object, ByVal type As OracleDbType, ByVal size As Integer)
            MyBase.New(name, value, type, size)
        End Sub
    End Class

    ''' <summary>
    ''' A connection that can hold a transaction. Between TransactionStart and Commit/Rollback every
    ''' call, Trans* or not, runs in that transaction; outside one, a non-Trans call runs alone on a
    ''' connection of its own. getError holds the message of the last call ("" when it succeeded).
    ''' Commit and Rollback hand the connection back; CloseConn rolls back what was not committed and
    ''' closes it.
    ''' </summary>
    Public Class DbConnection
        Implements IDisposable

        Private conn_ As OracleConnection
        Private trans_ As OracleTransaction
        Private err_ As String = ""

        Public ReadOnly Property getError() As String
            Get
                Return err_
            End Get
        End Property

        Private Function Held() As OracleConnection
            If conn_ Is Nothing Then
                conn_ = New OracleConnection(db.ConnectionString())
                conn_.Open()
            End If
            Return conn_
        End Function

        Private Function Run(Of T)(sql As String, params() As SQLParams, inTrans As Boolean, work As Func(Of OracleCommand, T), failed As T) As T
            err_ = ""
            Dim own As OracleConnection = Nothing
            Try
                Dim conn As OracleConnection
                If inTrans OrElse trans_ IsNot Nothing Then
                    conn = Held()
                Else
                    own = New OracleConnection(db.ConnectionString())
                    own.Open()
                    conn = own
                End If
                Using cmd = db.Command(sql, conn, params)
                    Return work(cmd)
                End Using
            Catch ex As Exception
                err_ = ex.Message
                Return failed
            Finally
                If own IsNot Nothing Then own.Dispose()
            End Try
        End Function

        ' Nothing when there is no row, "" for a NULL.
        Private Shared Function Result(cmd As OracleCommand) As String
            Dim v = cmd.ExecuteScalar()
            If v Is Nothing Then Return Nothing
            If IsDBNull(v) Then Return ""
            Return v.ToString
        End Function

        Public Sub TransactionStart()
            err_ = ""
            Try
                If trans_ Is Nothing Then trans_ = Held().BeginTransaction()
            Catch ex As Exception
                err_ = ex.Message
            End Try
        End Sub

        Public Sub TransactionCommit()
            err_ = ""
            EndTransaction(True)
        End Sub

        Public Sub TransactionRollback()
            err_ = ""
            EndTransaction(False)
        End Sub

        ' Commits or rolls back the open transaction, then hands the connection back.
        Private Sub EndTransaction(commit As Boolean)
            Try
                If trans_ IsNot Nothing Then
                    If commit Then trans_.Commit() Else trans_.Rollback()
                End If
            Catch ex As Exception
                err_ = ex.Message
            Finally
                trans_ = Nothing
                Release()
            End Try
        End Sub

        Public Function TransExecute(sql As String, ParamArray params() As SQLParams) As Boolean
            Return Run(sql, params, True, AddressOf db.NonQuery, False)
        End Function

        Public Function TransGetRows(sql As String, ParamArray params() As SQLParams) As DataTable
            Return Run(sql, params, True, AddressOf db.Rows, Nothing)
        End Function

        Public Function TransGetResult(sql As String, ParamArray params() As SQLParams) As String
            Return Run(sql, params, True, AddressOf Result, Nothing)
        End Function

        ''' <summary>
        ''' Runs a statement whose "returning ... into" fills outParams; gives their values keyed by
        ''' the out parameters' names (for example ":OREQUESTID").
        ''' </summary>
        Public Function TransExecuteReturn(sql As String, inParams() As SQLParams, outParams() As SQLParams) As Dictionary(Of String, String)
            Dim ret As New Dictionary(Of String, String)
            Dim all As New List(Of SQLParams)
            If inParams IsNot Nothing Then all.AddRange(inParams)
            If outParams IsNot Nothing Then all.AddRange(outParams)
            Run(sql, all.ToArray, True, Function(cmd)
                                            Dim outs As New List(Of OracleParameter)
                                            For i = all.Count - If(outParams Is Nothing, 0, outParams.Length) To all.Count - 1
                                                cmd.Parameters(i).Direction = ParameterDirection.Output
                                                outs.Add(cmd.Parameters(i))
                                            Next
                                            cmd.ExecuteNonQuery()
                                            For Each p In outs
                                                ret(p.ParameterName) = If(p.Value Is Nothing OrElse IsDBNull(p.Value), "", p.Value.ToString)
                                            Next
                                            Return True
                                        End Function, False)
            Return ret
        End Function

        Public Function GetRows(sql As String, ParamArray params() As SQLParams) As DataTable
            Return Run(sql, params, False, AddressOf db.Rows, Nothing)
        End Function

        Public Function GetResult(sql As String, ParamArray params() As SQLParams) As String
            Return Run(sql, params, False, AddressOf Result, Nothing)
        End Function

        Public Function Execute(sql As String, ParamArray params() As SQLParams) As Boolean
            Return Run(sql, params, False, AddressOf db.NonQuery, False)
        End Function

        Public Function ExecuteScalar(sql As String, ParamArray params() As SQLParams) As Integer
            Return Run(sql, params, False, AddressOf db.Count, 0)
        End Function

        Public Sub CloseConn(Optional ByVal unused As Object = Nothing)
            EndTransaction(False)
        End Sub

        ' Hands the held connection back to the pool; a later call opens a new one.
        Private Sub Release()
            If conn_ Is Nothing Then Return
            Try
                conn_.Close()
            Catch ex As Exception
                If err_ = "" Then err_ = ex.Message
            Finally
                conn_ = Nothing
            End Try
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            CloseConn()
        End Sub
    End Class

End Namespace
