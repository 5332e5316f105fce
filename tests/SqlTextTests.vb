Imports System.Globalization
Imports MILARA
Imports Xunit

''' <summary>Jobs 2, 8 and 9: the SQL text that the Shared functions write, for each server type.</summary>
Public Class SqlTextTests
  ''' <summary>
  ''' This order fixes the position of each expected string passed to Expect: Access, MySQL, Oracle,
  ''' SQL_Server, SQL_Server_OLE.
  ''' </summary>
  Private Shared ReadOnly Kinds As DBServerType() = {DBServerType.MS_ACCESS, DBServerType.MY_SQL, DBServerType.ORACLE,
                                                     DBServerType.SQL_Server, DBServerType.SQL_Server_OLE}
  ''' <summary>Data_Value with its "." swapped for a "," separator, as Access is given it.</summary>
  Private Const Comma As String = " iif(instr(Data_Value, "".""), mid(Data_Value, 1, instr(Data_Value, ""."") - 1) + "","" + mid(Data_Value, instr(Data_Value, ""."") + 1),  mid(Data_Value, 1, instr(Data_Value, ""."")) + mid(Data_Value, instr(Data_Value, ""."") + 1)) "
  ''' <summary>
  ''' Finds the position of the first character that is not a digit or dot. A leading minus before a
  ''' digit is first replaced by '0' so that negatives are not cut at the sign: '-12abc' becomes
  ''' '012abc', which gives 4. A wholly numeric value gives 0.
  ''' </summary>
  Private Const Leading As String = "PATINDEX('%[^0-9.]%', CASE WHEN Data_Value LIKE '-[0-9]%' THEN STUFF(Data_Value, 1, 1, '0') ELSE Data_Value END)"
  ''' <summary>
  ''' {0} is the direction and {1} is Leading. The first key ranks values made only of digits, dots
  ''' and minus signs (class 1) before the rest (class 2). The second key casts either the numeric
  ''' prefix or the whole value to Real, so '4kg' sorts as 4. The raw text breaks ties.
  ''' </summary>
  Private Const SortKeys As String = "CASE WHEN LEN(Data_Value) = LEN(LEFT(Data_Value, PATINDEX('%[^0-9.-]%', Data_Value + ' ') - 1)) THEN 1 ELSE 2 END{0},  CASE WHEN ({1} > 0) THEN (CAST(LEFT(Data_Value, {1} - 1) AS Real)) ELSE (CAST(Data_Value AS Real)) END{0}, Data_Value"

  ''' <summary>
  ''' Write is applied to each kind in Kinds order and compared position by position, so exactly
  ''' five expected strings are needed.
  ''' </summary>
  Private Shared Sub Expect(write As Func(Of DBServerType, String), ParamArray expected As String())
    Assert.Equal(expected, Kinds.Select(write).ToArray())
  End Sub

  ''' <summary>
  ''' The Finally block restores the previous culture even when an assertion throws, so later tests
  ''' on this thread still see their own separator.
  ''' </summary>
  Private Shared Sub UnderSeparator(separator As String, check As Action)
    Dim before = CultureInfo.CurrentCulture
    ' InvariantCulture is read-only, so its separator can only be set on a clone.
    Dim culture = CType(CultureInfo.InvariantCulture.Clone(), CultureInfo)
    culture.NumberFormat.NumberDecimalSeparator = separator
    CultureInfo.CurrentCulture = culture
    Try
      check()
    Finally
      CultureInfo.CurrentCulture = before
    End Try
  End Sub

  ''' <summary>
  ''' Only MySQL splits "host:3306". Access uses the database name as its Data source and ignores
  ''' both server and user. SQL_Server_OLE is SQL_Server with Provider=sqloledb in front.
  ''' </summary>
  <Fact> Public Sub ConnectionStrings()
    Expect(Function(k) DataBase.GetConnectionString(k, "db", "pw", "host:3306", "me"),
           "Provider = Microsoft.Jet.OLEDB.4.0;Data source =db;Jet OLEDB:Database Password=pw;Persist Security Info=False;",
           "Server=host;Port=3306;Database=db;Uid=me;Pwd=pw;",
           "Provider=msdaora;Data Source=host:3306;User Id=me;Password=pw;",
           "Data Source=host:3306;Initial Catalog=db;User Id=me;Password=pw;",
           "Provider=sqloledb;Data Source=host:3306;Initial Catalog=db;User Id=me;Password=pw;")
  End Sub

  <Fact> Public Sub CastsAndFunctions()
    Expect(Function(k) DataBase.MakeNumericData(k, "Price"), "cdbl(Price)", "Price", "Price", "cast(Price as float)", "cast(Price as float)")
    Expect(AddressOf DataBase.GetStdDevFunction, "stdev", "stddev", "stddev", "stdev", "stdev")
    Expect(Function(k) DataBase.TypeCastToString("A", k), "cstr(A)", "CAST(A AS CHAR)", "cast(A as varchar2 (60))", "cast(A as varchar (60))", "cast(A as varchar (60))")
  End Sub

  ''' <summary>
  ''' Only Access output follows the separator. Under "." the column passes through unchanged, and
  ''' under "," it becomes the Comma rewrite. The MySQL and Oracle regex accepts forms such as "-2."
  ''' and ".5".
  ''' </summary>
  <Fact> Public Sub RegionalNumbersFollowTheDecimalSeparator()
    For Each separator In {".", ","}
      Dim access = If(separator = ".", "X", Comma)
      UnderSeparator(separator,
        Sub()
          Expect(Function(k) DataBase.GetNumericValues("X", k), "ISNUMERIC(" & access & ")", "X REGEXP '^[-+]?([0-9]+[.]?[0-9]*|[.][0-9]+)$' ",
                 "REGEXP_LIKE(X, '^[-+]?([0-9]+[.]?[0-9]*|[.][0-9]+)$') ", "ISNUMERIC(X)=1", "ISNUMERIC(X)=1")
          Expect(Function(k) DataBase.MakeRegionalNumericData(k, "X"), "cdbl(" & access & ")", "CAST(X as DOUBLE)",
                 "CAST(X as NUMBER)", "cast((X) as float)", "cast((X) as float)")
        End Sub)
    Next
  End Sub

  ''' <summary>
  ''' The '_' joins produce the "1_a" values that the MySQL job test reads back.
  ''' </summary>
  <Fact> Public Sub ConcatenatesOneOrSeveralColumns()
    Expect(Function(k) DataBase.GetConcatenatedValues("A", k), "cstr(A)", "CONCAT(A)", "cast(A as varchar2 (60))", "cast(A as varchar (60))", "cast(A as varchar (60))")
    Expect(Function(k) DataBase.GetConcatenatedValues("A,B,C", k), "cstr(A) + '_' + cstr(B) + '_' + cstr(C)", "CONCAT(A,'_',B,'_',C)",
           "cast(A as varchar2 (60)) || '_' || cast(B as varchar2 (60)) || '_' || cast(C as varchar2 (60))",
           "cast(A as varchar (60)) + '_' + cast(B as varchar (60)) + '_' + cast(C as varchar (60))",
           "cast(A as varchar (60)) + '_' + cast(B as varchar (60)) + '_' + cast(C as varchar (60))")
  End Sub

  ''' <summary>
  ''' Only Data_Value is rewritten. MySQL and Oracle keep it as given, and Access wraps it in
  ''' isnumeric and cdbl. SQL Server applies the direction to every key.
  ''' </summary>
  <Fact> Public Sub AccurateSortRewritesDataValue()
    Dim asc = String.Format(SortKeys, "", Leading) & " asc", desc = String.Format(SortKeys, " DESC", Leading) & " desc"
    UnderSeparator(".",
      Sub()
        Expect(Function(k) DataBase.GetAccurateSort("Data_Value asc", k), "iif(isnumeric(Data_Value), cdbl(Data_Value)) asc",
               "Data_Value asc", "Data_Value asc", asc, asc)
        Expect(Function(k) DataBase.GetAccurateSort("Data_Value desc", k), "iif(isnumeric(Data_Value), cdbl(Data_Value)) desc",
               "Data_Value desc", "Data_Value desc", desc, desc)
      End Sub)
    Expect(Function(k) DataBase.GetAccurateSort("Name desc", k), "Name desc", "Name desc", "Name desc", "Name desc", "Name desc")
    ' With no direction given, no suffix is added, and both of Access's Data_Value uses receive
    ' the comma rewrite.
    UnderSeparator(",", Sub() Assert.Equal("iif(isnumeric(" & Comma & "), cdbl(" & Comma & "))", DataBase.GetAccurateSort("Data_Value", DBServerType.MS_ACCESS)))
  End Sub

  ''' <summary>
  ''' Each quote is doubled, which is how SQL writes a quote inside a literal. The MySQL job test
  ''' relies on this to compare against 'it''s'.
  ''' </summary>
  <Fact> Public Sub RemoveQuotesDoublesEachQuote()
    Assert.Equal("it''s o''k", DataBase.RemoveQuotes("it's o'k"))
  End Sub
End Class
