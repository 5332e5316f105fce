''' <summary>
''' Holds one open database connection and runs text SQL through it for five server kinds: Access,
''' Oracle and SQL Server over OLE DB, SQL Server over SqlClient, and MySQL. The constructor builds
''' a connection string, opens the matching connection class and records the server kind. Each
''' instance method then switches on that kind to cast the stored connection and create the matching
''' command, which PrepareCommand binds to that same connection. Shared helpers return SQL fragments
''' in each dialect (casts, numeric tests, concatenation, sort keys) for callers to splice into
''' queries. Calls belong between construction and Dispose, which closes the connection.
''' </summary>
Public Class DataBase
  Implements IDisposable

#Region " Class Member Declarations "

  ''' <summary>
  ''' Typed Object so one field can hold any of the three connection classes; every method casts it
  ''' by m_ServerType, so the class stored and the kind recorded must always match.
  ''' </summary>
  Private m_Conn As Object
  ''' <summary>
  ''' Set by the constructor only after the connection has opened, and never changed after that.
  ''' </summary>
  Private m_ServerType As DBServerType

#End Region '" Class Member Declarations "

#Region " Connection Handling "

  ''' <summary>
  ''' Finalize and terminate the database server connection
  ''' </summary>
  Public Sub Dispose() Implements IDisposable.Dispose
    ' Each branch casts to the class the constructor created for that kind; a kind that matches no
    ' case leaves the connection untouched.
    Select Case m_ServerType
      Case DBServerType.MS_ACCESS
        With CType(m_Conn, OleDb.OleDbConnection)
          ' Close runs only while the connection is not yet closed, so calling Dispose after the
          ' connection was closed elsewhere still reaches Dispose below.
          If .State <> ConnectionState.Closed Then
            .Close()
          End If
          .Dispose()
          ' Only the Access path asks OLE DB to release its object pool once the last underlying
          ' connection is released.
          Call OleDb.OleDbConnection.ReleaseObjectPool()
        End With
      Case DBServerType.MY_SQL
        With CType(m_Conn, MySql.Data.MySqlClient.MySqlConnection)
          If .State <> ConnectionState.Closed Then
            .Close()
          End If
          .Dispose()
        End With
      Case DBServerType.ORACLE
        With CType(m_Conn, OleDb.OleDbConnection)
          If .State <> ConnectionState.Closed Then
            .Close()
          End If
          .Dispose()
        End With
      Case DBServerType.SQL_Server
        With CType(m_Conn, SqlClient.SqlConnection)
          If .State <> ConnectionState.Closed Then
            .Close()
          End If
          .Dispose()
        End With
      Case DBServerType.SQL_Server_OLE
        With CType(m_Conn, OleDb.OleDbConnection)
          If .State <> ConnectionState.Closed Then
            .Close()
          End If
          .Dispose()
        End With
    End Select
  End Sub

  ''' <summary>
  ''' Returns the database connection object
  ''' </summary>
  Public ReadOnly Property GetConnection() As Object
    Get
      ' Hands out the live shared connection, so anything the caller does to it, such as closing
      ' it, affects every later query on this instance.
      Return m_Conn
    End Get
  End Property

  ''' <summary>
  ''' To Create the ConnectionString
  ''' </summary>
  ''' <param name="p_ServerType">Database Type</param>
  ''' <param name="p_DbName">Database Name</param>
  ''' <param name="p_Password">Password</param>
  ''' <param name="p_ServerName">Server Name</param>
  ''' <param name="p_UserName">User Name</param>
  Public Shared Function GetConnectionString(ByVal p_ServerType As DBServerType, ByVal p_DbName As String, _
                                            ByVal p_Password As String, Optional ByVal p_ServerName As String = "", _
                                            Optional ByVal p_UserName As String = "") As String
    ' A kind that matches no case falls off the end and returns Nothing.
    Select Case p_ServerType
      Case DBServerType.MS_ACCESS
        ' For Access, p_DbName is the data source, that is the database file; p_ServerName and
        ' p_UserName are not used.
        Return "Provider = Microsoft.Jet.OLEDB.4.0;Data source =" & p_DbName & _
                 ";Jet OLEDB:Database Password=" & p_Password & ";Persist Security Info=False;"
      Case DBServerType.MY_SQL
        ' p_ServerName must have the form host:port, e.g. "myhost:3306" gives
        ' Server=myhost;Port=3306. Without a colon arrData has one element and arrData(1) throws
        ' IndexOutOfRangeException; any parts after a second colon are dropped.
        Dim arrData As String() = p_ServerName.Split(":"c)
        Return "Server=" & arrData(0) & ";Port=" & arrData(1) & ";Database=" & p_DbName & ";Uid=" & _
                  p_UserName & ";Pwd=" & p_Password & ";"
      Case DBServerType.ORACLE
        ' The Oracle string takes the server name as its data source and does not use p_DbName.
        Return "Provider=msdaora;Data Source=" & p_ServerName & ";User Id=" & p_UserName & ";Password=" & p_Password & ";"
      Case DBServerType.SQL_Server
        ' SqlClient takes no Provider key; the OLE DB form below uses the same keys plus
        ' Provider=sqloledb.
        Return "Data Source=" & p_ServerName & ";Initial Catalog=" & p_DbName & ";User Id=" & p_UserName & _
                  ";Password=" & p_Password & ";"
      Case DBServerType.SQL_Server_OLE
        Return "Provider=sqloledb;Data Source=" & p_ServerName & ";Initial Catalog=" & p_DbName & ";User Id=" & p_UserName & _
                  ";Password=" & p_Password & ";"
    End Select
  End Function

  ''' <summary>
  ''' Provides the information regarding the emun for the Database
  ''' </summary>
  Public ReadOnly Property ServerType() As DBServerType
    Get
      Return m_ServerType
    End Get
  End Property

  ''' <summary>
  ''' Returns the ConnectionString for the database connection
  ''' </summary>
  Public ReadOnly Property ConnectionString() As String
    Get
      ' Reads the string back from the live connection instead of rebuilding it. For SqlClient,
      ' with the default Persist Security Info, the password is not returned once the connection
      ' has opened.
      Select Case m_ServerType
        Case DBServerType.MS_ACCESS
          Return CType(m_Conn, OleDb.OleDbConnection).ConnectionString
        Case DBServerType.MY_SQL
          Return CType(m_Conn, MySql.Data.MySqlClient.MySqlConnection).ConnectionString
        Case DBServerType.ORACLE
          Return CType(m_Conn, OleDb.OleDbConnection).ConnectionString
        Case DBServerType.SQL_Server
          Return CType(m_Conn, SqlClient.SqlConnection).ConnectionString
        Case DBServerType.SQL_Server_OLE
          Return CType(m_Conn, OleDb.OleDbConnection).ConnectionString
      End Select

    End Get
  End Property

  '''<summary>
  '''Constructor for the connection object
  '''</summary>
  '''<param name="p_ServerType">Database Type</param>
  '''<param name="p_DbName">Database Name</param>
  '''<param name="p_Password">Password</param>
  '''<param name="p_ServerName">Server Name</param>
  '''<param name="p_UserName">User Name</param>
  Public Sub New(ByVal p_ServerType As DBServerType, ByVal p_DbName As String, ByVal p_Password As String, _
                 Optional ByVal p_ServerName As String = "", Optional ByVal p_UserName As String = "")
    ' Any failure while building or opening is rethrown as ApplicationException carrying the first
    ' exception's message and that exception's InnerException; the first exception itself is not
    ' attached.
    Try
      Select Case p_ServerType
        Case DBServerType.MS_ACCESS
          m_Conn = New OleDb.OleDbConnection(GetConnectionString(p_ServerType, p_DbName, p_Password, p_ServerName, p_UserName))
          ' The connection is opened here and stays open for the life of the instance; the query
          ' methods never open it themselves.
          DirectCast(m_Conn, OleDb.OleDbConnection).Open()
        Case DBServerType.MY_SQL
          m_Conn = New MySql.Data.MySqlClient.MySqlConnection(GetConnectionString(p_ServerType, p_DbName, p_Password, p_ServerName, p_UserName))
          DirectCast(m_Conn, MySql.Data.MySqlClient.MySqlConnection).Open()
        Case DBServerType.ORACLE
          m_Conn = New OleDb.OleDbConnection(GetConnectionString(p_ServerType, p_DbName, p_Password, p_ServerName, p_UserName))
          DirectCast(m_Conn, OleDb.OleDbConnection).Open()
        Case DBServerType.SQL_Server
          m_Conn = New SqlClient.SqlConnection(GetConnectionString(p_ServerType, p_DbName, p_Password, p_ServerName, p_UserName))
          DirectCast(m_Conn, SqlClient.SqlConnection).Open()
        Case DBServerType.SQL_Server_OLE
          m_Conn = New OleDb.OleDbConnection(GetConnectionString(p_ServerType, p_DbName, p_Password, p_ServerName, p_UserName))
          DirectCast(m_Conn, OleDb.OleDbConnection).Open()
      End Select
      ' Reached only after Open succeeded, so the kind is recorded only for a working connection.
      m_ServerType = p_ServerType
    Catch ex As Exception
      Throw New ApplicationException(ex.Message, ex.InnerException)
    End Try
  End Sub

#End Region '" Connection Handling "

#Region " ExecuteDataSet "
  '''<summary>
  '''Execute a SQL query, to retreive all recodes in the dataset which belongs to the parameter table
  '''</summary>
  '''<param name="Query">SQL query</param>
  Public Function ExecuteDataset(ByVal Query As String) As DataSet
    ' Typed Object so the Finally block can dispose whichever command class was made; it stays
    ' Nothing when no case matched, and Finally then skips it.
    Dim objCommand As Object = Nothing
    Dim sdataset As New DataSet
    Try
      Select Case m_ServerType
        Case DBServerType.MS_ACCESS
          objCommand = New OleDb.OleDbCommand
          ' 300 seconds. The MySQL branch sets no timeout, so the provider's default applies
          ' there.
          CType(objCommand, OleDb.OleDbCommand).CommandTimeout = 300
          PrepareCommand(objCommand, Query, Nothing)
          With New OleDb.OleDbDataAdapter(CType(objCommand, OleDb.OleDbCommand))
            ' The connection is already open, so Fill leaves it open. Each result set of the query
            ' becomes one table in sdataset.
            .Fill(sdataset)
            .Dispose()
          End With
          ' The copy is taken before Finally disposes sdataset, so the caller gets a DataSet that
          ' Finally does not touch. A kind matching no case returns Nothing.
          Return sdataset.Copy()
        Case DBServerType.MY_SQL
          objCommand = New MySql.Data.MySqlClient.MySqlCommand
          PrepareCommand(objCommand, Query, Nothing)
          With New MySql.Data.MySqlClient.MySqlDataAdapter(CType(objCommand, MySql.Data.MySqlClient.MySqlCommand))
            .Fill(sdataset)
            .Dispose()
          End With
          Return sdataset.Copy()
        Case DBServerType.ORACLE
          objCommand = New OleDb.OleDbCommand
          CType(objCommand, OleDb.OleDbCommand).CommandTimeout = 300
          PrepareCommand(objCommand, Query, Nothing)
          With New OleDb.OleDbDataAdapter(CType(objCommand, OleDb.OleDbCommand))
            .Fill(sdataset)
            .Dispose()
          End With
          Return sdataset.Copy()
        Case DBServerType.SQL_Server
          objCommand = New SqlClient.SqlCommand
          CType(objCommand, SqlClient.SqlCommand).CommandTimeout = 300
          PrepareCommand(objCommand, Query, Nothing)
          With New SqlClient.SqlDataAdapter(CType(objCommand, SqlClient.SqlCommand))
            .Fill(sdataset)
            .Dispose()
          End With
          Return sdataset.Copy()
        Case DBServerType.SQL_Server_OLE
          objCommand = New OleDb.OleDbCommand
          CType(objCommand, OleDb.OleDbCommand).CommandTimeout = 300
          PrepareCommand(objCommand, Query, Nothing)
          With New OleDb.OleDbDataAdapter(CType(objCommand, OleDb.OleDbCommand))
            .Fill(sdataset)
            .Dispose()
          End With
          Return sdataset.Copy()
      End Select
    Finally
      ' Runs after the return value is computed and also when Fill throws; the exception still
      ' reaches the caller.
      If Not IsNothing(objCommand) Then
        Select Case m_ServerType
          Case DBServerType.MS_ACCESS
            With CType(objCommand, OleDb.OleDbCommand)
              ' Clearing detaches the parameter objects from this command; a provider lets a
              ' parameter belong to only one command's collection at a time, so cleared objects
              ' can be attached again.
              .Parameters.Clear()
              .Dispose()
            End With
          Case DBServerType.MY_SQL
            With CType(objCommand, MySql.Data.MySqlClient.MySqlCommand)
              .Parameters.Clear()
              .Dispose()
            End With
          Case DBServerType.ORACLE
            With CType(objCommand, OleDb.OleDbCommand)
              .Parameters.Clear()
              .Dispose()
            End With
          Case DBServerType.SQL_Server
            With CType(objCommand, SqlClient.SqlCommand)
              .Parameters.Clear()
              .Dispose()
            End With
          Case DBServerType.SQL_Server_OLE
            With CType(objCommand, OleDb.OleDbCommand)
              .Parameters.Clear()
              .Dispose()
            End With
        End Select
      End If
      sdataset.Dispose()
    End Try
  End Function

#End Region '" ExecuteDataSet "

#Region " ExecuteScalar "
  '''<summary>
  '''Execute a SQL query and return the first column of the first row of the result
  '''</summary>
  '''<param name="query">SQL query</param>
  Public Function ExecuteScalar(ByVal query As String) As Object
    Dim command As Object
    Dim returnValue As Object
    ' No CommandTimeout is set here, so each provider's default applies. A kind matching no case
    ' returns Nothing.
    Select Case m_ServerType
      Case DBServerType.MS_ACCESS
        command = New OleDb.OleDbCommand
        PrepareCommand(command, query, Nothing)
        With CType(command, OleDb.OleDbCommand)
          ' Returns the first column of the first row, Nothing when the query yields no rows, and
          ' DBNull.Value when that cell is null.
          returnValue = .ExecuteScalar()
          .Parameters.Clear()
          .Dispose()
        End With
      Case DBServerType.MY_SQL
        command = New MySql.Data.MySqlClient.MySqlCommand
        PrepareCommand(command, query, Nothing)
        With CType(command, MySql.Data.MySqlClient.MySqlCommand)
          returnValue = .ExecuteScalar()
          .Parameters.Clear()
          .Dispose()
        End With
      Case DBServerType.ORACLE
        command = New OleDb.OleDbCommand
        PrepareCommand(command, query, Nothing)
        With CType(command, OleDb.OleDbCommand)
          returnValue = .ExecuteScalar()
          .Parameters.Clear()
          .Dispose()
        End With
      Case DBServerType.SQL_Server
        command = New SqlClient.SqlCommand
        PrepareCommand(command, query, Nothing)
        With CType(command, SqlClient.SqlCommand)
          returnValue = .ExecuteScalar()
          .Parameters.Clear()
          .Dispose()
        End With
      Case DBServerType.SQL_Server_OLE
        command = New OleDb.OleDbCommand
        PrepareCommand(command, query, Nothing)
        With CType(command, OleDb.OleDbCommand)
          returnValue = .ExecuteScalar()
          .Parameters.Clear()
          .Dispose()
        End With
    End Select
    Return returnValue
  End Function

#End Region '" ExecuteScalar "

#Region " ExecuteReader "
  '''<summary>
  '''Execute a SQL query, to retreive all recodes in the dataReader which belongs to the parameter table
  '''</summary>
  '''<param name="query">SQL query</param>
  Public Function ExecuteReader(ByVal query As String, Optional ByVal p_CommandBehaviour As CommandBehavior = CommandBehavior.Default) As Object
    Dim command As Object
    Dim returnValue As Object
    ' Returns the provider's own reader as Object; the caller casts it and must close it. The
    ' command stays bound to the shared connection, so on SqlClient and MySQL no other command can
    ' run on this instance while the reader is open.
    Select Case m_ServerType
      Case DBServerType.MS_ACCESS
        command = New OleDb.OleDbCommand
        PrepareCommand(command, query, Nothing)
        With CType(command, OleDb.OleDbCommand)
          ' Passing CommandBehavior.CloseConnection closes the shared connection when the reader
          ' closes, and every later call on this instance then finds it closed.
          returnValue = .ExecuteReader(p_CommandBehaviour)
          .Parameters.Clear()
        End With
      Case DBServerType.MY_SQL
        command = New MySql.Data.MySqlClient.MySqlCommand
        PrepareCommand(command, query, Nothing)
        With CType(command, MySql.Data.MySqlClient.MySqlCommand)
          returnValue = .ExecuteReader(p_CommandBehaviour)
          .Parameters.Clear()
        End With
      Case DBServerType.ORACLE
        command = New OleDb.OleDbCommand
        PrepareCommand(command, query, Nothing)
        With CType(command, OleDb.OleDbCommand)
          returnValue = .ExecuteReader(p_CommandBehaviour)
          .Parameters.Clear()
        End With
      Case DBServerType.SQL_Server
        command = New SqlClient.SqlCommand
        PrepareCommand(command, query, Nothing)
        With CType(command, SqlClient.SqlCommand)
          returnValue = .ExecuteReader(p_CommandBehaviour)
          .Parameters.Clear()
        End With
      Case DBServerType.SQL_Server_OLE
        command = New OleDb.OleDbCommand
        PrepareCommand(command, query, Nothing)
        With CType(command, OleDb.OleDbCommand)
          returnValue = .ExecuteReader(p_CommandBehaviour)
          .Parameters.Clear()
        End With
    End Select
    Return returnValue
  End Function

#End Region '" ExecuteReader "

#Region " Extract DataView "

  '''<summary>
  '''Executes a SQL query and returns a view of a copy of the first result table
  '''</summary>
  '''<param name="query">The SQL query</param>
  Public Function ExtractDataView(ByVal query As String) As DataView
    Dim ds As DataSet
    Dim dv As DataView
    ' ExecuteDataset already returns a copy; a query producing no result set yields no table, and
    ' Tables(0) below then throws.
    ds = ExecuteDataset(query)
    With ds
      ' Copy gives the view a table that does not belong to ds, so disposing ds afterwards leaves
      ' the returned view's table in place.
      dv = .Tables(0).Copy().DefaultView
      .Dispose()
    End With
    Return dv
  End Function
#End Region '" Extract DataView "

#Region " ExecuteNonQuery "
  '''<summary>
  '''Executes a SQL statement (INSERT, DELETE, UPDATE)
  '''</summary>
  '''<param name="query">SQL Statement</param>
  Public Function ExecuteNonQuery(ByVal query As String) As Integer
    Dim command As Object
    Dim returnValue As Integer
    ' The result is the row count reported by the provider; statements with no row count, such as
    ' DDL, commonly give -1. A kind matching no case returns 0.
    Select Case m_ServerType
      Case DBServerType.MS_ACCESS
        command = New OleDb.OleDbCommand
        PrepareCommand(command, query, Nothing)
        With CType(command, OleDb.OleDbCommand)
          returnValue = .ExecuteNonQuery()
          .Parameters.Clear()
          .Dispose()
        End With
      Case DBServerType.MY_SQL
        command = New MySql.Data.MySqlClient.MySqlCommand
        PrepareCommand(command, query, Nothing)
        With CType(command, MySql.Data.MySqlClient.MySqlCommand)
          returnValue = .ExecuteNonQuery()
          .Parameters.Clear()
          .Dispose()
        End With
      Case DBServerType.ORACLE
        command = New OleDb.OleDbCommand
        PrepareCommand(command, query, Nothing)
        With CType(command, OleDb.OleDbCommand)
          returnValue = .ExecuteNonQuery()
          .Parameters.Clear()
          .Dispose()
        End With
      Case DBServerType.SQL_Server
        command = New SqlClient.SqlCommand
        PrepareCommand(command, query, Nothing)
        With CType(command, SqlClient.SqlCommand)
          returnValue = .ExecuteNonQuery()
          .Parameters.Clear()
          .Dispose()
        End With
      Case DBServerType.SQL_Server_OLE
        command = New OleDb.OleDbCommand
        PrepareCommand(command, query, Nothing)
        With CType(command, OleDb.OleDbCommand)
          returnValue = .ExecuteNonQuery()
          .Parameters.Clear()
          .Dispose()
        End With
    End Select
    Return returnValue
  End Function

#End Region '" ExecuteNonQuery "

#Region " (Private) : Prepare Command "
  '''<summary>
  '''Prepare the parameters for the database connection 
  '''</summary>
  '''<param name="command">SQL Statement</param>
  '''<param name="Query">SQL Statement</param>
  '''<param name="commandParameters">Paramerters</param>
  Private Sub PrepareCommand(ByVal command As Object, ByVal Query As String, Optional ByVal commandParameters() As Object = Nothing)
    ' The command must be the class matching m_ServerType or the cast throws InvalidCastException.
    ' CommandType.Text sends the query exactly as given, with no transaction attached.
    Select Case m_ServerType
      Case DBServerType.MS_ACCESS
        With CType(command, OleDb.OleDbCommand)
          .Connection = CType(m_Conn, OleDb.OleDbConnection)
          .CommandText = Query
          .CommandType = CommandType.Text
        End With
      Case DBServerType.MY_SQL
        With CType(command, MySql.Data.MySqlClient.MySqlCommand)
          .Connection = CType(m_Conn, MySql.Data.MySqlClient.MySqlConnection)
          .CommandText = Query
          .CommandType = CommandType.Text
        End With
      Case DBServerType.ORACLE
        With CType(command, OleDb.OleDbCommand)
          .Connection = CType(m_Conn, OleDb.OleDbConnection)
          .CommandText = Query
          .CommandType = CommandType.Text
        End With
      Case DBServerType.SQL_Server
        With CType(command, SqlClient.SqlCommand)
          .Connection = CType(m_Conn, SqlClient.SqlConnection)
          .CommandText = Query
          .CommandType = CommandType.Text
        End With
      Case DBServerType.SQL_Server_OLE
        With CType(command, OleDb.OleDbCommand)
          .Connection = CType(m_Conn, OleDb.OleDbConnection)
          .CommandText = Query
          .CommandType = CommandType.Text
        End With
    End Select
    ' Parameters are attached only when an array is passed.
    If (commandParameters IsNot Nothing) Then
      ' Attach the parameters to the command object
      AttachParameters(command, commandParameters)
    End If
  End Sub

#End Region '" (Private) : Prepare Command "

#Region "  Attach Parameters : Private"

  '''<summary>
  ''' This method assigns an array of values to an IDataParameterCollection.Also assigns the OUTPUT parameter a null value.
  ''' Parameters are returned to caller 
  '''</summary>
  '''<param name="command">command object</param>
  '''<param name="commandParameters">array of IDataParameters</param>
  Private Sub AttachParameters(ByVal command As Object, ByVal commandParameters As Object())
    ' Each array element must be the parameter class for the current kind and not Nothing;
    ' otherwise the For Each cast or the read of p.Direction throws partway, leaving earlier
    ' elements already added.
    Select Case m_ServerType
      Case DBServerType.MS_ACCESS
        With CType(command, OleDb.OleDbCommand)
          For Each p As OleDb.OleDbParameter In commandParameters
            If p.Direction = ParameterDirection.InputOutput And p.Value Is Nothing Then
              p.Value = Nothing
            End If
            .Parameters.Add(p)
          Next
        End With
      Case DBServerType.MY_SQL
        With CType(command, MySql.Data.MySqlClient.MySqlCommand)
          For Each p As MySql.Data.MySqlClient.MySqlParameter In commandParameters
            If p.Direction = ParameterDirection.InputOutput And p.Value Is Nothing Then
              p.Value = Nothing
            End If
            .Parameters.Add(p)
          Next
        End With
      Case DBServerType.ORACLE
        With CType(command, OleDb.OleDbCommand)
          For Each p As OleDb.OleDbParameter In commandParameters
            If p.Direction = ParameterDirection.InputOutput And p.Value Is Nothing Then
              p.Value = Nothing
            End If
            .Parameters.Add(p)
          Next
        End With
      Case DBServerType.SQL_Server
        With CType(command, SqlClient.SqlCommand)
          For Each p As SqlClient.SqlParameter In commandParameters
            If p.Direction = ParameterDirection.InputOutput And p.Value Is Nothing Then
              p.Value = Nothing
            End If
            .Parameters.Add(p)
          Next
        End With
      Case DBServerType.SQL_Server_OLE
        With CType(command, OleDb.OleDbCommand)
          For Each p As OleDb.OleDbParameter In commandParameters
            If p.Direction = ParameterDirection.InputOutput And p.Value Is Nothing Then
              p.Value = Nothing
            End If
            .Parameters.Add(p)
          Next
        End With
    End Select
  End Sub

#End Region '"  Attach Parameters : Private"

#Region " Database Specific property and functions "

  Public Shared Function MakeNumericData(ByVal p_ServerType As DBServerType, ByVal p_FieldName As String) As String
    ' For a field "Qty": Access gives cdbl(Qty), SQL Server gives cast(Qty as float), MySQL and
    ' Oracle return Qty unchanged. A kind matching no case returns Nothing.
    Select Case p_ServerType
      Case DBServerType.MS_ACCESS
        Return "cdbl(" & p_FieldName & ")"
      Case DBServerType.MY_SQL
        Return p_FieldName
      Case DBServerType.ORACLE
        Return p_FieldName
      Case DBServerType.SQL_Server
        Return "cast(" & p_FieldName & " as float)"
      Case DBServerType.SQL_Server_OLE
        Return "cast(" & p_FieldName & " as float)"
    End Select
  End Function

  Public Shared Function GetNumericValues(ByVal p_ColumName As String, ByVal p_ServerType As DBServerType) As String
    ' Returns a condition for a WHERE clause that is true where the column's text reads as a
    ' number.
    Select Case p_ServerType

      Case DBServerType.MS_ACCESS
        Dim sDecimal As String, sSeparator As String
        'Check if the Decimal value is same as Regional Settings  
        sDecimal = """" & "." & """"
        sSeparator = System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator
        If sDecimal <> """" & sSeparator & """" Then
          ' Swaps the first dot in Data_Value for the culture separator. With a comma culture,
          ' "3.5" gives instr 2, so mid(1,1) "3" + "," + mid(3) "5" = "3,5"; with no dot instr is
          ' 0, the false branch gives "" + the whole value, unchanged. In this branch the
          ' expression reads Data_Value, whatever p_ColumName holds.
          Dim Valstr As String = " iif(instr(Data_Value, " & sDecimal & "), mid(Data_Value, 1, instr(Data_Value, " _
                                 & sDecimal & ") - 1) + """ & sSeparator & """ + mid(Data_Value, instr(Data_Value, " _
                                 & sDecimal & ") + 1),  mid(Data_Value, 1, instr(Data_Value, " _
                                 & sDecimal & ")) + mid(Data_Value, instr(Data_Value, " & sDecimal & ") + 1)) "
          ' Access ISNUMERIC yields a boolean that a WHERE clause can use directly.
          Return "ISNUMERIC(" & Valstr & ")"
        Else
          Return "ISNUMERIC(" & p_ColumName & ")"
        End If
      Case DBServerType.MY_SQL
        ' The pattern accepts an optional sign then digits with an optional dot and fraction, or a
        ' dot followed by digits: "-12", "5.", ".5" and "+3.25" match; "1e5", "", "-" and "1,5" do
        ' not.
        Return p_ColumName & " REGEXP '^[-+]?([0-9]+[.]?[0-9]*|[.][0-9]+)$' "
      Case DBServerType.ORACLE
        Return "REGEXP_LIKE(" & p_ColumName & ", '^[-+]?([0-9]+[.]?[0-9]*|[.][0-9]+)$') "
      Case DBServerType.SQL_Server
        ' SQL Server ISNUMERIC returns 0 or 1, so the comparison turns it into a condition.
        Return "ISNUMERIC(" & p_ColumName & ")=1"
      Case DBServerType.SQL_Server_OLE
        Return "ISNUMERIC(" & p_ColumName & ")=1"
    End Select

  End Function


  ''' <summary>
  ''' This function Makes the RegionalNumeric rep of value
  ''' "." here means one,ten,etc. But in Locals it will be for one it will ,,(comma two dots)  for one. So in those cases replace dots with commas
  ''' </summary>
  ''' <param name="p_ServerType">Database Type</param>
  ''' <param name="p_ColumName">column Name</param>
  ''' <returns>Comaprision String</returns>
  Public Shared Function MakeRegionalNumericData(ByVal p_ServerType As DBServerType, ByVal p_ColumName As String) As String
    ' Same locale rewrite as GetNumericValues, then wrapped by MakeNumericData. On SQL Server,
    ' col gives cast((col) as float). On MySQL it is the CAST to DOUBLE and on Oracle the CAST
    ' to NUMBER, so decimals are kept.
    Select Case p_ServerType
      Case DBServerType.MS_ACCESS
        'Check if the Decimal value is same as Regional Settings  
        Dim sDecimal As String, sSeparator As String
        sDecimal = """" & "." & """"
        sSeparator = System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator
        If sDecimal <> """" & sSeparator & """" Then
          Dim Valstr As String = " iif(instr(Data_Value, " & sDecimal & "), mid(Data_Value, 1, instr(Data_Value, " _
                                 & sDecimal & ") - 1) + """ & sSeparator & """ + mid(Data_Value, instr(Data_Value, " _
                                 & sDecimal & ") + 1),  mid(Data_Value, 1, instr(Data_Value, " _
                                 & sDecimal & ")) + mid(Data_Value, instr(Data_Value, " & sDecimal & ") + 1)) "
          ' With a comma culture, Data_Value "3.5" becomes "3,5" and the result is cdbl of that
          ' rewritten text; with a dot culture it is cdbl(p_ColumName).
          Return MakeNumericData(p_ServerType, Valstr)
        Else
          Return MakeNumericData(p_ServerType, p_ColumName)
        End If
      Case DBServerType.MY_SQL
        Return MakeNumericData(p_ServerType, "CAST(" & p_ColumName & " as DOUBLE)")
      Case DBServerType.ORACLE
        Return MakeNumericData(p_ServerType, "CAST(" & p_ColumName & " as NUMBER)")
      Case DBServerType.SQL_Server
        Return MakeNumericData(p_ServerType, "(" & p_ColumName & ")")
      Case DBServerType.SQL_Server_OLE
        Return MakeNumericData(p_ServerType, "(" & p_ColumName & ")")
    End Select
  End Function

  Public Shared Function GetStdDevFunction(ByVal p_ServerType As DBServerType) As String
    ' Returns only the function name; the caller adds the argument, e.g. "stdev" & "(Price)".
    Select Case p_ServerType
      Case DBServerType.MS_ACCESS
        Return "stdev"
      Case DBServerType.MY_SQL
        Return "stddev"
      Case DBServerType.ORACLE
        Return "stddev"
      Case DBServerType.SQL_Server
        Return "stdev"
      Case DBServerType.SQL_Server_OLE
        Return "stdev"
    End Select
  End Function

  Public Shared Function TypeCastToString(ByVal p_Value As String, ByVal p_ServerType As DBServerType) As String
    ' On Oracle and SQL Server the text is cast to a type at most 60 characters long; the Access
    ' and MySQL forms give no length. For "Price" SQL Server gives cast(Price as varchar (60)).
    Select Case p_ServerType
      Case DBServerType.MS_ACCESS
        Return "cstr(" & p_Value & ")"
      Case DBServerType.MY_SQL
        Return "CAST(" & p_Value & " AS CHAR)"
      Case DBServerType.ORACLE
        Return "cast(" & p_Value & " as varchar2 (60))"
      Case DBServerType.SQL_Server
        Return "cast(" & p_Value & " as varchar (60))"
      Case DBServerType.SQL_Server_OLE
        Return "cast(" & p_Value & " as varchar (60))"
    End Select
  End Function


  Public Shared Function GetConcatenatedValues(ByVal p_sVals As String, ByVal p_ServerType As DBServerType) As String

    ' Splits on commas without trimming, so "A, B" passes " B" with its leading space into the
    ' SQL.
    Dim arrColumns() As String = Split(p_sVals, ",")
    Dim iLoop As Integer
    Dim strName As String = ""
    Dim sJoin As String = If(p_ServerType = DBServerType.ORACLE, " || ", " + ")

    ' Joins the columns with '_' between them. For "A,B" on SQL Server this gives cast(A as
    ' varchar (60)) + '_' + cast(B as varchar (60)); Oracle joins with || instead of +. On MySQL
    ' it gives CONCAT(A,'_',B). A null in any column makes the whole result null, except on
    ' Oracle, whose || takes a null as an empty string.
    For iLoop = 0 To UBound(arrColumns)
      Select Case p_ServerType
        Case DBServerType.SQL_Server, DBServerType.MS_ACCESS, DBServerType.ORACLE, DBServerType.SQL_Server_OLE
          ' An empty strName marks the first column, since TypeCastToString never returns an empty
          ' string for these kinds.
          If strName.Length = 0 Then
            strName = TypeCastToString(arrColumns(iLoop), p_ServerType)
          Else
            strName = strName & sJoin & "'_'" & sJoin & TypeCastToString(arrColumns(iLoop), p_ServerType)
          End If
        Case DBServerType.MY_SQL
          If strName.Length = 0 Then
            ' For "A,B,C": the first pass gives CONCAT(A, the middle pass appends ,'_',B and the
            ' last appends ,'_',C) for CONCAT(A,'_',B,'_',C); a single column is closed at once as
            ' CONCAT(A).
            strName = "CONCAT(" & arrColumns(iLoop)
            If UBound(arrColumns) = 0 Then strName = strName & ")"
          ElseIf iLoop = UBound(arrColumns) Then
            strName = strName & ",'_'," & arrColumns(iLoop) & ")"
          Else
            strName = strName & ",'_'," & arrColumns(iLoop)
          End If
      End Select

    Next

    ' A kind matching no case leaves strName empty and returns "".
    Return strName

  End Function


  ''' <summary>
  ''' This function introduces new codes for accurate sorting.
  ''' </summary>
  Public Shared Function GetAccurateSort(ByVal sSortString As String, ByVal p_ServerType As DBServerType) As String

    ' The search is case-sensitive, as is Replace below, so only the exact text Data_Value is
    ' rewritten; every occurrence of it is replaced.
    If sSortString.IndexOf("Data_Value") = -1 Then Return sSortString

    Select Case p_ServerType
      Case DBServerType.MS_ACCESS
        'Check if the Decimal value is same as Regional Settings  
        Dim sDecimal As String, sSeparator As String
        sDecimal = """" & "." & """"
        sSeparator = System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator
        If sDecimal <> """" & sSeparator & """" Then
          Dim Valstr As String = " iif(instr(Data_Value, " & sDecimal & "), mid(Data_Value, 1, instr(Data_Value, " _
                                 & sDecimal & ") - 1) + """ & sSeparator & """ + mid(Data_Value, instr(Data_Value, " _
                                 & sDecimal & ") + 1),  mid(Data_Value, 1, instr(Data_Value, " _
                                 & sDecimal & ")) + mid(Data_Value, instr(Data_Value, " & sDecimal & ") + 1)) "
          ' Each Data_Value becomes iif(isnumeric(x), cdbl(x)) with x the locale-rewritten value,
          ' so numeric text sorts by value: "9" before "10" instead of after it as text.
          sSortString = sSortString.Replace("Data_Value", "iif(isnumeric(" & Valstr & "), cdbl(" & Valstr & "))")
        Else
          sSortString = sSortString.Replace("Data_Value", "iif(isnumeric(Data_Value), cdbl(Data_Value))")
        End If
      Case DBServerType.MY_SQL
        Return sSortString
      Case DBServerType.ORACLE
        Return sSortString
      Case DBServerType.SQL_Server, DBServerType.SQL_Server_OLE
        ' The direction is read from the end of the whole string, so it must end in "asc" or
        ' "desc". Otherwise SQL Server gets the string unchanged.
        ' Where the leading number ends. A minus before a digit counts as part of it, so "-5" and
        ' "-5a" give -5.
        Dim sLeading As String = "PATINDEX('%[^0-9.]%', CASE WHEN Data_Value LIKE '-[0-9]%' THEN STUFF(Data_Value, 1, 1, '0') ELSE Data_Value END)"
        ' For "Data_Value asc" each occurrence becomes three keys: group 1 when the value holds
        ' only digits, dots and minus signs, else 2; then the leading number as Real; then the raw
        ' text. "12.5" plus the appended space finds no allowed-only mismatch before position 5,
        ' LEFT gives all 4 characters, group 1. "12kg" stops at 3, LEFT gives "12" of length 2,
        ' not 4, so group 2, and its leading number is 12.
        If Right(sSortString, 3).ToLower = "asc" Then
          ' For "-7.5x", STUFF gives "07.5x", PATINDEX finds x at 5, so LEFT("-7.5x", 4) = "-7.5".
          ' Text with no leading digits, such as "abc", gives position 1, LEFT of length 0 and
          ' CAST of an empty string, which SQL Server reads as 0.
          sSortString = sSortString.Replace("Data_Value", "CASE WHEN LEN(Data_Value) = LEN(LEFT(Data_Value, PATINDEX('%[^0-9.-]%', Data_Value + ' ') - 1)) THEN 1 ELSE 2 END,  CASE WHEN (" & sLeading & " > 0) THEN (CAST(LEFT(Data_Value, " & sLeading & " - 1) AS Real)) ELSE (CAST(Data_Value AS Real)) END, Data_Value")
        ElseIf Right(sSortString, 4).ToLower = "desc" Then
          ' Only the first two keys get DESC here; the raw Data_Value tie-break keeps the "desc"
          ' that already followed it, so "Data_Value desc" ends as "..., Data_Value desc".
          sSortString = sSortString.Replace("Data_Value", "CASE WHEN LEN(Data_Value) = LEN(LEFT(Data_Value, PATINDEX('%[^0-9.-]%', Data_Value + ' ') - 1)) THEN 1 ELSE 2 END DESC,  CASE WHEN (" & sLeading & " > 0) THEN (CAST(LEFT(Data_Value, " & sLeading & " - 1) AS Real)) ELSE (CAST(Data_Value AS Real)) END DESC, Data_Value")
        End If
    End Select

    Return sSortString
  End Function


#End Region '" Database Specific property and functions "

#Region " Common functions "
  '''<summary>
  ''' This function removes the Single quote from the passed value
  '''</summary>
  '''<param name="sString">The string to be Cleared of Quotes </param>
  Public Shared Function RemoveQuotes(ByVal sString As String) As String
    ' Doubles each single quote so the value can sit inside a single-quoted SQL literal: it's
    ' becomes it''s, used as 'it''s'.
    Return Replace(sString, "'", "''")
  End Function

  '''<summary>
  ''' This function replaces invalid filename characters with underscores
  '''</summary>
  '''<param name="sFileName">The filename to be fixed</param>
  Private Function MakeValidFileName(ByVal sFileName As String) As String
    ' Make sure the data has no invalid characters that should disallowed in the file name
    sFileName = Replace(sFileName, "\", "_")
    sFileName = Replace(sFileName, "/", "_")
    sFileName = Replace(sFileName, "*", "_")
    sFileName = Replace(sFileName, """", "_")
    sFileName = Replace(sFileName, "?", "_")
    sFileName = Replace(sFileName, "|", "_")
    sFileName = Replace(sFileName, "<", "_")
    sFileName = Replace(sFileName, ">", "_")
    sFileName = Replace(sFileName, ":", "_")
    ' '#' and the space are replaced too, although Windows allows them in file names.
    sFileName = Replace(sFileName, "#", "_")
    sFileName = Replace(sFileName, " ", "_")

    ' For "a b/c?.txt" the result is "a_b_c_.txt"; the dot is kept.
    Return sFileName
  End Function

#End Region '" Common functions "


End Class '""DataBase""
