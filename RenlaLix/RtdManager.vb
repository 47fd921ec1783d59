' Maps topic string arrays to tables supplied by extensions, caches those tables by name, and
' limits how many tables may post data. CreateTopic finds the table through GetTable, checks its
' license when the table gets its first row, and then asks the table for the row and topic.
' RemoveTopic recalculates licenses when a table loses its last row. That can hand the freed slot
' to waiting tables and fire the update callback stored by ServerStart. The licensed-table limit
' is worked out lazily from the stored product code the first time a check needs it.
Imports System.Reflection
Friend Class RtdManager
    Implements IRtdManager
    Implements IDisposable

    ''' <summary>
    ''' GetTable queries the extensions in this array order, and the first one that returns a table
    ''' wins.
    ''' </summary>
    Public Sub New(extensions() As IRtdManagerExtension)
        Me.Extensions = extensions
    End Sub

    Private Extensions As IRtdManagerExtension()
    Private UpdateExcel As UpdateExcelDelegate
    ''' <summary>
    ''' Keys ignore case. A Nothing value marks a first string that no extension recognised, so the
    ''' extensions are not queried again for it.
    ''' </summary>
    Friend Property Tables As Dictionary(Of String, RtdTable) = New Dictionary(Of String, RtdTable)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' Once the table's last row is gone, RecalcLicenses can free that table's slot for another
    ''' table.
    ''' </summary>
    Friend Sub RemoveTopic(topic As IRtdTopic)
        Dim table As RtdTable = topic.Row.Table
        topic.Row.RemoveTopic(topic)
        If table.RowCount = 0 Then
            RecalcLicenses()
        End If
    End Sub
    Private Sub IRtdManager_RemoveTopic(topic As IRtdTopic) Implements IRtdManager.RemoveTopic
        RemoveTopic(topic)
    End Sub

    ''' <summary>
    ''' Returns Nothing when no table matches or the table yields no row. The last string names the
    ''' topic within the row. If GetTopicKeys returns {"A","B"}, the row key is "A.B". The
    ''' DirectCast requires the keys to be a String array.
    ''' </summary>
    Friend Function CreateTopic(ByRef Strings As Array) As IRtdTopic
        Dim table As RtdTable = GetTable(Strings)
        If table Is Nothing Then
            Return Nothing
        End If
        If table.RowCount = 0 Then
            CheckLicense(table)
        End If

        Dim lastKeyString As String = CStr(Strings.GetValue(Strings.Length - 1))

        Dim topicKeys As Array = table.GetTopicKeys(Strings)

        Dim rowKeyString As String = String.Join(".", DirectCast(topicKeys, String()))
        Dim row As RtdRow = table.GetRow(rowKeyString, topicKeys)

        If row Is Nothing Then
            Return Nothing
        End If

        Return row.CreateTopic(lastKeyString)
    End Function
    Private Function IRtdManager_CreateTopic(ByRef Strings As Array) As IRtdTopic Implements IRtdManager.CreateTopic
        Return CreateTopic(Strings)
    End Function

    ''' <summary>
    ''' Lookup order is the cache by the first string, then the cache by the first two strings
    ''' joined with a dot, then each extension. A miss on the first string reads a second element,
    ''' so Strings needs at least two entries. Once a first string is cached as Nothing, the first
    ''' lookup returns Nothing for it until ServerTerminate clears the cache.
    ''' </summary>
    Friend Function GetTable(ByRef Strings As Array) As RtdTable
        Dim table As RtdTable = Nothing
        Dim key As String = CStr(Strings.GetValue(0))
        If Tables.TryGetValue(key, table) Then
            Return table
        End If
        Dim twoStringKey As String = key & "." & CStr(Strings.GetValue(1))
        If Tables.TryGetValue(twoStringKey, table) Then
            Return table
        End If

        For Each extension In Extensions
            table = extension.GetTable(Strings)
            If table IsNot Nothing Then
                Exit For
            End If
        Next

        If table Is Nothing Then
            Tables(key) = Nothing
        Else
            'new table created
            If table.TableNameKeyCount = 1 Then
                Tables(key) = table
            Else
                Tables(twoStringKey) = table
            End If
        End If
        Return table
    End Function

    ''' <summary>
    ''' The delegate is kept for RecalcLicenses, which invokes it, so this must run before any topic
    ''' removal that frees a license.
    ''' </summary>
    Friend Sub ServerStart(updateExcel As UpdateExcelDelegate)
        Me.UpdateExcel = updateExcel
        For Each extension In Extensions
            extension.ServerStart(updateExcel)
        Next
    End Sub
    Private Sub IRtdManager_ServerStart(updateExcel As UpdateExcelDelegate) Implements IRtdManager.ServerStart
        ServerStart(updateExcel)
    End Sub

    Friend Sub ServerTerminate()
        For Each extension In Extensions
            extension.ServerTerminate()
        Next
        ' Clearing also drops the Nothing markers, so after a restart the extensions are asked
        ' again.
        Tables.Clear()
    End Sub
    Private Sub IRtdManager_ServerTerminate() Implements IRtdManager.ServerTerminate
        ServerTerminate()
    End Sub

    Friend Sub Refresh()
        ' ToArray takes a snapshot so the dictionary may change while tables are queued. Nothing
        ' markers and tables with a nonzero LastError are skipped.
        For Each table In Tables.Values.ToArray
            If table IsNot Nothing AndAlso table.LastError = 0 Then
                table.DataManager.Add(table)
            End If
        Next
    End Sub
    Private Sub IRtdManager_Refresh() Implements IRtdManager.Refresh
        Refresh()
    End Sub

    ''' <summary>
    ''' A value of 5 means the limit is not yet calculated, and CheckLicense replaces it on first
    ''' use.
    ''' </summary>
    Private LicensedTableCount As Integer = 5
    ''' <summary>
    ''' The first pass revokes licenses of empty tables and counts licensed tables that still have
    ''' rows. With a limit of 7 and 6 active, the second pass licenses the first waiting table with
    ''' rows in dictionary order and then stops at the limit. It resets that table's row update
    ''' times and then calls the update callback.
    ''' </summary>
    Private Sub RecalcLicenses()
        Dim activeTableCount As Integer = 0
        For Each table In Tables.Values
            If table IsNot Nothing AndAlso table.IsLicensed Then
                If table.RowCount = 0 Then
                    'Apparently table has become inactive
                    table.IsLicensed = False
                Else
                    activeTableCount += 1
                End If
            End If
        Next
        If activeTableCount < LicensedTableCount Then
            activeTableCount = 0
            For Each table In Tables.Values
                If table IsNot Nothing Then
                    If table.IsLicensed Then
                        activeTableCount += 1
                    Else
                        If table.RowCount = 0 Then

                        ElseIf activeTableCount >= LicensedTableCount Then
                            Exit For
                        Else
                            table.IsLicensed = True
                            activeTableCount += 1
                            'table now allowed to post again
                            For Each row In table.GetRows
                                row.LastRowUpdate = Date.Now
                            Next
                        End If
                    End If
                End If
            Next
            UpdateExcel.Invoke()
        End If
    End Sub

    ''' <summary>
    ''' While the dictionary, Nothing markers included, holds no more entries than the limit, any
    ''' table is licensed at once. Otherwise the table is licensed only if fewer than the limit of
    ''' other tables are active; if not, it waits until RecalcLicenses grants it a slot.
    ''' </summary>
    Private Sub CheckLicense(table As RtdTable)
        If table.IsLicensed Then
            Exit Sub
        End If

        If LicensedTableCount = 5 Then 'indicates initial state
            CalculateTableCount()
        End If

        If Tables.Count <= LicensedTableCount Then
            table.IsLicensed = True
            Exit Sub
        End If

        Dim activeTableCount As Integer = 0
        For Each otherTable In Tables.Values
            If otherTable IsNot Nothing AndAlso otherTable.IsLicensed Then
                If otherTable.RowCount = 0 Then
                    'Apparently table has become inactive
                    otherTable.IsLicensed = False
                Else
                    activeTableCount += 1
                End If
            End If
        Next
        If activeTableCount < LicensedTableCount Then
            table.IsLicensed = True
        End If
    End Sub

    ''' <summary>
    ''' Starts from a default of 7. Without a valid code, version 4 or later with days left gets
    ''' 10000. With a valid code, product numbers 145, 146, 147 and 149 map to 7, 10, 15 and 10000,
    ''' and any other product keeps 7.
    ''' </summary>
    Private Sub CalculateTableCount()

        Dim iProduct As Integer = 0
        If Not String.IsNullOrEmpty(DbRegRegistry.ProductCode) Then
            Try
                Dim objPCode1 As New PCode(DbRegRegistry.ProductCode)
                If objPCode1.VerifyCode() Then
                    ' Any exception while decoding leaves the product number at 0, which maps to
                    ' the default of 7.
                    iProduct = objPCode1.Product
                End If
            Catch ex As Exception
            End Try
        End If

        LicensedTableCount = 7
        If Not DbRegRegistry.IsCodeOK() Then
            'use the number of days if it is version 4 or higher
            If Assembly.GetExecutingAssembly.GetName.Version.Major >= 4 AndAlso DbRegFunctions.GetDaysLeft() > 0 Then
                LicensedTableCount = 10000
            End If
        Else
            If iProduct = 145 Then
                LicensedTableCount = 7
            ElseIf iProduct = 146 Then
                LicensedTableCount = 10
            ElseIf iProduct = 147 Then
                LicensedTableCount = 15
            ElseIf iProduct = 149 Then
                LicensedTableCount = 10000
            End If
        End If
    End Sub

#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            ' Only extensions that implement IDisposable are disposed; the cached tables are left
            ' as they are.
            If disposing Then
                For Each extension In Extensions
                    Dim disposable As IDisposable = TryCast(extension, IDisposable)
                    If disposable IsNot Nothing Then
                        disposable.Dispose()
                    End If
                Next
            End If
        End If
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
    End Sub
#End Region
End Class
