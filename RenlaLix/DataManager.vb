''' <summary>
''' Loads the tables queued by Add, one after another, on one background worker that waits for
''' the next table while the queue is empty.
''' </summary>
Friend MustInherit Class DataManager
    Implements IDisposable

    Friend UpdateExcel As UpdateExcelDelegate

    Private ReadOnly Queue As New Queue(Of RtdTable)
    Private WithEvents Worker As New BackgroundWorker With {.WorkerSupportsCancellation = True}

    Friend Sub New(ByVal updateExcel As UpdateExcelDelegate)
        Me.UpdateExcel = updateExcel
        Worker.RunWorkerAsync()
    End Sub

    ''' <summary>
    ''' Queues the table unless it is queued already.
    ''' </summary>
    Friend Sub Add(ByVal table As RtdTable)
        SyncLock Queue
            If table.InQueue Then Return
            table.InQueue = True
            Queue.Enqueue(table)
            If RtdConfiguration.TraceDownload Then RtdTrace.TraceDownloadQueue(table.TableName)
            Monitor.Pulse(Queue)
        End SyncLock
    End Sub

    Private Sub Worker_DoWork(ByVal sender As Object, ByVal e As DoWorkEventArgs) Handles Worker.DoWork
        Do
            Dim table As RtdTable
            SyncLock Queue
                Do While Queue.Count = 0 AndAlso Not Worker.CancellationPending
                    Monitor.Wait(Queue)
                Loop
                If Worker.CancellationPending Then Return
                table = Queue.Dequeue()
                table.InQueue = False
            End SyncLock
            Try
                DoLoad(table, Worker)
            Catch ex As Exception
                RtdTrace.WriteLine("{0,-17} {1,-4} {2,-26} {3}", "DataManager", Nothing, table.TableName, ex.ToString)
            End Try
        Loop
    End Sub

    Friend MustOverride Sub DoLoad(ByVal table As RtdTable, ByVal worker As BackgroundWorker)

    Friend MustOverride Sub LoadFromCache(ByVal row As RtdRow)

    ''' <summary>
    ''' Stops the worker after the row it is loading and drops the queued tables.
    ''' </summary>
    Friend Sub ServerTerminate()
        SyncLock Queue
            Worker.CancelAsync()
            For Each table In Queue
                table.InQueue = False
            Next
            Queue.Clear()
            Monitor.PulseAll(Queue)
        End SyncLock
    End Sub

#Region "IDisposable Support"
    Private disposedValue As Boolean

    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue AndAlso disposing Then
            ServerTerminate()
            Worker.Dispose()
        End If
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
    End Sub
#End Region
End Class
