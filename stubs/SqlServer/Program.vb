' A stand-in for SQL Server, over SQLite, so that System.Data.SqlClient has a server to talk to
' here. It speaks just enough of TDS 7.4 (the published MS-TDS protocol) for the connection string
' that DataBase.GetConnectionString writes, without encryption:
'   dotnet run --project stubs/SqlServer -- <port> <folder>
' listens on 127.0.0.1:<port>; a login's Initial Catalog is the SQLite file <folder>/<catalog>.db,
' opened read-write and never created. Credentials are not checked.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports Microsoft.Data.Sqlite

Module Program
  ' Packet types
  Private Const SqlBatch As Byte = &H1, Reply As Byte = &H4, Attention As Byte = &H6, Login7 As Byte = &H10, PreLogin As Byte = &H12
  ' DONE status bits
  Private Const DoneMore As UShort = &H1, DoneError As UShort = &H2, DoneCount As UShort = &H10, DoneAttention As UShort = &H20

  Private Folder As String

  Sub Main(args As String())
    Folder = args(1)
    Dim listener As New TcpListener(IPAddress.Loopback, CInt(args(0)))
    listener.Start()
    Console.WriteLine("listening on 127.0.0.1:" & args(0))
    Do
      Dim client As TcpClient = listener.AcceptTcpClient()
      Call New Threading.Thread(Sub() Serve(client)) With {.IsBackground = True}.Start()
    Loop
  End Sub

  ''' <summary>Answers one client's messages until it goes away.</summary>
  Private Sub Serve(client As TcpClient)
    Dim db As SqliteConnection = Nothing
    Dim packetSize As Integer = 4096
    Try
      Using client
        Dim stream As NetworkStream = client.GetStream()
        Do
          Dim type As Byte
          Dim message As Byte() = Receive(stream, type)
          Dim w As New BinaryWriter(New MemoryStream())
          Select Case type
            Case PreLogin
              ' VERSION, ENCRYPTION (not supported), INSTOPT and MARS (off), then their values.
              w.Write(New Byte() {0, 0, 21, 0, 6, 1, 0, 27, 0, 1, 2, 0, 28, 0, 1, 4, 0, 29, 0, 1, &HFF, 16, 0, 0, 0, 0, 0, 2, 0, 0})
            Case Login7
              Dim catalog As String = Encoding.Unicode.GetString(message, BitConverter.ToUInt16(message, 68), 2 * BitConverter.ToUInt16(message, 70))
              Try
                db = New SqliteConnection(New SqliteConnectionStringBuilder() With {
                  .DataSource = Path.Combine(Folder, catalog & ".db"), .Mode = SqliteOpenMode.ReadWrite}.ConnectionString)
                db.Open()
              Catch ex As SqliteException
                [Error](w, 18456, "Cannot open database """ & catalog & """ requested by the login. The login failed. " & ex.Message)
                Done(w, DoneError, 0, 0)
                Send(stream, w, packetSize)
                Return
              End Try
              Dim agreed As Integer = BitConverter.ToInt32(message, 8)
              Token(w, &HE3, Sub(t) EnvChange(t, 1, catalog, ""))
              Token(w, &HAD, Sub(t)
                               t.Write(New Byte() {1, &H74, 0, 0, 4})
                               BVarChar(t, "SQLite stand-in")
                               t.Write(New Byte() {16, 0, 0, 0})
                             End Sub)
              Token(w, &HE3, Sub(t) EnvChange(t, 4, CStr(agreed), CStr(packetSize)))
              Done(w, 0, 0, 0)
              Send(stream, w, packetSize)
              packetSize = agreed
              Continue Do
            Case SqlBatch
              ' The SQL text follows the ALL_HEADERS block, whose first DWORD is its length.
              Dim skip As Integer = BitConverter.ToInt32(message, 0)
              Run(w, db, Encoding.Unicode.GetString(message, skip, message.Length - skip))
            Case Attention
              Done(w, DoneAttention, 0, 0)
            Case Else
              [Error](w, 40000, "the stand-in does not take messages of type " & type)
              Done(w, DoneError, 0, 0)
          End Select
          Send(stream, w, packetSize)
        Loop
      End Using
    Catch ex As IOException
      ' The client went away.
    Finally
      If db IsNot Nothing Then db.Dispose()
    End Try
  End Sub

  ''' <summary>Runs a batch on SQLite and writes each result set, then a DONE with the affected-row count.</summary>
  Private Sub Run(w As BinaryWriter, db As SqliteConnection, sql As String)
    Try
      Dim affected As Integer
      Dim before As Long = TotalChanges(db)
      Using command As SqliteCommand = db.CreateCommand()
        command.CommandText = sql
        Using reader As SqliteDataReader = command.ExecuteReader()
          Do
            If reader.FieldCount > 0 Then
              Dim rows As New List(Of Object())
              While reader.Read()
                Dim values(reader.FieldCount - 1) As Object
                reader.GetValues(values)
                rows.Add(values)
              End While
              WriteRows(w, reader, rows)
              Done(w, DoneMore Or DoneCount, &HC1, rows.Count)
            End If
          Loop While reader.NextResult()
          affected = reader.RecordsAffected
        End Using
      End Using
      ' Microsoft.Data.Sqlite gives DDL the count of the last INSERT, UPDATE or DELETE again, so
      ' the count comes from SQLite's running total instead.
      Done(w, If(affected >= 0, DoneCount, 0US), 0, If(affected >= 0, TotalChanges(db) - before, 0))
    Catch ex As SqliteException
      [Error](w, 50000, ex.Message)
      Done(w, DoneError, 0, 0)
    End Try
  End Sub

  Private Function TotalChanges(db As SqliteConnection) As Long
    Using command As SqliteCommand = db.CreateCommand()
      command.CommandText = "SELECT total_changes()"
      Return CLng(command.ExecuteScalar())
    End Using
  End Function

  ''' <summary>COLMETADATA and a ROW a row. A column is bigint, float or nvarchar(max), as its values allow.</summary>
  Private Sub WriteRows(w As BinaryWriter, reader As SqliteDataReader, rows As List(Of Object()))
    Dim types(reader.FieldCount - 1) As Byte
    w.Write(CByte(&H81))
    w.Write(CUShort(reader.FieldCount))
    For i As Integer = 0 To reader.FieldCount - 1
      Dim column As Integer = i
      Dim present = rows.Select(Function(r) r(column)).Where(Function(v) Not IsDBNull(v)).ToList()
      types(i) = If(present.Count = 0, &HE7, If(present.All(Function(v) TypeOf v Is Long), &H26,
                 If(present.All(Function(v) TypeOf v Is Long OrElse TypeOf v Is Double), &H6D, &HE7)))
      w.Write(0UI)           ' user type
      w.Write(CUShort(1))    ' nullable
      w.Write(types(i))
      If types(i) = &HE7 Then
        w.Write(UShort.MaxValue)                        ' max
        w.Write(New Byte() {&H9, &H4, &HD0, &H0, &H34}) ' collation
      Else
        w.Write(CByte(8))
      End If
      BVarChar(w, reader.GetName(i))
    Next
    For Each row As Object() In rows
      w.Write(CByte(&HD1))
      For i As Integer = 0 To row.Length - 1
        If types(i) = &HE7 Then
          ' PLP: the whole length, one chunk, then a zero chunk; all ones for NULL.
          If IsDBNull(row(i)) Then
            w.Write(ULong.MaxValue)
          Else
            Dim text As Byte() = Encoding.Unicode.GetBytes(Convert.ToString(row(i), Globalization.CultureInfo.InvariantCulture))
            w.Write(CULng(text.Length))
            If text.Length > 0 Then w.Write(text.Length) : w.Write(text)
            w.Write(0)
          End If
        ElseIf IsDBNull(row(i)) Then
          w.Write(CByte(0))
        Else
          w.Write(CByte(8))
          If types(i) = &H26 Then w.Write(CLng(row(i))) Else w.Write(CDbl(row(i)))
        End If
      Next
    Next
  End Sub

  ''' <summary>Reads one message: the packets up to the one marked end of message.</summary>
  Private Function Receive(stream As Stream, ByRef type As Byte) As Byte()
    Dim message As New MemoryStream()
    Dim header(7) As Byte
    Do
      stream.ReadExactly(header)
      type = header(0)
      Dim body(((CInt(header(2)) << 8) Or header(3)) - 9) As Byte
      stream.ReadExactly(body)
      message.Write(body)
    Loop Until (header(1) And 1) = 1
    Return message.ToArray()
  End Function

  ''' <summary>Sends what w holds as a reply, cut into packets no larger than packetSize.</summary>
  Private Sub Send(stream As Stream, w As BinaryWriter, packetSize As Integer)
    Dim data As Byte() = CType(w.BaseStream, MemoryStream).ToArray()
    Dim offset As Integer = 0, id As Integer = 1
    Do
      Dim size As Integer = Math.Min(packetSize - 8, data.Length - offset)
      Dim last As Boolean = offset + size = data.Length
      Dim length As Integer = size + 8
      stream.Write(New Byte() {Reply, If(last, 1, 0), CByte(length >> 8), CByte(length And &HFF), 0, 0, CByte(id And &HFF), 0})
      stream.Write(data, offset, size)
      offset += size
      id += 1
    Loop Until offset = data.Length
  End Sub

  ''' <summary>A token with a USHORT length before its body.</summary>
  Private Sub Token(w As BinaryWriter, type As Byte, body As Action(Of BinaryWriter))
    Dim t As New BinaryWriter(New MemoryStream())
    body(t)
    Dim bytes As Byte() = CType(t.BaseStream, MemoryStream).ToArray()
    w.Write(type)
    w.Write(CUShort(bytes.Length))
    w.Write(bytes)
  End Sub

  Private Sub EnvChange(t As BinaryWriter, type As Byte, newValue As String, oldValue As String)
    t.Write(type)
    BVarChar(t, newValue)
    BVarChar(t, oldValue)
  End Sub

  Private Sub [Error](w As BinaryWriter, number As Integer, text As String)
    Token(w, &HAA, Sub(t)
                     t.Write(number)
                     t.Write(New Byte() {1, 16}) ' state, class
                     t.Write(CUShort(text.Length))
                     t.Write(Encoding.Unicode.GetBytes(text))
                     BVarChar(t, "SQLite stand-in")
                     BVarChar(t, "")
                     t.Write(1)                  ' line
                   End Sub)
  End Sub

  Private Sub Done(w As BinaryWriter, status As UShort, command As UShort, count As Long)
    w.Write(CByte(&HFD))
    w.Write(status)
    w.Write(command)
    w.Write(count)
  End Sub

  Private Sub BVarChar(w As BinaryWriter, text As String)
    w.Write(CByte(text.Length))
    w.Write(Encoding.Unicode.GetBytes(text))
  End Sub
End Module
