' Stand-in de SQL Server Compact (System.Data.SqlServerCe), que solo existe como motor nativo de
' Windows. Sólo los miembros que usa SolmeRelControlManager; el trabajo lo hace SQLite a través de
' Microsoft.Data.Sqlite. "Data Source=<fichero>" nombra el fichero de la base de datos.
Imports System.Data.Common
Imports Microsoft.Data.Sqlite

Public Enum ResultSetOptions
    Insensitive
End Enum

''' <summary>
''' NativeError here is SQL Server Compact's duplicate-key number only for SQLite unique or
''' primary-key violations. Any other failure carries SQLite's own error code, unlike the real
''' exception, whose native errors are all SQL Server Compact numbers.
''' </summary>
Public Class SqlCeException
    Inherits DbException

    ' Error nativo de SQL Server Compact por clave duplicada
    Private Const SSCE_M_KEYDUPLICATE As Integer = 25016

    Public ReadOnly NativeError As Integer

    Friend Sub New(ex As SqliteException)
        MyBase.New(ex.Message, ex)
        Select Case ex.SqliteExtendedErrorCode
            Case SQLitePCL.raw.SQLITE_CONSTRAINT_UNIQUE, SQLitePCL.raw.SQLITE_CONSTRAINT_PRIMARYKEY
                NativeError = SSCE_M_KEYDUPLICATE
            Case Else
                NativeError = ex.SqliteErrorCode
        End Select
    End Sub

    Friend Shared Function Run(Of T)(action As Func(Of T)) As T
        Try
            Return action()
        Catch ex As SqliteException
            Throw New SqlCeException(ex)
        End Try
    End Function
End Class

Public Class SqlCeConnection
    Implements IDisposable

    Friend ReadOnly Connection As SqliteConnection

    Public Sub New(connectionString As String)
        Connection = New SqliteConnection(connectionString)
    End Sub

    ''' <summary>
    ''' Opening a missing file creates an empty SQLite database, whereas SQL Server Compact fails to
    ''' open a database file that does not exist.
    ''' </summary>
    Public Sub Open()
        SqlCeException.Run(Function()
                               Connection.Open()
                               Return True
                           End Function)
    End Sub

    Public Sub Close()
        Connection.Close()
    End Sub

    Public Function BeginTransaction() As SqlCeTransaction
        Return New SqlCeTransaction(SqlCeException.Run(Function() Connection.BeginTransaction()))
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Connection.Dispose()
    End Sub
End Class

Public Class SqlCeTransaction
    Implements IDisposable

    Friend ReadOnly Transaction As SqliteTransaction

    Friend Sub New(transaction As SqliteTransaction)
        Me.Transaction = transaction
    End Sub

    Public Sub Commit()
        Transaction.Commit()
    End Sub

    Public Sub Rollback()
        Transaction.Rollback()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Transaction.Dispose()
    End Sub
End Class

Public Class SqlCeParameterCollection
    Private ReadOnly parameters As SqliteParameterCollection

    Friend Sub New(parameters As SqliteParameterCollection)
        Me.parameters = parameters
    End Sub

    Public Sub Add(parameterName As String, value As Object)
        parameters.AddWithValue(parameterName, value)
    End Sub
End Class

Public Class SqlCeCommand
    Implements IDisposable

    ' SQL Server Compact da la clave del último INSERT de la conexión como Decimal
    Private Const IDENTITY As String = "@@IDENTITY"

    Private ReadOnly command As SqliteCommand
    Private text As String

    Public ReadOnly Parameters As SqlCeParameterCollection

    Public Sub New(commandText As String, connection As SqlCeConnection)
        Me.New(commandText, connection, Nothing)
    End Sub

    Public Sub New(commandText As String, connection As SqlCeConnection, transaction As SqlCeTransaction)
        command = connection.Connection.CreateCommand()
        If transaction IsNot Nothing Then command.Transaction = transaction.Transaction
        Parameters = New SqlCeParameterCollection(command.Parameters)
        Me.CommandText = commandText
    End Sub

    Public Property CommandText As String
        Get
            Return text
        End Get
        Set(value As String)
            text = value
            command.CommandText = value.Replace(IDENTITY, "last_insert_rowid()")
        End Set
    End Property

    Public Function ExecuteNonQuery() As Integer
        Return SqlCeException.Run(Function() command.ExecuteNonQuery())
    End Function

    Public Function ExecuteScalar() As Object
        Dim value = SqlCeException.Run(Function() command.ExecuteScalar())
        If text.Contains(IDENTITY) Then Return Convert.ToDecimal(value)
        Return value
    End Function

    Public Function ExecuteReader() As SqlCeDataReader
        Return New SqlCeDataReader(SqlCeException.Run(Function() command.ExecuteReader()))
    End Function

    ''' <summary>
    ''' Insensitive: una copia de las filas tomada al ejecutar, legible tras liberar el comando.
    ''' </summary>
    Public Function ExecuteResultSet(options As ResultSetOptions) As SqlCeResultSet
        ' The options argument is ignored, and every result set is a read-only snapshot. SQL
        ' Server Compact also offers updatable and scrollable result sets, which this stub lacks.
        Dim table As New DataTable()
        Using reader = SqlCeException.Run(Function() command.ExecuteReader())
            table.Load(reader)
        End Using
        Return New SqlCeResultSet(table.CreateDataReader())
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        command.Dispose()
    End Sub
End Class

Public Class SqlCeDataReader
    Private ReadOnly reader As DbDataReader

    Friend Sub New(reader As DbDataReader)
        Me.reader = reader
    End Sub

    Public Function Read() As Boolean
        Return SqlCeException.Run(Function() reader.Read())
    End Function

    Public Function GetInt32(ordinal As Integer) As Integer
        ' Convert accepts any numeric column type, whereas SQL Server Compact's typed getters
        ' perform no conversion.
        Return Convert.ToInt32(reader.GetValue(ordinal))
    End Function

    Public Function GetByte(ordinal As Integer) As Byte
        Return Convert.ToByte(reader.GetValue(ordinal))
    End Function

    Public Function GetString(ordinal As Integer) As String
        Return reader.GetString(ordinal)
    End Function

    Public Function GetDateTime(ordinal As Integer) As DateTime
        Return reader.GetDateTime(ordinal)
    End Function

    Public Function IsDBNull(ordinal As Integer) As Boolean
        Return reader.IsDBNull(ordinal)
    End Function

    Public Sub Close()
        reader.Close()
    End Sub
End Class

Public Class SqlCeResultSet
    Inherits SqlCeDataReader

    Friend Sub New(reader As DbDataReader)
        MyBase.New(reader)
    End Sub
End Class
