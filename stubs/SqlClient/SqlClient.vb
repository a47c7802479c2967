' Stands in for SQL Server's .NET client (System.Data.SqlClient): the connection, command,
' parameter, reader, adapter, transaction and error types the program uses. Server=. is this
' machine: each database is a SQLite file <LocalApplicationData>/Welbedor pro/SqlServer/<name>.db,
' reached through Microsoft.Data.Sqlite; the T-SQL text is run by TSql.vb.
Imports System.Data.Common
Imports Microsoft.Data.Sqlite

Namespace Global.System.Data.SqlClient

    Public Class SqlConnection
        Implements IDisposable

        Private ReadOnly connectionText As String
        Friend Inner As SqliteConnection
        Friend Tran As SqlTransaction

        Shared Sub New()
            SQLitePCL.Batteries_V2.Init()
        End Sub

        Public Sub New(connectionString As String)
            connectionText = connectionString
        End Sub

        Friend Database As String

        Public Sub Open()
            If Inner IsNot Nothing Then Throw New InvalidOperationException("The connection was not closed. The connection's current state is open.")
            Dim builder As New DbConnectionStringBuilder With {.ConnectionString = connectionText}
            Dim name As Object = Nothing
            If Not builder.TryGetValue("Database", name) Then builder.TryGetValue("Initial Catalog", name)
            Attach(If(name Is Nothing OrElse name.ToString() = "", "master", name.ToString()), 4060)
        End Sub

        Public Function OpenAsync() As Task
            ' Opens on the calling thread and returns a task that has already finished, where
            ' SqlClient opens the connection asynchronously.
            Open()
            Return Task.CompletedTask
        End Function

        Public Sub ChangeDatabase(databaseName As String)
            If Inner Is Nothing Then Throw New InvalidOperationException("Invalid operation. The connection is closed.")
            Attach(databaseName, 911)
        End Sub

        Private Sub Attach(name As String, missingNumber As Integer)
            Dim file As String = TSql.DatabaseFile(name)
            If Not IO.File.Exists(file) AndAlso Not name.Equals("master", StringComparison.OrdinalIgnoreCase) Then
                Throw New SqlException($"Cannot open database ""{name}"". It does not exist.", missingNumber)
            End If
            Close()
            Inner = TSql.OpenFile(file, True)
            Database = name
        End Sub

        Public Function BeginTransaction() As SqlTransaction
            If Tran IsNot Nothing Then Throw New InvalidOperationException("SqlConnection does not support parallel transactions.")
            Tran = New SqlTransaction(Me, Inner.BeginTransaction())
            Return Tran
        End Function

        Public Sub Close()
            Tran = Nothing
            If Inner IsNot Nothing Then Inner.Dispose()
            Inner = Nothing
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Close()
        End Sub

        Public Shared Sub ClearAllPools()
            SqliteConnection.ClearAllPools()
        End Sub
    End Class

    Public Class SqlTransaction
        Implements IDisposable

        Private ReadOnly owner As SqlConnection
        Friend ReadOnly Inner As SqliteTransaction

        Friend Sub New(connection As SqlConnection, transaction As SqliteTransaction)
            owner = connection
            Inner = transaction
        End Sub

        Public Sub Commit()
            Done()
            Inner.Commit()
        End Sub

        Public Sub Rollback()
            Done()
            Inner.Rollback()
        End Sub

        Private Sub Done()
            If owner.Tran IsNot Me Then Throw New InvalidOperationException("This SqlTransaction has completed; it is no longer usable.")
            owner.Tran = Nothing
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If owner.Tran Is Me Then owner.Tran = Nothing
            Inner.Dispose()
        End Sub
    End Class

    Public Class SqlParameter
        ''' <summary>The value is stored by its own type, so the declared type is not kept.</summary>
        Public Sub New(parameterName As String, dbType As SqlDbType)
            Me.ParameterName = parameterName
        End Sub

        Friend ReadOnly ParameterName As String
        Public Property Value As Object
        ''' <summary>
        ''' Precision and Scale are stored but never read. Run passes only Value on, so they change
        ''' nothing here, where SqlClient sends them as part of a decimal parameter's type.
        ''' </summary>
        Public Property Precision As Byte
        Public Property Scale As Byte
    End Class

    Public Class SqlParameterCollection
        Friend ReadOnly Items As New List(Of SqlParameter)

        Public Function Add(parameter As SqlParameter) As SqlParameter
            Items.Add(parameter)
            Return parameter
        End Function

        Public Function AddWithValue(parameterName As String, value As Object) As SqlParameter
            Return Add(New SqlParameter(parameterName, SqlDbType.Variant) With {.Value = value})
        End Function
    End Class

    Public Class SqlCommand
        Implements IDisposable

        Public Sub New(cmdText As String, connection As SqlConnection, Optional transaction As SqlTransaction = Nothing)
            commandText = cmdText
            Me.Connection = connection
            Me.transaction = transaction
        End Sub

        Private ReadOnly commandText As String
        Friend ReadOnly Connection As SqlConnection
        Private ReadOnly transaction As SqlTransaction
        ''' <summary>Kept for the callers: SQLite waits for a locked file on its own.</summary>
        Public Property CommandTimeout As Integer = 30
        Public ReadOnly Property Parameters As New SqlParameterCollection

        Friend Function Run() As TSql
            If Connection Is Nothing OrElse Connection.Inner Is Nothing Then
                Throw New InvalidOperationException("ExecuteReader requires an open and available Connection. The connection's current state is closed.")
            End If
            If Connection.Tran IsNot transaction Then
                Throw New InvalidOperationException("ExecuteReader requires the command to have a transaction when the connection assigned to the command is in a pending local transaction.")
            End If
            Dim batch As New TSql(Connection)
            For Each p In Parameters.Items
                batch.SetVariable(If(p.ParameterName.StartsWith("@"), p.ParameterName, "@" & p.ParameterName), p.Value)
            Next
            batch.Run(commandText)
            Return batch
        End Function

        Public Function ExecuteNonQuery() As Integer
            Return Run().Affected
        End Function

        Public Function ExecuteScalar() As Object
            Dim results = Run().Results
            If results.Count = 0 OrElse results(0).Rows.Count = 0 Then Return Nothing
            Return results(0).Rows(0)(0)
        End Function

        Public Function ExecuteScalarAsync() As Task(Of Object)
            ' The batch runs on the calling thread before the task is returned, already finished.
            ' SqlClient's version does not block the caller this way.
            Return Task.FromResult(ExecuteScalar())
        End Function

        Public Function ExecuteReader() As SqlDataReader
            Return New SqlDataReader(Run().Results)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    ''' <summary>Rows are read in full when the command runs, so the connection is free at once.</summary>
    Public Class SqlDataReader
        Implements IDisposable

        Private ReadOnly results As List(Of TSql.ResultSet)
        Private row As Object()
        Private next_ As Integer

        Friend Sub New(resultSets As List(Of TSql.ResultSet))
            results = resultSets
        End Sub

        Private ReadOnly Property Current As TSql.ResultSet
            Get
                ' Only the first result set is read, so a batch with two SELECTs gives the rows of
                ' the first alone. SqlClient's reader can move on to later ones with NextResult.
                Return If(results.Count = 0, New TSql.ResultSet(), results(0))
            End Get
        End Property

        Public Function Read() As Boolean
            If next_ >= Current.Rows.Count Then row = Nothing : Return False
            row = Current.Rows(next_)
            next_ += 1
            Return True
        End Function

        Public Function GetOrdinal(name As String) As Integer
            Dim i = Current.Names.FindIndex(Function(n) n = name)
            If i < 0 Then i = Current.Names.FindIndex(Function(n) String.Equals(n, name, StringComparison.OrdinalIgnoreCase))
            If i < 0 Then Throw New IndexOutOfRangeException(name)
            Return i
        End Function

        Default Public ReadOnly Property Item(name As String) As Object
            Get
                Return Value(GetOrdinal(name))
            End Get
        End Property

        Private Function Value(i As Integer) As Object
            If row Is Nothing Then Throw New InvalidOperationException("Invalid attempt to read when no data is present.")
            Return row(i)
        End Function

        Public Function GetString(i As Integer) As String
            Return DirectCast(Value(i), String)
        End Function

        Public Function IsDBNull(i As Integer) As Boolean
            Return TypeOf Value(i) Is DBNull
        End Function

        Public Sub Close()
            row = Nothing
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Close()
        End Sub
    End Class

    Public Class SqlDataAdapter
        Private ReadOnly command As SqlCommand

        Public Sub New(selectCommand As SqlCommand)
            command = selectCommand
        End Sub

        ''' <summary>Opens the connection when it is closed and closes it again afterwards.</summary>
        Public Function Fill(dataTable As DataTable) As Integer
            Dim wasClosed = command.Connection.Inner Is Nothing
            If wasClosed Then command.Connection.Open()
            Try
                Dim results = command.Run().Results
                Dim result = If(results.Count = 0, New TSql.ResultSet(), results(0))
                For Each name In result.Names
                    ' Each new column gets the type Object. SqlClient's Fill uses the result
                    ' column's .NET type, such as Int32 or Decimal.
                    If Not dataTable.Columns.Contains(name) Then dataTable.Columns.Add(name, GetType(Object))
                Next
                For Each values In result.Rows
                    Dim dataRow = dataTable.NewRow()
                    For i = 0 To values.Length - 1
                        dataRow(result.Names(i)) = values(i)
                    Next
                    dataTable.Rows.Add(dataRow)
                Next
                Return result.Rows.Count
            Finally
                If wasClosed Then command.Connection.Close()
            End Try
        End Function
    End Class

    Public Class SqlException
        Inherits DbException

        Friend Sub New(message As String, number As Integer, Optional inner As Exception = Nothing)
            MyBase.New(message, inner)
            Me.Number = number
        End Sub

        Public ReadOnly Property Number As Integer
    End Class

End Namespace
