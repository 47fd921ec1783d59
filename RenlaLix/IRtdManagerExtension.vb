' Starts and stops alongside the RTD server and resolves topic strings to tables.
Imports Microsoft.Office.Interop.Excel

Friend Interface IRtdManagerExtension
  Sub ServerStart(UpdateExcel As UpdateExcelDelegate)
  Sub ServerTerminate()
  Function GetTable(ByRef Strings As Array) As RtdTable
End Interface
