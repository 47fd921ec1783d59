''' <summary>
''' Does what Excel does with an RTD server: creates it by its ProgId, connects the topics given
''' on the command line (each topic's strings separated by commas), prints their first values,
''' then prints the new values that RefreshData returns after each UpdateNotify.
''' Usage: ExcelHost.exe [/seconds=N] Table,Key,...,Column ...
''' </summary>
Module Program
    Private Class UpdateEvent
        Implements IRTDUpdateEvent
        Friend ReadOnly Signal As New Threading.AutoResetEvent(False)
        Public Sub UpdateNotify() Implements IRTDUpdateEvent.UpdateNotify
            Signal.Set()
        End Sub
    End Class

    Function Main(args As String()) As Integer
        Dim seconds As Integer = 10
        Dim topics As New List(Of String())
        For Each arg In args
            If arg.StartsWith("/seconds=", StringComparison.OrdinalIgnoreCase) Then
                seconds = CInt(arg.Substring(9))
            Else
                topics.Add(arg.Split(","c))
            End If
        Next
        If topics.Count = 0 Then
            Console.WriteLine("Usage: ExcelHost.exe [/seconds=N] Table,Key,...,Column ...")
            Return 1
        End If

        Dim server As IRtdServer = CType(CreateObject("RenlaLix.RtdServer"), IRtdServer)
        Dim callback As New UpdateEvent
        server.ServerStart(callback)
        For id As Integer = 0 To topics.Count - 1
            Dim strings As Array = topics(id)
            Dim getNewValues As Boolean = True
            Console.WriteLine("{0} {1}: {2}", id, String.Join(",", topics(id)), Show(server.ConnectData(id, strings, getNewValues)))
        Next

        Dim deadline As Date = Date.Now.AddSeconds(seconds)
        Do While Date.Now < deadline
            If callback.Signal.WaitOne(deadline.Subtract(Date.Now)) Then
                Dim count As Integer
                Dim data As Object(,) = CType(server.RefreshData(count), Object(,))
                For i As Integer = 0 To count - 1
                    Console.WriteLine("{0} {1}: {2}", data(0, i), String.Join(",", topics(CInt(data(0, i)))), Show(data(1, i)))
                Next
            End If
        Loop

        For id As Integer = 0 To topics.Count - 1
            server.DisconnectData(id)
        Next
        server.ServerTerminate()
        Return 0
    End Function

    Private Function Show(value As Object) As String
        If TypeOf value Is Runtime.InteropServices.ErrorWrapper Then Return "#N/A"
        Return If(value Is Nothing, "(empty)", value.ToString)
    End Function
End Module
