''' <summary>
''' Holds one table's rows and columns and limits how many rows may hold a license. Rows are looked
''' up by ID, ignoring case. An unknown ID goes to the subclass's CreateRow. The new row is stored,
''' queued for GetNewRows, and the table is passed to DataManager.Add. TryLockRowLicense claims a
''' license slot for a row and UnlockRowLicense frees it; a freed slot goes to a waiting row,
''' followed by a call to the DataManager's UpdateExcel delegate. The cap is shared by every table
''' and computed once, while each table keeps its own counts under one shared lock.
''' </summary>
Friend MustInherit Class RtdTable

    Private _TableName As String
    Protected _TableNameKeyCount As Integer = 1

    Friend ReadOnly Property TableName As String
        Get
            Return _TableName
        End Get
    End Property

    Public ReadOnly Property TableNameKeyCount As Integer
        Get
            Return _TableNameKeyCount
        End Get
    End Property

    Friend Sub New(ByVal tableName As String)
        _TableName = tableName
        ' 19 is the initial value, and CalculateRowCount always replaces it with another value, so
        ' only the first table constructed in the process computes the cap.
        If MaxLicensedRowCount = 19 Then CalculateRowCount()
    End Sub

    Private _DataManager As DataManager
    Friend Property DataManager As DataManager
        Get
            Return _DataManager
        End Get
        Set(value As DataManager)
            _DataManager = value
        End Set
    End Property

    Private _RefreshInterval As TimeSpan = New TimeSpan(1, 0, 0)
    Friend Property RefreshInterval As TimeSpan
        Get
            Return _RefreshInterval
        End Get
        Set(ByVal value As TimeSpan)
            _RefreshInterval = value
        End Set
    End Property

    Private _LastUpdate As Date
    Friend Property LastUpdate As Date
        Get
            Return _LastUpdate
        End Get
        Set(value As Date)
            _LastUpdate = value
        End Set
    End Property

    Private _LastError As Integer
    Friend Property LastError As Integer
        Get
            Return _LastError
        End Get
        Set(value As Integer)
            _LastError = value
            ' Only code 0 clears LastMessage; any other code keeps the previous message. Every
            ' code, zero or not, stamps LastUpdate with the current time, and RtdTopic.HasNewData
            ' checks that stamp, so the table's topics re-read their values after an error is set
            ' or cleared.
            Select Case _LastError
                Case 0
                    LastMessage = String.Empty
            End Select
            LastUpdate = Date.Now
        End Set
    End Property

    Private _LastMessage As String = String.Empty
    Friend Property LastMessage As String
        Get
            Return _LastMessage
        End Get
        Set(value As String)
            _LastMessage = value
        End Set
    End Property

    Private _InQueue As Boolean

    Friend Property InQueue As Boolean
        Get
            Return _InQueue
        End Get
        Set(ByVal value As Boolean)
            _InQueue = value
        End Set
    End Property

    Private _IsLicensed As Boolean
    Friend Property IsLicensed As Boolean
        Get
            Return _IsLicensed
        End Get
        Set(value As Boolean)
            _IsLicensed = value
        End Set
    End Property

    Private Shared ReadOnly LicenseLock As New Object

    ''' <summary>
    ''' Shared by all tables; 19 means the cap has not been computed yet.
    ''' </summary>
    Private Shared _MaxLicensedRowCount As Integer = 19
    Private Shared Property MaxLicensedRowCount As Integer
        Get
            Return _MaxLicensedRowCount
        End Get
        Set(value As Integer)
            _MaxLicensedRowCount = value
        End Set
    End Property

    Private Shared Sub CalculateRowCount()

        Dim pc As Integer = 0

        ' A missing, unverifiable or unparsable product code leaves pc at 0, which matches no case
        ' below.
        If Not String.IsNullOrEmpty(DbRegRegistry.ProductCode) Then
            Try
                Dim product As New PCode(DbRegRegistry.ProductCode)
                If product.VerifyCode Then
                    pc = product.Product
                End If
            Catch ex As Exception
            End Try
        End If

        ' 20 is the fallback cap. It applies when the code is not OK and the trial test fails, and
        ' when the code is OK but pc matches no case. For example, a verified product 146 gets
        ' 510, and an unregistered version 3 assembly gets 20.
        MaxLicensedRowCount = 20
        If Not DbRegRegistry.IsCodeOK Then
            Dim v As Version = System.Reflection.Assembly.GetExecutingAssembly.GetName.Version
            If v.Major >= 4 AndAlso DbRegFunctions.GetDaysLeft > 0 Then ' limited functionality trial
                MaxLicensedRowCount = 100000
            End If
        Else
            Select Case pc
                Case 145 ' SMALL 50 rows
                    MaxLicensedRowCount = 50
                Case 146 ' MEDIUM 510 rows
                    MaxLicensedRowCount = 510
                Case 147 ' LARGE 1000 rows
                    MaxLicensedRowCount = 1000
                Case 149
                    MaxLicensedRowCount = 1000000
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Gives the row a slot if the table is below the cap; otherwise the row is counted as waiting.
    ''' A row that is already licensed changes nothing. With a cap of 20 and 20 rows licensed, the
    ''' row stays unlicensed and NonLicensedRowCount rises by one.
    ''' </summary>
    Friend Sub TryLockRowLicense(ByVal row As RtdRow)
        SyncLock LicenseLock
            If Not row.IsLicensed Then
                If LicensedRowCount >= MaxLicensedRowCount Then
                    NonLicensedRowCount += 1
                    If RtdConfiguration.TraceLicensing Then RtdTrace.TraceTryLockRowLicense(row.RowID, "No", LicensedRowCount, NonLicensedRowCount)
                Else
                    row.IsLicensed = True
                    LicensedRowCount += 1
                    If RtdConfiguration.TraceLicensing Then RtdTrace.TraceTryLockRowLicense(row.RowID, "Yes", LicensedRowCount, NonLicensedRowCount)
                End If
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' These counts belong to each table but are changed only under the shared LicenseLock.
    ''' </summary>
    Private LicensedRowCount As Integer
    Private NonLicensedRowCount As Integer

    ''' <summary>
    ''' Freeing a licensed row promotes the first row in _Rows that is unlicensed, requires a
    ''' license and is not the row being freed. Its LastRowUpdate is set to now so its topics report
    ''' new data. Example: cap 20, 20 licensed, 2 waiting; the counts go to 19, then 20 and 1. An
    ''' unlicensed row only lowers the waiting count.
    ''' </summary>
    Friend Sub UnlockRowLicense(ByVal row As RtdRow)
        Dim pull As Boolean
        SyncLock LicenseLock
            If row.IsLicensed Then
                row.IsLicensed = False
                LicensedRowCount -= 1
                If RtdConfiguration.TraceLicensing Then RtdTrace.TraceUnlockRowLicense(row.RowID, "Yes", LicensedRowCount, NonLicensedRowCount)
                If NonLicensedRowCount > 0 Then
                    For Each o As RtdRow In _Rows.Values
                        If Not o.IsLicensed AndAlso o.LicenseRequired Then
                            If Not Object.ReferenceEquals(o, row) Then
                                o.IsLicensed = True
                                o.LastRowUpdate = Now
                                LicensedRowCount += 1
                                NonLicensedRowCount -= 1
                                If RtdConfiguration.TraceLicensing Then RtdTrace.TraceUnlockRowLicense(o.RowID, "Add", LicensedRowCount, NonLicensedRowCount)
                                pull = True
                                Exit For
                            End If
                        End If
                    Next
                End If
            Else
                NonLicensedRowCount -= 1
                If RtdConfiguration.TraceLicensing Then RtdTrace.TraceUnlockRowLicense(row.RowID, "No", LicensedRowCount, NonLicensedRowCount)
            End If
        End SyncLock

        ' Invoked after the lock is released, and only when a row was promoted.
        If pull Then
            Me.DataManager.UpdateExcel.Invoke()
        End If
    End Sub

    Private ReadOnly _Columns As New Dictionary(Of String, RtdColumn)(StringComparer.OrdinalIgnoreCase)
    Friend ReadOnly Property Columns As IDictionary(Of String, RtdColumn)
        Get
            Return _Columns
        End Get
    End Property

    ''' <summary>
    ''' Columns are created on first request through CreateColumn; names ignore case, so "Bid" and
    ''' "BID" share one column.
    ''' </summary>
    Friend Function GetColumn(ByVal columnName As String) As RtdColumn
        Dim column As RtdColumn = Nothing
        If Not Columns.TryGetValue(columnName, column) Then
            column = CreateColumn(columnName)
            Columns.Add(columnName, column)
        End If
        Return column
    End Function

    Public MustOverride Function GetTopicKeys(ByRef Strings As System.Array) As System.Array

    Public MustOverride Function CreateColumn(ByVal columnName As String) As RtdColumn

    Private Shared ReadOnly NewRowsLock As New Object
    Private NewRows As New List(Of RtdRow)

    ''' <summary>
    ''' The copy and the clear happen under one lock, so each queued row is returned by exactly one
    ''' call.
    ''' </summary>
    Friend Function GetNewRows() As RtdRow()
        SyncLock NewRowsLock
            Dim rows As RtdRow() = NewRows.ToArray
            NewRows.Clear()
            Return rows
        End SyncLock
    End Function

    Private Shared ReadOnly RowsLock As New Object
    Friend ReadOnly Property RowCount As Integer
        Get
            SyncLock RowsLock
                Return _Rows.Count
            End SyncLock
        End Get
    End Property

    Friend Function GetRows() As RtdRow()
        SyncLock RowsLock
            Return _Rows.Values.ToArray()
        End SyncLock
    End Function

    Private _Rows As New Dictionary(Of String, RtdRow)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly Property Rows As IDictionary(Of String, RtdRow)
        Get
            Return _Rows
        End Get
    End Property

    ''' <summary>
    ''' A Nothing from CreateRow is returned without storing or queuing anything.
    ''' </summary>
    Friend Function GetRow(ByVal rowID As String, ByRef keys As System.Array) As RtdRow
        Dim row As RtdRow = Nothing
        If Not _Rows.TryGetValue(rowID, row) Then

            If RtdConfiguration.TraceLicensing Then RtdTrace.TraceGetNewRow(rowID, LicensedRowCount, NonLicensedRowCount)

            row = CreateRow(rowID, keys)

            If row Is Nothing Then Return Nothing

            SyncLock RowsLock
                _Rows.Add(rowID, row)
            End SyncLock
            SyncLock NewRowsLock
                NewRows.Add(row)
            End SyncLock
            Me.DataManager.Add(Me)
        End If
        Return row
    End Function

    Public MustOverride Function CreateRow(ByVal rowID As String, ByRef keys As System.Array) As RtdRow

    Friend Sub RemoveRow(ByVal rowId As String)
        Dim row As RtdRow = Nothing
        If _Rows.TryGetValue(rowId, row) Then
            ' A row whose LastUpdate is still the default Date may still be queued in NewRows, so
            ' it is dequeued as well.
            If row.LastUpdate = Nothing Then
                SyncLock NewRowsLock
                    NewRows.Remove(row)
                End SyncLock
            End If
            SyncLock RowsLock
                _Rows.Remove(rowId)
            End SyncLock
        End If

    End Sub

End Class
