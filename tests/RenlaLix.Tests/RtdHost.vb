<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Drives an RtdServer as Excel does: it is the server's callback, and Refresh collects what
''' RefreshData returns after each UpdateNotify.
''' </summary>
Friend Class RtdHost
    Implements IRTDUpdateEvent, IDisposable

    Friend ReadOnly Server As New RtdServer
    Private ReadOnly Signal As New Threading.AutoResetEvent(False)
    Private NextTopicID As Integer
    ''' <summary>The last value that each topic received.</summary>
    Friend ReadOnly Latest As New Dictionary(Of Integer, Object)

    ''' <summary>
    ''' The server under test keeps its data cache in a LocalApplicationData of the test run's own.
    ''' </summary>
    Shared Sub New()
        Environment.SetEnvironmentVariable("XDG_DATA_HOME", IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName()))
    End Sub

    Friend Sub New()
        Server.ServerStart(Me)
    End Sub

    Public Sub UpdateNotify() Implements IRTDUpdateEvent.UpdateNotify
        Signal.Set()
    End Sub

    ''' <summary>
    ''' Connects the topic given as comma-separated strings; returns its id and first value.
    ''' </summary>
    Friend Function Connect(topic As String, ByRef value As Object) As Integer
        Dim strings As Array = topic.Split(","c)
        Dim id As Integer = NextTopicID
        NextTopicID += 1
        value = Server.ConnectData(id, strings, True)
        Latest(id) = value
        Return id
    End Function

    ''' <summary>
    ''' Waits up to timeoutSeconds for the topic's value to satisfy the condition.
    ''' </summary>
    Friend Function WaitFor(id As Integer, condition As Func(Of Object, Boolean), Optional timeoutSeconds As Integer = 15) As Object
        Dim deadline As Date = Date.Now.AddSeconds(timeoutSeconds)
        Do While Date.Now < deadline
            If Latest.ContainsKey(id) AndAlso condition(Latest(id)) Then Return Latest(id)
            Signal.WaitOne(500)
            Dim count As Integer
            Dim data As Object(,) = CType(Server.RefreshData(count), Object(,))
            For i As Integer = 0 To count - 1
                Latest(CInt(data(0, i))) = data(1, i)
            Next
        Loop
        Throw New TimeoutException("topic " & id)
    End Function

    ''' <summary>
    ''' Connects the topic and waits until it shows the expected value.
    ''' </summary>
    Friend Sub Expect(topic As String, expected As Object)
        Dim value As Object = Nothing
        Dim id As Integer = Connect(topic, value)
        Try
            WaitFor(id, Function(v) Object.Equals(v, expected), 10)
        Catch ex As TimeoutException
            Throw New Xunit.Sdk.XunitException(String.Format("{0}: expected {1}, got {2}", topic, expected, Latest(id)))
        End Try
    End Sub

    ''' <summary>
    ''' Writes a response file into the server's data cache, as a download would.
    ''' </summary>
    Friend Shared Sub WriteCache(fileName As String, text As String)
        RtdConfiguration.LoadConfiguration()
        IO.File.WriteAllText(IO.Path.Combine(RtdConfiguration.DataCacheDirectory, fileName), text)
    End Sub

    ''' <summary>
    ''' Runs a plug-in's parser on the text as the server does, returning its code and values.
    ''' </summary>
    Friend Shared Function Parse(provider As IDataProvider, text As String, values As IDictionary(Of String, Object), ParamArray keys As String()) As Integer
        Dim fileName As String = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName() & ".json")
        IO.File.WriteAllText(fileName, text)
        Return provider.GetDataFromFile(New List(Of String)(keys), values, fileName)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Server.ServerTerminate()
    End Sub
End Class
