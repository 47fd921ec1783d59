Imports System.Data.Common

''' <summary>Defines a delegate, which performs actions with the first data reader record</summary>
Public Delegate Sub DbDataReaderProcessor(Of T)(dataReader As DbDataReader, ByRef context As T)
