Imports System.Data
Imports MILARA
Imports Xunit

''' <summary>The jobs of JOBS.md 1 and 3 to 7, one body for every server type.</summary>
Public MustInherit Class JobTests
  ''' <summary>
  ''' Each subclass names its server type here, and OpensAConnection checks that DataBase.ServerType
  ''' reports the same value back.
  ''' </summary>
  Protected MustOverride ReadOnly Property Kind As DBServerType
  ''' <summary>Opens the test database, or when bad, with a wrong password, file or database.</summary>
  Protected MustOverride Function Open(Optional bad As Boolean = False) As DataBase

  ''' <summary>
  ''' A fresh name for each test instance: "t" plus the first 8 hex digits of a new GUID, such as
  ''' "t3f9a1c02". Tests that share one database therefore never touch each other's table.
  ''' </summary>
  Protected ReadOnly Table As String = "t" & Guid.NewGuid().ToString("N").Substring(0, 8)

  ''' <summary>
  ''' Data_Value holds text ('2.5', '10', '4'), so the numeric helpers must convert it. Row 3 has a
  ''' NULL name, which FetchesScalarDatasetAndView reads back as DBNull. The CREATE's count is only
  ''' required to be below 1, which allows a provider to report DDL as either 0 or -1.
  ''' </summary>
  Protected Function Filled() As DataBase
    Dim db As DataBase = Open()
    Assert.True(db.ExecuteNonQuery("CREATE TABLE " & Table & " (id INT, name VARCHAR(20), Data_Value VARCHAR(20))") < 1)
    Assert.Equal(3, db.ExecuteNonQuery("INSERT INTO " & Table & " VALUES (1, 'a', '2.5'), (2, 'b', '10'), (3, NULL, '4')"))
    Return db
  End Function

  ''' <summary>
  ''' The connection is already Open right after construction, without any query being run. The "="
  ''' check only asks that ConnectionString looks like key=value pairs.
  ''' </summary>
  <Fact> Public Sub OpensAConnection()
    Using db As DataBase = Open()
      Assert.Equal(Kind, db.ServerType)
      Assert.Equal(ConnectionState.Open, db.GetConnection.State)
      Assert.Contains("=", db.ConnectionString)
    End Using
  End Sub

  ''' <summary>
  ''' The constructor itself must throw an ApplicationException. For Access and Oracle, the
  ''' ".missing" path does not exist and SQLite never creates it. For SQL Server, the unknown
  ''' catalog makes the login fail.
  ''' </summary>
  <Fact> Public Sub BadOpenFailsAtOnce()
    Dim ex = Assert.Throws(Of ApplicationException)(Function() Open(True))
    Assert.NotEmpty(ex.Message)
  End Sub

  ''' <summary>
  ''' COUNT(*) goes through CInt because its numeric type depends on the provider. rows(2) is id 3
  ''' with its NULL name. The view keeps ids 2 and 3, so view(1) is id 3. A bad column must surface
  ''' as DbException or a subclass, such as SqlException.
  ''' </summary>
  <Fact> Public Sub FetchesScalarDatasetAndView()
    Using db As DataBase = Filled()
      Assert.Equal(3, CInt(db.ExecuteScalar("SELECT COUNT(*) FROM " & Table)))
      Dim rows = db.ExecuteDataset("SELECT id, name FROM " & Table & " ORDER BY id").Tables(0).Rows
      Assert.Equal(3, rows.Count)
      Assert.Equal("b", CStr(rows(1)("name")))
      Assert.Equal(DBNull.Value, rows(2)("name"))
      Dim view As DataView = db.ExtractDataView("SELECT id, name FROM " & Table & " WHERE id > 1 ORDER BY id")
      Assert.Equal(2, view.Count)
      Assert.Equal(3, CInt(view(1)("id")))
      Assert.ThrowsAny(Of Common.DbException)(Function() db.ExecuteDataset("SELECT nothing_here FROM " & Table))
    End Using
  End Sub

  ''' <summary>
  ''' The reader is disposed inside the DataBase's Using block, before the connection closes.
  ''' </summary>
  <Fact> Public Sub ReadsRowsWithAReader()
    Using db As DataBase = Filled()
      Dim ids As New List(Of Integer)
      Using reader As IDataReader = db.ExecuteReader("SELECT id FROM " & Table & " ORDER BY id DESC")
        While reader.Read()
          ids.Add(CInt(reader(0)))
        End While
      End Using
      Assert.Equal({3, 2, 1}, ids)
    End Using
  End Sub

  ''' <summary>
  ''' The UPDATE touches ids 1 and 2, giving a count of 2. The DELETE removes id 3, giving 1. That
  ''' leaves exactly the two 'z' rows. No Using block is used, so State can still be read after
  ''' Dispose.
  ''' </summary>
  <Fact> Public Sub UpdatesDeletesAndCloses()
    Dim db As DataBase = Filled()
    Assert.Equal(2, db.ExecuteNonQuery("UPDATE " & Table & " SET name = 'z' WHERE id < 3"))
    Assert.Equal(1, db.ExecuteNonQuery("DELETE FROM " & Table & " WHERE id = 3"))
    Assert.Equal(2, CInt(db.ExecuteScalar("SELECT COUNT(*) FROM " & Table & " WHERE name = 'z'")))
    Assert.True(db.ExecuteNonQuery("DROP TABLE " & Table) < 1)
    db.Dispose()
    Assert.Equal(ConnectionState.Closed, db.GetConnection.State)
  End Sub
End Class

Public Class MySqlJobs
  Inherits JobTests
  ''' <summary>
  ''' The value is "host:port", which GetConnectionString splits into Server and Port for MY_SQL.
  ''' </summary>
  Private Shared ReadOnly Server As String = If(Environment.GetEnvironmentVariable("MILARA_MYSQL"), "127.0.0.1:3306")

  Protected Overrides ReadOnly Property Kind As DBServerType = DBServerType.MY_SQL
  Protected Overrides Function Open(Optional bad As Boolean = False) As DataBase
    Return New DataBase(Kind, "milara_test", If(bad, "wrong", "milara"), Server, "milara")
  End Function

  ''' <summary>
  ''' Row 4's Data_Value 'abc' fails the GetNumericValues regex, leaving 2.5, 10 and 4. Their mean
  ''' is 5.5 and the squared deviations sum to 31.5. Dividing by 3 gives 10.5, whose square root is
  ''' 3.2404, so the expected value is the population deviation.
  ''' </summary>
  <Fact> Public Sub RunsTheSqlTextHelpersOnTheServer()
    Dim k = DBServerType.MY_SQL
    Using db As DataBase = Filled()
      db.ExecuteNonQuery("INSERT INTO " & Table & " VALUES (4, 'it''s', 'abc')")
      Dim stdDev = db.ExecuteScalar("SELECT " & DataBase.GetStdDevFunction(k) & "(" & DataBase.MakeNumericData(k, "Data_Value") & _
                                    ") FROM " & Table & " WHERE " & DataBase.GetNumericValues("Data_Value", k))
      Assert.Equal(3.2404, Math.Round(CDbl(stdDev), 4))
      ' name <> 'it''s' drops row 4, and also row 3, because comparing NULL is never true. The
      ' order stays textual, so '2.5' sorts before '10' descending.
      Dim rows = db.ExecuteDataset("SELECT " & DataBase.GetConcatenatedValues("id,name", k) & ", " & DataBase.TypeCastToString("id", k) & _
                                   ", " & DataBase.MakeRegionalNumericData(k, "Data_Value") & " FROM " & Table & " WHERE name <> '" & _
                                   DataBase.RemoveQuotes("it's") & "' " & DataBase.GetAccurateSort("ORDER BY Data_Value desc", k)).Tables(0).Rows
      Assert.Equal({"1_a", "1", "2.5", "2_b", "2", "10"}, rows.Cast(Of DataRow).SelectMany(Function(r) r.ItemArray).Select(Function(v) CStr(v)))
    End Using
  End Sub
End Class

''' <summary>MS_ACCESS and ORACLE run on the OleDb stand-in, over a SQLite file that the test makes.</summary>
Public Class AccessJobs
  Inherits JobTests
  ''' <summary>
  ''' GetTempFileName creates an empty file, which SQLite opens read-write as an empty database.
  ''' </summary>
  Private ReadOnly File As String = IO.Path.GetTempFileName()

  Protected Overrides ReadOnly Property Kind As DBServerType = DBServerType.MS_ACCESS
  Protected Overrides Function Open(Optional bad As Boolean = False) As DataBase
    Return New DataBase(Kind, File & If(bad, ".missing", ""), "")
  End Function
End Class

Public Class OracleJobs
  Inherits JobTests
  Private ReadOnly File As String = IO.Path.GetTempFileName()

  Protected Overrides ReadOnly Property Kind As DBServerType = DBServerType.ORACLE
  Protected Overrides Function Open(Optional bad As Boolean = False) As DataBase
    ' Oracle's connection string takes Data Source from the server argument, so the file goes
    ' there and the database argument stays empty.
    Return New DataBase(Kind, "", "secret", File & If(bad, ".missing", ""), "scott")
  End Function
End Class

''' <summary>SQL_Server and SQL_Server_OLE run against the SQL Server stand-in whose "host,port" MILARA_SQLSERVER names.</summary>
Public Class SqlServerJobs
  Inherits JobTests
  Protected Overrides ReadOnly Property Kind As DBServerType = DBServerType.SQL_Server
  Protected Overrides Function Open(Optional bad As Boolean = False) As DataBase
    ' The bad case names a catalog whose .db file is absent from the server's folder.
    Return New DataBase(Kind, If(bad, "no_such_db", "milara_test"), "pw", Environment.GetEnvironmentVariable("MILARA_SQLSERVER"), "sa")
  End Function
End Class

''' <summary>
''' Only Kind changes. The sqloledb provider string is mapped to SqlClient with the same keys, so
''' both classes reach the same server.
''' </summary>
Public Class SqlServerOleJobs
  Inherits SqlServerJobs
  Protected Overrides ReadOnly Property Kind As DBServerType = DBServerType.SQL_Server_OLE
End Class
