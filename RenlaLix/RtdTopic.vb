''' <summary>
''' Serves one row-and-column value and decides on each poll whether to send it again. HasNewData
''' first compares its own stamp with the row's and the table's stamps. It then reads the value and
''' compares it with the last one as text. GetData reads the value every time and resets the stamp.
''' Returned values pass through ProtectExcelValue, while LastValue keeps the value before that
''' conversion.
''' </summary>
Friend Class RtdTopic
    Implements IRtdTopic

    Friend Property Row As RtdRow Implements IRtdTopic.Row
    Friend Property Column As RtdColumn
    Public Property IsFree As Boolean Implements IRtdTopic.IsFree

    Friend Sub New(ByVal row As RtdRow, ByVal column As RtdColumn, ByVal isFree As Boolean)
        Me.Row = row
        Me.Column = column
        Me.IsFree = isFree
    End Sub

    Private LastUpdate As Date

    ''' <summary>
    ''' topicTime gets the previous stamp and rowTime gets the row's stamp. Reason 1 means no newer
    ''' stamp, 2 means unchanged, 3 means changed and 4 means an error value. A newer table stamp,
    ''' for example after LastError is set, also counts; rowTime then reports the table's stamp.
    ''' </summary>
    Friend Function HasNewData(ByRef value As Object, ByRef topicTime As Date, ByRef rowTime As Date, ByRef reason As Integer) As Boolean Implements IRtdTopic.HasNewData
        topicTime = LastUpdate
        rowTime = Row.LastRowUpdate
        If LastUpdate < Row.LastRowUpdate Then
            LastUpdate = Row.LastRowUpdate
        ElseIf LastUpdate < Row.Table.LastUpdate Then
            LastUpdate = Row.Table.LastUpdate
            rowTime = Row.Table.LastUpdate
        Else
            reason = 1
            Return False
        End If
        value = Row.GetData(Me.Column.Name)

        ' An error becomes the baseline, so a value that returns after it is passed on again.
        If TypeOf value Is Runtime.InteropServices.ErrorWrapper Then
            LastValue = value
            reason = 4
            Return True
        End If

        If LastValue Is Nothing AndAlso value Is Nothing Then
            reason = 2
            Return False
        End If

        If LastValue Is Nothing Then
            LastValue = value
            value = ProtectExcelValue(value)
            reason = 3
            Return True
        End If

        If value Is Nothing Then
            LastValue = value
            reason = 3
            Return True
        End If

        ' The comparison is by text, so an Integer 5 replacing a Double 5 counts as unchanged.
        If LastValue.ToString = value.ToString Then
            reason = 2
            Return False
        End If

        reason = 3
        LastValue = value
        value = ProtectExcelValue(value)
        Return True
    End Function

    Private LastValue As Object

    ''' <summary>
    ''' Matches LastUpdate to the row, so HasNewData returns reason 1 until the row changes. An
    ''' error value is returned but not kept in LastValue.
    ''' </summary>
    Friend Function GetData() As Object Implements IRtdTopic.GetData
        Me.LastUpdate = Row.LastRowUpdate
        Dim value As Object = Row.GetData(Me.Column.Name)
        If Not TypeOf value Is Runtime.InteropServices.ErrorWrapper Then LastValue = value
        Return ProtectExcelValue(value)
    End Function

    ''' <summary>
    ''' A TimeSpan becomes Date.MinValue plus that span. A byte array becomes hex text: the bytes
    ''' 0x0A and 0xFF give "0x0AFF".
    ''' </summary>
    Private Shared Function ProtectExcelValue(ByVal value As Object) As Object
        If value Is Nothing Then
            Return value
        ElseIf TypeOf value Is TimeSpan Then
            Dim ts As TimeSpan = CType(value, TimeSpan)
            Return Date.MinValue.Add(ts)
        ElseIf TypeOf value Is Byte() Then
            Dim b() As Byte = CType(value, Byte())
            Return "0x" & BitConverter.ToString(b).Replace("-", "")
        Else
            Return value
        End If
    End Function

    Public Function GetLastError() As Integer Implements IRtdTopic.GetLastError
        Return Row.LastError
    End Function

    Public Function GetLastMessage() As String Implements IRtdTopic.GetLastMessage
        Return Row.LastMessage
    End Function

    Public ReadOnly Property LogTable As String Implements IRtdTopic.LogTable
        Get
            Return Row.Table.TableName
        End Get
    End Property

    Public ReadOnly Property LogRow As String Implements IRtdTopic.LogRow
        Get
            Return Row.RowID
        End Get
    End Property

    Public ReadOnly Property LogColumn As String Implements IRtdTopic.LogColumn
        Get
            Return Column.Name
        End Get
    End Property

End Class
