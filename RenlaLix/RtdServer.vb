''' <summary>
''' The RTD server that Excel creates by its ProgId. It hands each topic to RtdManager, refreshes
''' the tables on a timer and tells Excel through the callback when new values wait.
''' </summary>
<ComVisible(True), ProgId("RenlaLix.RtdServer")>
Public Class RtdServer
    Implements IRtdServer

    ''' <summary>
    ''' Created in ServerStart; the timer's refresh and Excel's calls reach it only while holding
    ''' ManagerLock.
    ''' </summary>
    Private Manager As RtdManager
    Private Callback As IRTDUpdateEvent
    Private RefreshTimer As Threading.Timer
    ''' <summary>
    ''' Topics held under Excel's topic ids: ConnectData adds them, RefreshData reads them and
    ''' DisconnectData removes them, each while holding ManagerLock.
    ''' </summary>
    Private ReadOnly Topics As New Dictionary(Of Integer, IRtdTopic)
    ''' <summary>
    ''' Excel's calls and the timer's refresh take turns on the manager's tables.
    ''' </summary>
    Private ReadOnly ManagerLock As New Object

    Public Function ServerStart(CallbackObject As IRTDUpdateEvent) As Integer Implements IRtdServer.ServerStart
        RtdConfiguration.LoadConfiguration()
        If RtdConfiguration.TraceServer Then RtdTrace.TraceServerStart()
        Callback = CallbackObject
        Manager = New RtdManager(New IRtdManagerExtension() {New RtdWebManager(), New RtdDbManager()})
        ' The manager gets the notify delegate before the timer is created, so the first Refresh
        ' already has somewhere to report new values.
        Manager.ServerStart(AddressOf UpdateNotify)
        ' The configured interval is both the due time and the period, so the first refresh comes
        ' one interval after start.
        RefreshTimer = New Threading.Timer(AddressOf RefreshTables, Nothing, RtdConfiguration.RefreshTimerInterval, RtdConfiguration.RefreshTimerInterval)
        Return 1
    End Function

    ''' <summary>
    ''' Only signals Excel, which then calls RefreshData to fetch the values.
    ''' </summary>
    Private Sub UpdateNotify()
        If RtdConfiguration.TraceServer Then RtdTrace.TraceUpdateNotify()
        Callback.UpdateNotify()
    End Sub

    Private Sub RefreshTables(ByVal state As Object)
        SyncLock ManagerLock
            Manager.Refresh()
        End SyncLock
    End Sub

    Public Function ConnectData(TopicID As Integer, ByRef Strings As Array, ByRef GetNewValues As Boolean) As Object Implements IRtdServer.ConnectData
        SyncLock ManagerLock
            Dim topic As IRtdTopic = Manager.CreateTopic(Strings)
            ' A topic the manager can't build gets #N/A and is not stored, so RefreshData never
            ' reports it and DisconnectData ignores its id.
            If topic Is Nothing Then
                Dim na As Object = ExcelFunctions.CVErr(ExcelFunctions.CVErrEnum.ErrNA)
                If RtdConfiguration.TraceServer Then RtdTrace.TraceConnectData(TopicID, Strings, GetNewValues, na)
                Return na
            End If
            ' The indexer overwrites any topic already stored under this id.
            Topics(TopicID) = topic
            Dim value As Object = topic.GetData()
            If RtdConfiguration.TraceServer Then RtdTrace.TraceConnectData(TopicID, topic, Strings, GetNewValues, value)
            Return value
        End SyncLock
    End Function

    ''' <summary>
    ''' Returns a 2 x n array: topic ids in the first row, their new values in the second.
    ''' </summary>
    Public Function RefreshData(ByRef TopicCount As Integer) As Array Implements IRtdServer.RefreshData
        Dim ids As New List(Of Integer)
        Dim values As New List(Of Object)
        ' The builder exists only while tracing is on, and each trace call below checks it.
        Dim sb As Text.StringBuilder = If(RtdConfiguration.TraceServer, New Text.StringBuilder, Nothing)
        SyncLock ManagerLock
            If sb IsNot Nothing Then RtdTrace.TraceRefreshData(sb, Topics.Keys.ToArray)
            For Each pair In Topics
                Dim value As Object = Nothing
                Dim topicTime, rowTime As Date
                Dim reason As Integer
                ' HasNewData fills value, the two times and the reason; only topics that report
                ' new data go into the result.
                Dim isNew As Boolean = pair.Value.HasNewData(value, topicTime, rowTime, reason)
                If isNew Then
                    ids.Add(pair.Key)
                    values.Add(value)
                End If
                If sb IsNot Nothing Then RtdTrace.TraceRefreshData(sb, pair.Key, pair.Value, value, Not isNew, topicTime, rowTime, reason)
            Next
        End SyncLock
        ' Bounds in VB are upper bounds, so 3 new topics give result(1, 2): two rows of three
        ' columns. With none, the second bound is -1 and the array has no columns.
        Dim result(1, ids.Count - 1) As Object
        For i As Integer = 0 To ids.Count - 1
            result(0, i) = ids(i)
            result(1, i) = values(i)
        Next
        ' Tells Excel how many columns of the array to read.
        TopicCount = ids.Count
        If sb IsNot Nothing Then
            RtdTrace.TraceRefreshData(sb)
            RtdTrace.TraceRefreshData(TopicCount)
        End If
        Return result
    End Function

    Public Sub DisconnectData(TopicID As Integer) Implements IRtdServer.DisconnectData
        If RtdConfiguration.TraceServer Then RtdTrace.TraceDisconnectData(TopicID)
        SyncLock ManagerLock
            Dim topic As IRtdTopic = Nothing
            If Topics.TryGetValue(TopicID, topic) Then
                Topics.Remove(TopicID)
                Manager.RemoveTopic(topic)
            End If
        End SyncLock
    End Sub

    Public Function Heartbeat() As Integer Implements IRtdServer.Heartbeat
        Return 1
    End Function

    Public Sub ServerTerminate() Implements IRtdServer.ServerTerminate
        If RtdConfiguration.TraceServer Then RtdTrace.TraceServerTerminate(Topics.Count)
        ' Disposing the timer first schedules no further refreshes; one already holding
        ' ManagerLock finishes before the manager is terminated and disposed.
        RefreshTimer.Dispose()
        SyncLock ManagerLock
            Manager.ServerTerminate()
            Manager.Dispose()
            Topics.Clear()
        End SyncLock
    End Sub
End Class
