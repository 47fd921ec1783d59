''' <summary>
''' Turns a numeric row value into a tick for the direction of its latest change: 1 for up, -1 for
''' down, and 0 for no change or no possible comparison. HasNewData reacts only to a newer row
''' stamp. It compares the new value with the previous one through Compare and reports new data only
''' when the tick differs from the last one sent. GetData stores the current value as the baseline
''' and resets the tick to 0.
''' </summary>
Friend Class RtdTopicTick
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
    ''' Unlike RtdTopic, this ignores a newer table stamp, and rowTime reports Row.LastUpdate rather
    ''' than LastRowUpdate. Example: previous 10.5, new 11.0 gives tick 1. If the last tick sent was
    ''' already 1, the result is reason 2 and False, but LastValue still moves to 11.0.
    ''' </summary>
    Friend Function HasNewData(ByRef value As Object, ByRef topicTime As Date, ByRef rowTime As Date, ByRef reason As Integer) As Boolean Implements IRtdTopic.HasNewData
        topicTime = LastUpdate
        rowTime = Row.LastUpdate
        If LastUpdate >= Row.LastRowUpdate Then
            reason = 1
            Return False
        End If
        LastUpdate = Row.LastRowUpdate
        Dim v As Object = Row.GetData(Me.Column.Name)
        value = Compare(v, LastValue)
        LastValue = v
        If CInt(value) = LastTick Then
            reason = 2
            Return False
        Else
            LastTick = CInt(value)
            reason = 3
            Return True
        End If
    End Function

    Private LastValue As Object
    Private LastTick As Integer

    ''' <summary>
    ''' Both values must be non-null and of exactly the same type, one of Double, Single, Int64,
    ''' Int32, Int16 or Byte. Otherwise Return Nothing gives 0 for this Integer result, so Int32 5
    ''' against Double 4.0 gives 0, not 1.
    ''' </summary>
    Friend Shared Function Compare(ByVal x As Object, ByVal y As Object) As Integer
        If x Is Nothing OrElse y Is Nothing Then Return Nothing

        If Not x.GetType.Equals(y.GetType) Then Return Nothing

        Select Case x.GetType.ToString
            Case "System.Double"
                Dim a As Double = CType(x, Double)
                Dim b As Double = CType(y, Double)
                Return If(a < b, -1, If(a > b, 1, 0))
            Case "System.Single"
                Dim a As Single = CType(x, Single)
                Dim b As Single = CType(y, Single)
                Return If(a < b, -1, If(a > b, 1, 0))
            Case "System.Int64"
                Dim a As Int64 = CType(x, Int64)
                Dim b As Int64 = CType(y, Int64)
                Return If(a < b, -1, If(a > b, 1, 0))
            Case "System.Int32"
                Dim a As Int32 = CType(x, Int32)
                Dim b As Int32 = CType(y, Int32)
                Return If(a < b, -1, If(a > b, 1, 0))
            Case "System.Int16"
                Dim a As Int16 = CType(x, Int16)
                Dim b As Int16 = CType(y, Int16)
                Return If(a < b, -1, If(a > b, 1, 0))
            Case "System.Byte"
                Dim a As Byte = CType(x, Byte)
                Dim b As Byte = CType(y, Byte)
                Return If(a < b, -1, If(a > b, 1, 0))
            Case Else
                Return Nothing
        End Select
    End Function

    ''' <summary>
    ''' A fresh subscription starts at tick 0, and the value read here is the baseline for the first
    ''' comparison in HasNewData.
    ''' </summary>
    Friend Function GetData() As Object Implements IRtdTopic.GetData
        Me.LastUpdate = Row.LastRowUpdate
        Me.LastValue = Row.GetData(Me.Column.Name)
        Me.LastTick = 0
        Return Me.LastTick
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
