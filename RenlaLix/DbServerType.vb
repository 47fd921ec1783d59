''' <summary>
''' Database server kinds, with separate states for not yet detected and not recognized.
''' </summary>
Friend Enum DbServerType
  NotInitialized
  Unknown
  SqlServer
  SqlServerCE
  Oracle
  DB2
  MySql
  NuoDB
  PostgreSQL
End Enum
