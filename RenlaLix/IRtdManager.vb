' Topic manager contract: start with an Excel update callback, create topics from RTD strings,
' remove them, refresh and terminate.
Imports Microsoft.Office.Interop.Excel

Friend Interface IRtdManager
  Sub ServerStart(UpdateExcel As UpdateExcelDelegate)
  Sub ServerTerminate()
  Function CreateTopic(ByRef Strings As Array) As IRtdTopic
  Sub RemoveTopic(topic As IRtdTopic)
  Sub [Refresh]()
End Interface
