' Stand-in for Oracle's client and server: the classes of System.Data.OracleClient that the system calls,
' handing the SQL on to SQLite (Mono.Data.Sqlite) in the file that the connection string's Data Source names.
Imports System.Data.Common
Imports Mono.Data.Sqlite

Public Class OracleConnection
    Friend mcnnSqlite As New SqliteConnection

    Shared Sub New()
        SqliteFunction.RegisterFunction(GetType(NVL))
    End Sub

    ''' <summary>
    ''' Data Source here names a SQLite file, whereas the Oracle client reads it as a database
    ''' service name.
    ''' </summary>
    Public Property ConnectionString As String
        Get
            Return mcnnSqlite.ConnectionString
        End Get
        Set(ByVal value As String)
            mcnnSqlite.ConnectionString = value
        End Set
    End Property

    Public Sub Open()
        mcnnSqlite.Open()
    End Sub

    Public Function BeginTransaction() As OracleTransaction
        Return New OracleTransaction(mcnnSqlite.BeginTransaction())
    End Function

    Public Sub Close()
        mcnnSqlite.Close()
    End Sub
End Class

Public Class OracleTransaction
    Friend mtrnSqlite As SqliteTransaction

    Friend Sub New(ByVal trnSqlite As SqliteTransaction)
        mtrnSqlite = trnSqlite
    End Sub

    Public Sub Commit()
        mtrnSqlite.Commit()
    End Sub

    Public Sub Rollback()
        mtrnSqlite.Rollback()
    End Sub
End Class

Public Class OracleCommand
    Public Property CommandText As String
    ''' <summary>
    ''' CommandType is kept but never read, so CommandText always runs as SQL text, unlike
    ''' System.Data.OracleClient, where StoredProcedure makes it a procedure name.
    ''' </summary>
    Public Property CommandType As CommandType
    Public Property Connection As OracleConnection
    Public Property Transaction As OracleTransaction

    ' As Oracle does, a transaction that is committed or rolled back no longer holds the command.
    Private Function fncSqliteCommand() As SqliteCommand
        Dim cmdSqlite As New SqliteCommand(CommandText, Connection.mcnnSqlite)
        If Transaction IsNot Nothing AndAlso Transaction.mtrnSqlite.Connection IsNot Nothing Then
            cmdSqlite.Transaction = Transaction.mtrnSqlite
        End If
        Return cmdSqlite
    End Function

    Public Function ExecuteNonQuery() As Integer
        Using cmdSqlite As SqliteCommand = fncSqliteCommand()
            Return cmdSqlite.ExecuteNonQuery()
        End Using
    End Function

    Public Function ExecuteReader() As OracleDataReader
        Return New OracleDataReader(fncSqliteCommand().ExecuteReader())
    End Function
End Class

' The rows that SQLite returns, read as Oracle's reader gives them: every member hands on to SQLite's reader.
Public Class OracleDataReader
    Inherits DbDataReader

    Private mdrdSqlite As SqliteDataReader

    Friend Sub New(ByVal drdSqlite As SqliteDataReader)
        mdrdSqlite = drdSqlite
    End Sub

    Public Overrides Sub Close()
        mdrdSqlite.Close()
    End Sub

    Public Overrides Function Read() As Boolean
        Return mdrdSqlite.Read()
    End Function

    Public Overrides Function NextResult() As Boolean
        Return mdrdSqlite.NextResult()
    End Function

    Public Overrides Function GetSchemaTable() As DataTable
        Return mdrdSqlite.GetSchemaTable()
    End Function

    Public Overrides Function GetName(ByVal i As Integer) As String
        Return mdrdSqlite.GetName(i)
    End Function

    Public Overrides Function GetOrdinal(ByVal name As String) As Integer
        Return mdrdSqlite.GetOrdinal(name)
    End Function

    Public Overrides Function GetFieldType(ByVal i As Integer) As Type
        Return mdrdSqlite.GetFieldType(i)
    End Function

    Public Overrides Function GetDataTypeName(ByVal i As Integer) As String
        Return mdrdSqlite.GetDataTypeName(i)
    End Function

    ''' <summary>
    ''' Values come with SQLite's types (Int64, Double or String), where the Oracle reader gives
    ''' Decimal for NUMBER columns.
    ''' </summary>
    Public Overrides Function GetValue(ByVal i As Integer) As Object
        Return mdrdSqlite.GetValue(i)
    End Function

    Public Overrides Function GetValues(ByVal values() As Object) As Integer
        Return mdrdSqlite.GetValues(values)
    End Function

    Public Overrides Function IsDBNull(ByVal i As Integer) As Boolean
        Return mdrdSqlite.IsDBNull(i)
    End Function

    Public Overrides Function GetBoolean(ByVal i As Integer) As Boolean
        Return mdrdSqlite.GetBoolean(i)
    End Function

    Public Overrides Function GetByte(ByVal i As Integer) As Byte
        Return mdrdSqlite.GetByte(i)
    End Function

    Public Overrides Function GetBytes(ByVal i As Integer, ByVal offset As Long, ByVal buffer() As Byte, ByVal bufferOffset As Integer, ByVal length As Integer) As Long
        Return mdrdSqlite.GetBytes(i, offset, buffer, bufferOffset, length)
    End Function

    Public Overrides Function GetChar(ByVal i As Integer) As Char
        Return mdrdSqlite.GetChar(i)
    End Function

    Public Overrides Function GetChars(ByVal i As Integer, ByVal offset As Long, ByVal buffer() As Char, ByVal bufferOffset As Integer, ByVal length As Integer) As Long
        Return mdrdSqlite.GetChars(i, offset, buffer, bufferOffset, length)
    End Function

    Public Overrides Function GetDateTime(ByVal i As Integer) As Date
        Return mdrdSqlite.GetDateTime(i)
    End Function

    Public Overrides Function GetDecimal(ByVal i As Integer) As Decimal
        Return mdrdSqlite.GetDecimal(i)
    End Function

    Public Overrides Function GetDouble(ByVal i As Integer) As Double
        Return mdrdSqlite.GetDouble(i)
    End Function

    Public Overrides Function GetFloat(ByVal i As Integer) As Single
        Return mdrdSqlite.GetFloat(i)
    End Function

    Public Overrides Function GetGuid(ByVal i As Integer) As Guid
        Return mdrdSqlite.GetGuid(i)
    End Function

    Public Overrides Function GetInt16(ByVal i As Integer) As Short
        Return mdrdSqlite.GetInt16(i)
    End Function

    Public Overrides Function GetInt32(ByVal i As Integer) As Integer
        Return mdrdSqlite.GetInt32(i)
    End Function

    Public Overrides Function GetInt64(ByVal i As Integer) As Long
        Return mdrdSqlite.GetInt64(i)
    End Function

    Public Overrides Function GetString(ByVal i As Integer) As String
        Return mdrdSqlite.GetString(i)
    End Function

    Public Overrides Function GetEnumerator() As IEnumerator
        Return mdrdSqlite.GetEnumerator()
    End Function

    Default Public Overrides ReadOnly Property Item(ByVal i As Integer) As Object
        Get
            Return mdrdSqlite.Item(i)
        End Get
    End Property

    Default Public Overrides ReadOnly Property Item(ByVal name As String) As Object
        Get
            Return mdrdSqlite.Item(name)
        End Get
    End Property

    Public Overrides ReadOnly Property FieldCount As Integer
        Get
            Return mdrdSqlite.FieldCount
        End Get
    End Property

    Public Overrides ReadOnly Property HasRows As Boolean
        Get
            Return mdrdSqlite.HasRows
        End Get
    End Property

    Public Overrides ReadOnly Property IsClosed As Boolean
        Get
            Return mdrdSqlite.IsClosed
        End Get
    End Property

    Public Overrides ReadOnly Property Depth As Integer
        Get
            Return mdrdSqlite.Depth
        End Get
    End Property

    Public Overrides ReadOnly Property RecordsAffected As Integer
        Get
            Return mdrdSqlite.RecordsAffected
        End Get
    End Property
End Class

<SqliteFunction(Name:="NVL", Arguments:=2, FuncType:=FunctionType.Scalar)>
Friend Class NVL
    Inherits SqliteFunction

    Public Overrides Function Invoke(ByVal args() As Object) As Object
        Return If(IsDBNull(args(0)), args(1), args(0))
    End Function
End Class
