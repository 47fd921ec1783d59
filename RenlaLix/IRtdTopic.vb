' Contract for one RTD topic: HasNewData hands back a changed value with times and a reason code,
' beside its row, error state, free flag and log labels.
Imports Microsoft.Office.Interop.Excel
Friend Interface IRtdTopic
  Function HasNewData(ByRef value As Object, ByRef topicTime As DateTime, ByRef rowTime As DateTime, ByRef reason As Integer) As Boolean
  Function GetData() As Object
  ReadOnly Property Row() As RtdRow
  Function GetLastError() As Integer
  Function GetLastMessage() As String
  Property IsFree() As Boolean
  ReadOnly Property LogTable() As String
  ReadOnly Property LogRow() As String
  ReadOnly Property LogColumn() As String
End Interface
