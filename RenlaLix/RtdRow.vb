' Holds one row of a real-time data table: its key values, the latest column values and the
' bookkeeping that decides when the row is licensed and when it is discarded. CreateTopic and
' RemoveTopic are meant to be called in pairs for each topic. They count all topics, which drives
' removal of the row from its table, and separately count topics that need a license, which drives
' the table's lock and unlock of the row license. GetData answers a topic's request by checking
' licensing first. It then looks in the latest values or the provider-specific lookup, and finally
' in the common "rtd_" columns. Update swaps in a fresh values dictionary.
Imports System.Reflection

MustInherit Class RtdRow
    Friend Property Table As RtdTable
    Friend Property RowID As String
    Friend Property Keys As IList(Of String)

    Private _TopicCount As Integer
    Friend Property TopicCount As Integer
        Get
            Return _TopicCount
        End Get
        Private Set(value As Integer)
            _TopicCount = value
        End Set
    End Property 'TopicCount

    ''' <summary>
    ''' Shared, so one lock serializes topic counting across every row, not per row.
    ''' </summary>
    Private Shared TopicLock As New Object
    Private _LastRowUpdate As DateTime
    Friend Property LastRowUpdate As DateTime
        Get
            Return Me._LastRowUpdate
        End Get
        Set(value As DateTime)
            Me._LastRowUpdate = value
        End Set
    End Property
    Private _LastUpdate As DateTime
    Friend Property LastUpdate As DateTime
        Get
            Return Me._LastUpdate
        End Get
        Set(value As DateTime)
            Me._LastUpdate = value
            ' Setting LastUpdate also moves LastRowUpdate, while LastRowUpdate can be set alone
            ' without touching LastUpdate.
            Me._LastRowUpdate = value
        End Set
    End Property


    Friend Property Values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

    Friend Property StaticValues As Boolean


    Private _LastError As Integer
    Friend Property LastError As Integer
        Get
            Return Me._LastError
        End Get
        Set(value As Integer)
            Me._LastError = value
            Select Case Me._LastError
                Case 0
                    ' A zero error code clears any previous message, so rtd_lastmessage falls back
                    ' to an empty string.
                    Me.LastMessage = Nothing
            End Select
        End Set
    End Property 'LastError  

    Friend Property LastMessage As String

    ''' <summary>
    ''' Counts this row's open topics that are not free, guarded by the shared LicenseLock; it moves
    ''' 0 to 1 and back to 0 around the license lock and unlock.
    ''' </summary>
    Private LicenseTopicCount As Integer

    Private IsFree As Boolean

    Private _IsLicensed As Boolean
    Friend Property IsLicensed As Boolean
        Get
            Return Me._IsLicensed
        End Get
        Set(value As Boolean)
            Me._IsLicensed = value
        End Set
    End Property

    Friend Sub New(newTable As RtdTable, newRowID As String, ByRef newKeys As Array)
        MyBase.New()
        Me.Table = newTable
        Me.RowID = newRowID
        ' The keys must arrive as a String array, because DirectCast fails for any other element
        ' type; the list is a copy of them.
        Me.Keys = New List(Of String)(DirectCast(newKeys, String()))
        ' Only the second key (index 1) is checked; when it names a free column, every topic on
        ' this row is treated as free.
        If newKeys.Length > 1 Then
            Dim KeyName = CStr(newKeys.GetValue(1))
            If FreeColumns.Contains(KeyName) Then
                Me.IsFree = True
            End If
        End If
    End Sub

    Friend Function LicenseRequired() As Boolean
        SyncLock LicenseLock
            Return Me.LicenseTopicCount > 0
        End SyncLock
    End Function

    Public Function CreateTopic(columnName As String) As IRtdTopic
        Dim column As RtdColumn
        ' A topic is free if the row is free, the column is one of the "rtd_" diagnostics, or the
        ' column is in the free set; free topics never touch the license count.
        Dim isTopicFree As Boolean = Me.IsFree _
                OrElse columnName.StartsWith("rtd_", StringComparison.OrdinalIgnoreCase) _
                OrElse RtdRow.FreeColumns.Contains(columnName)
        Dim LicenseTopic As Boolean
        If Not isTopicFree Then
            SyncLock LicenseLock
                Me.LicenseTopicCount += 1
                ' Only the transition from 0 to 1 asks the table for a row license, so later
                ' licensed topics on the same row reuse it.
                LicenseTopic = Me.LicenseTopicCount = 1
            End SyncLock
            If LicenseTopic Then
                Me.Table.TryLockRowLicense(Me)
            End If
        End If

        SyncLock TopicLock
            Me._TopicCount += 1
        End SyncLock

        'Create the topic..

        If columnName.EndsWith(":tick", StringComparison.OrdinalIgnoreCase) _
                AndAlso columnName.Length <> 5 Then
            columnName = columnName.Substring(0, columnName.Length - 5)
            column = Me.Table.GetColumn(columnName)
            Return New RtdTopicTick(Me, column, isTopicFree)
        Else
            column = Me.Table.GetColumn(columnName)
            Return New RtdTopic(Me, column, isTopicFree)
        End If
    End Function

    Public Sub RemoveTopic(topic As IRtdTopic)
        Dim LicenseTopic As Boolean
        ' The topic's own IsFree flag decides whether to decrement, which matches the value
        ' CreateTopic passed when building it, so the license count stays balanced only if each
        ' topic is removed once.
        If Not topic.IsFree Then
            SyncLock LicenseLock
                Me.LicenseTopicCount -= 1
                LicenseTopic = Me.LicenseTopicCount = 0
            End SyncLock
            If LicenseTopic Then
                Me.Table.UnlockRowLicense(Me)
            End If
        End If
        Dim LastTopic As Boolean
        SyncLock TopicLock
            Me._TopicCount -= 1
            LastTopic = Me._TopicCount = 0
        End SyncLock
        If LastTopic Then
            ' The row drops out of its table when its last topic goes, whether or not that topic
            ' was licensed.
            Me.Table.RemoveRow(Me.RowID)
        End If
    End Sub

    Public MustOverride Function GetProviderSpecificData(columnName As String, ByRef value As Object) As Boolean
    Private Shared FreeColumns As New HashSet(Of String)(New String() {"Row is not licensed", "TradingDay", "Date", "Symbol",
                                                                      "Last", "Close", "Price", "OptionCode",
                                               "OptionSymbol", "Exp", "ExpDate", "Strike", "Stike~0", "Stike+0",
                                               "Strike-0", "Strike+1", "Strike-1",
                                               "Type", "LastTradeDate", "LastTradeTime", "LastTradeDateTime"},
                                                        StringComparer.OrdinalIgnoreCase)
    Private Shared LicenseLock As New Object
    Friend Function GetData(columnName As String) As Object

        Dim IsTopicFree As Boolean = IsFree _
        OrElse columnName.StartsWith("rtd_", StringComparison.OrdinalIgnoreCase) _
        OrElse FreeColumns.Contains(columnName)

        ' Licensing checks run in order: table, then row, then trial days. The first failure is
        ' returned as a text value in place of data.
        If Not IsTopicFree Then
            If Not Me.Table.IsLicensed Then
                Return "Table is not licensed"
            ElseIf Not Me.IsLicensed Then
                Return "Row is not licensed"
            ElseIf Assembly.GetExecutingAssembly.GetName.Version.Major >= 4 AndAlso DbRegFunctions.GetDaysLeft() = 0 Then
                Return "Trial period has expired"
            End If
        End If

        Dim newValue As Object = Nothing

        If Values.TryGetValue(columnName, newValue) _
        OrElse GetProviderSpecificData(columnName, newValue) Then
            Return newValue
        ElseIf columnName.EndsWith("$", StringComparison.Ordinal) Then
            Dim numericColumn As String = columnName.Remove(columnName.Length - 1).Trim
            If Values.TryGetValue(numericColumn, newValue) OrElse
            GetProviderSpecificData(numericColumn, newValue) Then
                Dim ParsedValue As Object = Nothing
                If RtdRow.TryParseNumber(newValue, ParsedValue) Then
                    Return ParsedValue
                End If
                Return Nothing
            End If
        End If

        newValue = GetCommonRtdValue(columnName, IsTopicFree)
        ' GetCommonRtdValue returns False as a sentinel for "not a common column"; none of its
        ' real answers is a Boolean False.
        If Not False.Equals(newValue) Then
            Return newValue
        ElseIf Me.LastError <> 0 Then
            Return ExcelFunctions.CVErr(ExcelFunctions.CVErrEnum.ErrNA)
        ElseIf Me.Values.Count = 0 Then
            Return Nothing
        Else
            Return ExcelFunctions.CVErr(ExcelFunctions.CVErrEnum.ErrNA)
        End If

    End Function

    Public Function GetCommonRtdValue(columnName As String, isTopicFree As Boolean) As Object
        If String.IsNullOrEmpty(columnName) OrElse
                Not columnName.StartsWith("rtd_", StringComparison.OrdinalIgnoreCase) Then
            Return False
        End If

        Select Case columnName.ToLowerInvariant
            Case "rtd_lasterror"
                If Me.Table.LastError <> 0 Then
                    Return Me.Table.LastError
                End If
                Return Me.LastError
            Case "rtd_lastmessage"
                ' Table errors take priority over the row's own message, then missing table and
                ' row licenses are reported before LastMessage.
                If Me.Table.LastError <> 0 Then
                    Return Me.Table.LastMessage
                ElseIf Not Me.Table.IsLicensed Then
                    Return "Table is not licensed"
                ElseIf Not Me.IsFree AndAlso Not isTopicFree _
                        AndAlso Not Me.IsLicensed AndAlso Me.LicenseRequired Then
                    Return "Row is not licensed"
                ElseIf String.IsNullOrEmpty(Me.LastMessage) Then
                    Return String.Empty
                Else
                    Return Me.LastMessage
                End If
            Case "rtd_lastupdate"
                ' LastUpdate is treated as local time and shown in the configured time zone.
                Return TimeZoneInfo.ConvertTime(Me.LastUpdate,
                            TimeZoneInfo.Local,
                           RtdConfiguration.TimeZone)
            Case "rtd_lastupdatedate"
                Return TimeZoneInfo.ConvertTime(Me.LastUpdate,
                            TimeZoneInfo.Local,
                           RtdConfiguration.TimeZone).Date
            Case "rtd_lastupdatetime"
                ' Only the time of day is kept, attached to DateTime.MinValue, so the cell carries
                ' no meaningful date.
                Return DateTime.MinValue.Add(TimeZoneInfo.ConvertTime(Me.LastUpdate,
                            TimeZoneInfo.Local,
                           RtdConfiguration.TimeZone).TimeOfDay)
            Case "rtd_dataprovider"
                Return Me.Table.TableName
            Case "rtd_table"
                Return Me.Table.TableName
            Case "rtd_rowid"
                Return Me.RowID
            Case "rtd_topiccount"
                Return Me.TopicCount
            Case "rtd_inqueue"
                Return Me.Table.InQueue
            Case "rtd_refreshinterval"
                Return Me.Table.RefreshInterval
            Case "rtd_staticvalues"
                ' Reported as 1 or 0 rather than a Boolean.
                Return If(Me.StaticValues, 1, 0)
        End Select
        Return False
    End Function

    Friend Sub Update(newValues As Dictionary(Of String, Object), timeStamp As DateTime)

        If newValues.Count <> 0 Then
            ' A new dictionary replaces the old one whole, so a reader on Excel's thread never
            ' sees it half filled.
            Me.Values = New Dictionary(Of String, Object)(newValues, StringComparer.OrdinalIgnoreCase)
            Me.LastUpdate = timeStamp
        End If

    End Sub
    ''' <summary>
    ''' Accepts Double, Int32 or Int64 unchanged, and parses strings with an optional single
    ''' case-sensitive suffix. For example, "1.5M" gives 1.5 × 1000000 = 1500000, "12%" gives 12 ×
    ''' 0.01 = 0.12, and "2k" fails because the lowercase suffix is not stripped.
    ''' </summary>
    Friend Shared Function TryParseNumber(ByVal value As Object, ByRef newValue As Object) As Boolean
        If value Is Nothing Then
            Return False
        ElseIf TypeOf value Is Double _
                OrElse TypeOf value Is Int32 Or TypeOf value Is Int64 Then
            newValue = value
            Return True
        ElseIf Not TypeOf (value) Is String Then
            Return False
        End If
        Dim Multiplier As Double = 1
        Dim Quantifier As String = CStr(value)
        If Quantifier.EndsWith("B", StringComparison.Ordinal) Then
            Multiplier = 1000000000
            Quantifier = Quantifier.Remove(Quantifier.Length - 1)
        ElseIf Quantifier.EndsWith("M", StringComparison.Ordinal) Then
            Multiplier = 1000000
            Quantifier = Quantifier.Remove(Quantifier.Length - 1)
        ElseIf Quantifier.EndsWith("K", StringComparison.Ordinal) Then
            Multiplier = 1000
            Quantifier = Quantifier.Remove(Quantifier.Length - 1)
        ElseIf Quantifier.EndsWith("T", StringComparison.Ordinal) Then
            Multiplier = 1000000000000
            Quantifier = Quantifier.Remove(Quantifier.Length - 1)
        ElseIf Quantifier.EndsWith("%", StringComparison.Ordinal) Then
            Multiplier = 0.01
            Quantifier = Quantifier.Remove(Quantifier.Length - 1)
        End If
        Dim newDouble As Double
        ' Parsing uses the invariant culture with Number style, so "1,234.5" parses but "1.234,5"
        ' does not; on failure newValue is left as the caller passed it.
        If Double.TryParse(Quantifier,
                    Globalization.NumberStyles.Number,
                    Globalization.CultureInfo.InvariantCulture,
                    newDouble) Then
            newValue = newDouble * Multiplier
            Return True
        End If
        Return False
    End Function
End Class
