''' <summary>
''' Enumerates the supported database server kinds, valued 0 to 4 in declaration order.
''' </summary>
<Serializable>
Public Enum DBServerType
 SQL_Server
 MS_ACCESS
 ORACLE
 MY_SQL
 SQL_Server_OLE

End Enum
