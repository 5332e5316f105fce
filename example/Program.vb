Imports System.Data
Imports MILARA

''' <summary>
''' Runs one SQL statement through DataBase.ExecuteDataset and prints the rows it gives back:
''' example &lt;DBServerType&gt; &lt;database&gt; &lt;password&gt; [&lt;server&gt; &lt;user&gt;] "&lt;SQL&gt;"
''' </summary>
Module Program
  Function Main(args As String()) As Integer
    If args.Length <> 4 AndAlso args.Length <> 6 Then
      Console.Error.WriteLine("usage: example <DBServerType> <database> <password> [<server> <user>] ""<SQL>""")
      Return 2
    End If
    Dim kind = CType([Enum].Parse(GetType(DBServerType), args(0)), DBServerType)
    Using db = If(args.Length = 6, New DataBase(kind, args(1), args(2), args(3), args(4)), New DataBase(kind, args(1), args(2)))
      Dim result As DataSet
      Try
        result = db.ExecuteDataset(args(args.Length - 1))
      Catch ex As Exception
        Console.Error.WriteLine("the SQL failed: " & ex.Message)
        Return 1
      End Try
      For Each table As DataTable In result.Tables
        For Each row As DataRow In table.Rows
          Console.WriteLine(String.Join(vbTab, row.ItemArray))
        Next
      Next
    End Using
    Return 0
  End Function
End Module
