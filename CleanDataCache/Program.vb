''' <summary>
''' Deletes the files of the RTD server's data cache that match the optional file mask (all files
''' when none is given): CleanDataCache.exe [mask]
''' </summary>
Public Class Program
    Inherits CommandLine

    Public Shared Function Main(ByVal args As String()) As Integer
        Dim commandLine As New Program
        commandLine.ParseCommandLine(args)
        If commandLine.UnknownOptions.Count > 0 Then
            Console.Error.WriteLine("Unknown options: " & String.Join(" ", commandLine.UnknownOptions))
            Console.Error.WriteLine("Usage: CleanDataCache.exe [mask]")
            Return 1
        End If

        Dim cacheDirectory As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Galtario\RealTimeToExcel\DataCache")
        If Not Directory.Exists(cacheDirectory) Then Return 0
        For Each fileName In Directory.GetFiles(cacheDirectory, If(commandLine.FileNameParameter(0), "*"))
            File.Delete(fileName)
            Console.WriteLine(fileName)
        Next
        Return 0
    End Function
End Class
