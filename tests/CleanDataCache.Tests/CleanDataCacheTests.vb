''' <summary>
''' Checks a command-line program that deletes files from a data cache folder, and the CommandLine
''' base class it rests on. Options derives from CommandLine, and ParseCommandLine fills its public
''' properties from /name=value or -name switches while bare words become parameters. RunMode's
''' ParameterCount attributes supply the parameter bounds. The last two tests call CommandLine's
''' shared helpers for output file masks and encoding detection directly, with no parsing involved.
''' </summary>
Public Class CleanDataCacheTests
    Public Enum RunMode
        <ParameterCount(1, 1)> Clean
        <ParameterCount(2, 3)> Copy
    End Enum

    Private Class Options
        Inherits CommandLine
        Public Property Name As String
        Public Property Force As Boolean
        Public Property Retries As Integer = 7
        Public Property Level As RunMode
        Public Property Mode As RunMode

        ''' <summary>
        ''' Parsing runs in the constructor, so each New Options(...) is one complete parse, and a
        ''' parse failure such as /level=none throws from here.
        ''' </summary>
        Friend Sub New(ParamArray args As String())
            ParseCommandLine(args)
        End Sub
    End Class

    <Fact>
    Public Sub MainDeletesTheCacheFilesThatMatch()
        ' On platforms where .NET takes LocalApplicationData from XDG_DATA_HOME, as on Unix, this
        ' sends the cache folder into a fresh temp folder, so the test never touches a real cache.
        Dim home As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Environment.SetEnvironmentVariable("XDG_DATA_HOME", home)
        Dim cache As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Galtario\RealTimeToExcel\DataCache")
        Directory.CreateDirectory(cache)
        For Each name In {"YahooFinanceOptions.MSFT", "YahooFinanceOptions.IBM", "MsnMoneyCurrencies.EURUSD"}
            File.WriteAllText(Path.Combine(cache, name), "x")
        Next

        ' An unknown switch makes Main return 1 before it deletes anything, so all three files are
        ' still there.
        Assert.Equal(1, Program.Main({"/unknown"}))
        Assert.Equal(3, Directory.GetFiles(cache).Length)

        ' A wildcard parameter removes only the two files that match it and keeps the third.
        Assert.Equal(0, Program.Main({"YahooFinanceOptions.*"}))
        Assert.Equal({Path.Combine(cache, "MsnMoneyCurrencies.EURUSD")}, Directory.GetFiles(cache))

        ' With no parameter at all, Main empties the cache.
        Assert.Equal(0, Program.Main({}))
        Assert.Empty(Directory.GetFiles(cache))
    End Sub

    <Fact>
    Public Sub ParsesParametersOptionsAndMode()
        ' Switches may start with / or -, and -force with no value sets the Boolean to True.
        ' /other=1 has no property, so it lands in UnknownOptions without its slash. The bare
        ' words in.txt, copy and out.txt are the three parameters, which puts out.txt at index 2,
        ' and an index past the end gives Nothing rather than an error.
        Dim options As New Options("in.txt", "copy", "/name=abc", "-force", "/retries=12", "/level=copy", "/other=1", "out.txt")
        Assert.Equal(3, options.Count)
        Assert.Equal("out.txt", options(2))
        Assert.Null(options(3))
        Assert.Equal("abc", options.Name)
        Assert.True(options.Force)
        Assert.Equal(12, options.Retries)
        Assert.Equal(RunMode.Copy, options.Level)
        Assert.Equal(RunMode.Copy, options.Mode)
        ' The bounds 2 and 3 are those of the Copy member's ParameterCount(2, 3) attribute.
        Assert.Equal(2, options.MinParameterCount())
        Assert.Equal(3, options.MaxParameterCount())
        Assert.Equal({"other=1"}, options.UnknownOptions)

        ' A value that does not parse keeps the default; a bad enum value throws.
        Assert.Equal(7, New Options("/retries=x").Retries)
        Assert.Throws(Of ArgumentException)(Function() New Options("/level=none"))
    End Sub

    <Fact>
    Public Sub OutputFileNameMasksAndSafeFileMask()
        ' A * in the mask stands for the input's base name, and a trailing .* stands for its
        ' extension, so data.txt with *_old.* gives data_old.txt. A folder in the mask is kept,
        ' and a name with no extension under * comes back unchanged.
        Assert.Equal("data.bak", CommandLine.GetOutputFileName("data.txt", "*.bak"))
        Assert.Equal("report.txt", CommandLine.GetOutputFileName("data.txt", "report.*"))
        Assert.Equal("data_old.txt", CommandLine.GetOutputFileName("data.txt", "*_old.*"))
        Assert.Equal(Path.Combine("out", "data.txt"), CommandLine.GetOutputFileName("data.txt", Path.Combine("out", "*")))
        Assert.Equal("data", CommandLine.GetOutputFileName("data", "*"))
        Dim mask As String = Path.Combine("cache", "Yahoo*.?ml")
        ' A mask with a folder, * and ? comes back from GetSafeFileMask unchanged.
        Assert.Equal(mask, CommandLine.GetSafeFileMask(mask))
    End Sub

    <Fact>
    Public Sub DetectsFileEncoding()
        Dim fileName As String = Path.GetTempFileName()
        ' Every case writes to the same temp file and passes ASCII as the fallback encoding.
        Dim detect = Function(bytes As Byte()) As Encoding
                         File.WriteAllBytes(fileName, bytes)
                         Return CommandLine.DetectFileEncoding(fileName, Encoding.ASCII)
                     End Function
        ' A leading byte order mark decides the encoding before anything else is read.
        Assert.Equal(Encoding.UTF8, detect({239, 187, 191, 65, 66}))
        Assert.Equal(Encoding.Unicode, detect({&HFF, &HFE, 65, 0}))
        Assert.Equal(Encoding.BigEndianUnicode, detect({&HFE, &HFF, 0, 65}))
        ' With no mark, the encoding named in an XML declaration or an HTML meta charset is
        ' returned; these two checks compare it by code page.
        Assert.Equal(28591, detect(Encoding.ASCII.GetBytes("<?xml version=""1.0"" encoding=""iso-8859-1""?><a/>")).CodePage)
        Assert.Equal(1200, detect(Encoding.ASCII.GetBytes("<html><meta content=""text/html; charset=UTF-16"" http-equiv=""Content-Type"">")).CodePage)
        ' Text with no mark and no declaration gets the fallback that was passed in.
        Assert.Equal(Encoding.ASCII, detect(Encoding.ASCII.GetBytes("plain text")))
        Assert.Equal(Encoding.ASCII, detect({65, 66}))
    End Sub
End Class
