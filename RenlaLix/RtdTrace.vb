''' <summary>
''' Formats fixed-width, column-aligned trace lines for real-time data events and sends them to
''' System.Diagnostics.Trace. These events are server start and terminate, connect, disconnect,
''' refresh, row downloads and row license locks. Most methods build a message and pass it to
''' WriteLine, which adds a timestamp and the managed thread id, then writes and flushes under a
''' shared lock. RefreshData tracing works in two steps: the StringBuilder overloads append finished
''' lines to a caller's buffer without locking, and the single-argument StringBuilder overload later
''' writes that buffer in one call under the same lock, so the batch stays together. Exceptions from
''' writing, flushing or closing Trace are swallowed, so tracing does not interrupt the caller.
''' </summary>
Public NotInheritable Class RtdTrace
    ''' <summary>
    ''' Serializes every write, flush and close through Trace so lines from different threads do not
    ''' interleave.
    ''' </summary>
    Private Shared WriteLock As New Object
    ''' <summary>
    ''' Shared layout for the license messages: name padded to 17, row id to 15, action to 3, then
    ''' the licensed and non-licensed counts joined by a colon, e.g. "...   5:2".
    ''' </summary>
    Private Shared LicenseMessageFormat As String = "{0,-17} {1,-15}   {2,-3}   {3}:{4}"

    ''' <summary>
    ''' Private constructor, so the class is used only through its shared members.
    ''' </summary>
    Private Sub New()

    End Sub

    ''' <summary>
    ''' Prefixes local time to the millisecond and the thread id right-aligned in three columns,
    ''' e.g. "14:03:07.125   9 ServerStart".
    ''' </summary>
    Friend Shared Sub WriteLine(ByVal message As String)
        SyncLock WriteLock
            Try
                Trace.WriteLine(String.Format(Globalization.CultureInfo.InvariantCulture, "{0:HH:mm:ss.fff} {1,3} {2}", Date.Now, Threading.Thread.CurrentThread.ManagedThreadId, message))
                ' Flushing after every line keeps the output current even if Close is never
                ' reached.
                Trace.Flush()
            Catch ex As Exception
            End Try
        End SyncLock
    End Sub

    ''' <summary>
    ''' Formats with the invariant culture before delegating; a bad format or missing argument
    ''' throws here, outside the other overload's Try.
    ''' </summary>
    Friend Shared Sub WriteLine(ByVal format As String, ByVal ParamArray args() As Object)
        WriteLine(String.Format(Globalization.CultureInfo.InvariantCulture, format, args))
    End Sub

    Friend Shared Sub Close()
        SyncLock WriteLock
            Try
                Trace.Close()
            Catch ex As Exception
            End Try
        End SyncLock
    End Sub

    Friend Shared Sub TraceServerStart()
        WriteLine("ServerStart")
    End Sub

    Friend Shared Sub TraceServerTerminate(ByVal topicCount As Integer)
        ' Passing Nothing leaves an empty four-wide column, keeping "Topics:" aligned under the
        ' topic id column of other lines.
        WriteLine("{0,-17} {1,-4} Topics: {2}", "ServerTerminate", Nothing, topicCount)
    End Sub

    Friend Shared Sub TraceUpdateNotify()
        WriteLine("UpdateNotify")
    End Sub

    ''' <summary>
    ''' The last array element is logged as the requested field, or blank for an empty array; a
    ''' Nothing value prints the literal text "Nothing".
    ''' </summary>
    Friend Shared Sub TraceConnectData(ByVal topicId As Integer, ByVal topic As IRtdTopic, _
        ByRef strings As Array, ByRef GetNewValues As Boolean, ByVal value As Object)

        WriteLine("{0,-17} {1,-4} {2,-26} {3,-20} {4,-18} {5,-20} GetNewValues: {6,-5} LastError: {7}", _
            "ConnectData", topicId, topic.LogTable, topic.LogRow, _
            If(strings.Length > 0, strings.GetValue(strings.Length - 1), Nothing), _
            If(value Is Nothing, "Nothing", value), GetNewValues, topic.GetLastError)
    End Sub

    ''' <summary>
    ''' Reads the request straight from the array: element 0 as table, elements 1 to Length-2
    ''' concatenated as row, the last as field. {"T","a","b","F"} logs T, ab, F; {"X"} logs a blank
    ''' table, empty row and field X.
    ''' </summary>
    Friend Shared Sub TraceConnectData(ByVal topicId As Integer, _
        ByRef strings As Array, ByRef GetNewValues As Boolean, ByVal value As Object)

        Dim builder As New Text.StringBuilder
        For i As Integer = 1 To strings.Length - 2
            builder.Append(strings.GetValue(i))
        Next
        WriteLine("{0,-17} {1,-4} {2,-26} {3,-20} {4,-18} {5,-20} GetNewValues: {6,-5}", _
            "ConnectData", topicId, If(strings.Length > 1, strings.GetValue(0), Nothing), builder.ToString(), _
            If(strings.Length > 0, strings.GetValue(strings.Length - 1), Nothing), _
            If(value Is Nothing, "Nothing", value), GetNewValues)
    End Sub

    Friend Shared Sub TraceDisconnectData(ByVal topicId As Integer)
        WriteLine("{0,-17} {1}", "DisconnectData", topicId)
    End Sub


    ''' <summary>
    ''' Appends one line listing each topic id after "Topics:", space separated; nothing reaches
    ''' Trace until the buffer goes to the single-argument overload.
    ''' </summary>
    Friend Shared Sub TraceRefreshData(ByVal sb As Text.StringBuilder, ByVal topicIDs As Integer())
        sb.AppendFormat(Globalization.CultureInfo.InvariantCulture, "{0:HH:mm:ss.fff} {1,3} ", _
        Date.Now, Threading.Thread.CurrentThread.ManagedThreadId)
        sb.AppendFormat(Globalization.CultureInfo.InvariantCulture, "{0,-17} {1,-4} {2}", "RefreshData", Nothing, "Topics:")
        For Each id In topicIDs
            sb.Append(" ")
            sb.Append(id)
        Next
        sb.AppendLine()
    End Sub

    ''' <summary>
    ''' Records a refreshed id that has no entry in the topic list.
    ''' </summary>
    Friend Shared Sub TraceRefreshData(ByVal sb As Text.StringBuilder, ByVal topicId As Integer)
        sb.AppendFormat(Globalization.CultureInfo.InvariantCulture, "{0:HH:mm:ss.fff} {1,3} ", _
        Date.Now, Threading.Thread.CurrentThread.ManagedThreadId)
        sb.AppendFormat(Globalization.CultureInfo.InvariantCulture, "{0,-17} {1,-4} {2}", _
                        "RefreshData", topicId, "Topic not in the topic list")
        sb.AppendLine()
    End Sub


    ''' <summary>
    ''' When skipped is True the value column shows "Skipped" whatever value holds; reason is logged
    ''' as its raw number.
    ''' </summary>
    Friend Shared Sub TraceRefreshData(ByVal sb As Text.StringBuilder, _
                                       ByVal topicId As Integer, ByVal topic As IRtdTopic, _
                                       ByVal value As Object, _
                                       ByVal skipped As Boolean, ByVal topicTime As DateTime, _
                                       ByVal rowTime As DateTime, ByVal reason As Integer)
        sb.AppendFormat(Globalization.CultureInfo.InvariantCulture, "{0:HH:mm:ss.fff} {1,3} ", Date.Now, Threading.Thread.CurrentThread.ManagedThreadId)
        sb.AppendFormat(Globalization.CultureInfo.InvariantCulture, "{0,-17} {1,-4} {2,-26} {3,-20} {4,-18} {5,-20} Reason: {6} TopicTime: {7} DownloadTime: {8} LastError: {9}", _
                "RefreshData", topicId, topic.LogTable, topic.LogRow, topic.LogColumn, If(skipped, "Skipped", If(value Is Nothing, "Nothing", value)), reason, _
                If(topicTime = Date.MinValue, Date.MinValue, topicTime), rowTime, topic.GetLastError)
        sb.AppendLine()
    End Sub

    ''' <summary>
    ''' Each appended line already ends in a newline, so Write is used rather than WriteLine; the
    ''' buffer is not cleared here.
    ''' </summary>
    Friend Shared Sub TraceRefreshData(ByVal sb As Text.StringBuilder)
        SyncLock WriteLock
            Try
                Trace.Write(sb.ToString)
                Trace.Flush()
            Catch ex As Exception
            End Try
        End SyncLock
    End Sub

    Friend Shared Sub TraceDownloadQueue(ByVal tableName As String)
        WriteLine("{0,-17} {1,-4} {2,-26} {3}", "DataManager", Nothing, tableName, _
            "added to download queue")
    End Sub

    Friend Shared Sub TraceSkippedDownload(ByVal tableName As String, ByVal rowId As String, _
                                           ByVal reason As String, ByVal lastError As Integer, ByVal lastMessage As String)
        WriteLine("{0,-17} {1,-4} {2,-26} {3,-20} {4,-18} {5,-26} LastError: {6} {7}", "DownloadRow", _
            Nothing, tableName, rowId, Nothing, reason, lastError, lastMessage)
    End Sub

    ''' <summary>
    ''' Joins pairs as "key=value " and drops the final space, e.g. {Bid=1, Ask=2} gives "Bid=1
    ''' Ask=2"; an empty dictionary leaves the builder empty and nothing is removed.
    ''' </summary>
    Friend Shared Sub TraceDownloadRow(ByVal tableName As String, ByVal rowId As String, _
                                       ByVal values As IDictionary(Of String, Object), ByVal isDownloaded As Boolean, _
                                       ByVal lastError As Integer, ByVal lastMessage As String)
        Dim builder As New Text.StringBuilder
        For Each item In values
            builder.AppendFormat(Globalization.CultureInfo.InvariantCulture, "{0}={1} ", item.Key, item.Value)
        Next
        If builder.Length > 1 Then builder.Remove(builder.Length - 1, 1)
        WriteLine("{0,-17} {1,-4} {2,-26} {3,-20} {4,-18} {5,-10} Values: {6} LastError: {7} {8}", "DownloadRow", _
            Nothing, tableName, rowId, Nothing, If(isDownloaded, "Downloaded", "From cache"), builder.ToString, lastError, lastMessage)
    End Sub

    ''' <summary>
    ''' Records the address requested for a row.
    ''' </summary>
    Friend Shared Sub TraceDownloadRow(ByVal tableName As String, ByVal rowId As String, ByVal url As String)
        WriteLine("{0,-17} {1,-4} {2,-26} {3,-20} {4}", "DownloadRow", Nothing, tableName, rowId, url)
    End Sub

    Friend Shared Sub TraceRefreshData(ByVal topicCount As Integer)
        WriteLine("{0,-17} TopicCount: {1}", "RefreshData", topicCount)
    End Sub

    Friend Shared Sub TraceGetNewRow(ByVal rowId As String, ByVal LicensedRowCount As Integer, ByVal NonLicensedRowCount As Integer)
        ' GetNewRow has no action, so the three-wide action column is left blank.
        WriteLine(LicenseMessageFormat, "GetNewRow", rowId, "", LicensedRowCount, NonLicensedRowCount)
    End Sub

    Friend Shared Sub TraceTryLockRowLicense(ByVal rowId As String, ByVal action As String, ByVal LicensedRowCount As Integer, ByVal NonLicensedRowCount As Integer)
        WriteLine(LicenseMessageFormat, "TryLockRowLicense", rowId, action, LicensedRowCount, NonLicensedRowCount)
    End Sub

    Friend Shared Sub TraceUnlockRowLicense(ByVal rowId As String, ByVal action As String, ByVal LicensedRowCount As Integer, ByVal NonLicensedRowCount As Integer)
        WriteLine(LicenseMessageFormat, "UnlockRowLicense", rowId, action, LicensedRowCount, NonLicensedRowCount)
    End Sub

End Class
