Imports System.Data.Common

''' <summary>The specified command processor</summary>
Public Delegate Sub DbCommandProcessor(Of T)(command As DbCommand, ByRef context As T)
