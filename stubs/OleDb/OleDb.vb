' Stand-in of System.Data.OleDb for machines other than Windows, where the real package throws
' PlatformNotSupportedException and no OLE DB provider exists. It holds only the members that
' MILARA.DataBase calls, reads the OLE DB connection string and hands the work on:
' - Provider Microsoft.Jet.OLEDB.4.0 (Access) and msdaora (Oracle): a SQLite database, through
'   Microsoft.Data.Sqlite, in the file that Data Source names. The file is opened read-write and
'   never created, so a missing file fails to open. Passwords are not checked.
' - Provider sqloledb: System.Data.SqlClient, with the same Data Source, Initial Catalog, User Id
'   and Password.
Imports System.Data.Common
Imports System.Data.SqlClient
Imports Microsoft.Data.Sqlite

Namespace System.Data.OleDb

  Public Class OleDbConnection
    Implements IDisposable

    Private ReadOnly m_ConnectionString As String
    ''' <summary>The provider's connection that does the work.</summary>
    Friend ReadOnly Inner As DbConnection

    Public Sub New(ByVal connectionString As String)
      m_ConnectionString = connectionString
      Dim keys As New DbConnectionStringBuilder() With {.ConnectionString = connectionString}
      If String.Equals(Value(keys, "Provider"), "sqloledb", StringComparison.OrdinalIgnoreCase) Then
        Inner = New SqlConnection(New SqlConnectionStringBuilder() With {.DataSource = Value(keys, "Data Source"),
          .InitialCatalog = Value(keys, "Initial Catalog"), .UserID = Value(keys, "User Id"), .Password = Value(keys, "Password")}.ConnectionString)
      Else
        Inner = New SqliteConnection(New SqliteConnectionStringBuilder() With {.DataSource = Value(keys, "Data Source"),
          .Mode = SqliteOpenMode.ReadWrite}.ConnectionString)
      End If
    End Sub

    Private Shared Function Value(ByVal keys As DbConnectionStringBuilder, ByVal key As String) As String
      Dim found As Object = Nothing
      Return If(keys.TryGetValue(key, found), CStr(found).Trim(), "")
    End Function

    Public ReadOnly Property ConnectionString As String
      Get
        Return m_ConnectionString
      End Get
    End Property

    Public ReadOnly Property State As ConnectionState
      Get
        Return Inner.State
      End Get
    End Property

    Public Sub Open()
      Inner.Open()
    End Sub

    Public Sub Close()
      Inner.Close()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
      Inner.Dispose()
    End Sub

    ''' <summary>Releases the pooled SQLite connections.</summary>
    Public Shared Sub ReleaseObjectPool()
      SqliteConnection.ClearAllPools()
    End Sub
  End Class

  Public Class OleDbParameter
    Public Property Direction As ParameterDirection = ParameterDirection.Input
    Public Property Value As Object
  End Class

  Public Class OleDbCommand
    Implements IDisposable

    Public Property Connection As OleDbConnection
    Public Property CommandText As String
    Public Property CommandType As CommandType = CommandType.Text
    Public Property CommandTimeout As Integer = 30
    Public ReadOnly Property Parameters As New List(Of OleDbParameter)

    ''' <summary>A command of the connection's provider, carrying this command's settings.</summary>
    Private Function Inner() As DbCommand
      Dim command As DbCommand = Connection.Inner.CreateCommand()
      command.CommandText = CommandText
      command.CommandType = CommandType
      command.CommandTimeout = CommandTimeout
      For Each p As OleDbParameter In Parameters
        Dim handed As DbParameter = command.CreateParameter()
        handed.Direction = p.Direction
        handed.Value = If(p.Value, DBNull.Value)
        command.Parameters.Add(handed)
      Next
      Return command
    End Function

    Public Function ExecuteScalar() As Object
      Using command As DbCommand = Inner()
        Return command.ExecuteScalar()
      End Using
    End Function

    Public Function ExecuteNonQuery() As Integer
      Dim before As Long = TotalChanges()
      Using command As DbCommand = Inner()
        Dim count As Integer = command.ExecuteNonQuery()
        ' Microsoft.Data.Sqlite gives DDL the count of the last INSERT, UPDATE or DELETE again, so
        ' SQLite's count comes from its running total instead.
        Return If(count < 0 OrElse before < 0, count, CInt(TotalChanges() - before))
      End Using
    End Function

    ''' <summary>SQLite's total of changed rows on this connection; -1 for another provider.</summary>
    Private Function TotalChanges() As Long
      If Not TypeOf Connection.Inner Is SqliteConnection Then Return -1
      Using command As DbCommand = Connection.Inner.CreateCommand()
        command.CommandText = "SELECT total_changes()"
        Return CLng(command.ExecuteScalar())
      End Using
    End Function

    Public Function ExecuteReader(ByVal behavior As CommandBehavior) As DbDataReader
      Return Inner().ExecuteReader(behavior)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub
  End Class

  Public Class OleDbDataAdapter
    Implements IDisposable

    Private ReadOnly m_Command As OleDbCommand

    Public Sub New(ByVal selectCommand As OleDbCommand)
      m_Command = selectCommand
    End Sub

    ''' <summary>Adds a table for each result that has columns, as a data adapter does.</summary>
    Public Function Fill(ByVal dataSet As DataSet) As Integer
      Dim rows As Integer = 0
      Using reader As DbDataReader = m_Command.ExecuteReader(CommandBehavior.Default)
        Do
          If reader.FieldCount > 0 Then
            Dim table As DataTable = dataSet.Tables.Add()
            For i As Integer = 0 To reader.FieldCount - 1
              table.Columns.Add(reader.GetName(i), reader.GetFieldType(i))
            Next
            Dim values(reader.FieldCount - 1) As Object
            While reader.Read()
              reader.GetValues(values)
              table.Rows.Add(values)
              rows += 1
            End While
          End If
        Loop While reader.NextResult()
      End Using
      Return rows
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub
  End Class

End Namespace
