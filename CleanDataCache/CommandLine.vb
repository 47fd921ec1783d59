Imports System.Reflection
Imports System.ComponentModel
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions

''' <summary>
''' Simple command-line argument processor reminiscent of dopus.exe style switches
''' 
''' Expects a series of parameters and then optional switches in standard windows
''' notation (-switchvalue /switchvalue -or- /switchvalue=something).
''' </summary>
Public Class CommandLine
    Private _Parameters As New List(Of String)()
    Private _Options As New List(Of String)()
    Private KnownOptions As HashSet(Of String) = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
#Region "Parsing args"
    ''' <summary>
    ''' Parse all command line options for a program, using the optional
    ''' "Mode" property to detect the app mode, and all
    ''' public properties as well. (Which should all be assigned the default
    ''' value overrides if any)
    ''' </summary>
    ''' <param name="args">All command line args to parse into properties</param>
    Protected Friend Sub ParseCommandLine(ByVal args As String())
        ' Nothing is treated as no arguments; all settings keep their defaults.
        If args Is Nothing Then Return

        ' Split the args into options and parameters
        For Each arg As String In args
            ' Anything starting with / or - is an option, so a negative number or a slash-rooted
            ' path cannot be passed as a parameter. A bare "/" or "-" is dropped.
            If arg.StartsWith("/", StringComparison.Ordinal) OrElse arg.StartsWith("-", StringComparison.Ordinal) Then
                If arg.Length > 1 Then
                    _Options.Add(arg.Substring(1))
                End If
            Else
                _Parameters.Add(arg)
            End If
        Next

        ' If we can determine the mode -- parse the enum value
        Dim modeProp As PropertyInfo = Me.GetType().GetProperty("Mode")
        ' The mode comes from the second parameter, not the first, so at least two parameters are
        ' needed. Parsing ignores case and also accepts numeric text; anything else leaves the
        ' default mode without an error.
        If _Parameters.Count >= 2 AndAlso modeProp IsNot Nothing AndAlso modeProp.PropertyType.IsEnum Then
            Try
                modeProp.SetValue(Me, [Enum].Parse(modeProp.PropertyType, _Parameters(1), True), Nothing)
            Catch ex As ArgumentException
                ' Unknown mode; the default stays.
            End Try
        End If

        ' Parse all property values by: -name or /name or -name=value or /name=value
        For Each propInfo As PropertyInfo In Me.GetType().GetProperties()
            ' Only properties with a public getter and setter are filled. Properties of types not
            ' handled below are never looked up, so options named after them show up in
            ' UnknownOptions.
            If propInfo.PropertyType.IsArray Then Continue For
            If propInfo.GetGetMethod() Is Nothing Then Continue For
            If propInfo.GetSetMethod() Is Nothing Then Continue For

            Dim optionValue As String = Nothing
            If propInfo.PropertyType Is GetType(String) Then
                ' "/Name=" with nothing after the equals sign sets the property to Nothing; a bare
                ' "/Name" does not match and leaves it unchanged.
                If GetOptionValue(propInfo.Name, optionValue) Then
                    propInfo.SetValue(Me, optionValue, Nothing)
                End If
            ElseIf propInfo.PropertyType Is GetType(Boolean) Then
                ' A Boolean option can only switch a property on; "/Name=false" does not match
                ' here and leaves the default, yet it is not listed as unknown.
                If HasOption(propInfo.Name) Then
                    propInfo.SetValue(Me, True, Nothing)
                End If
            ElseIf propInfo.PropertyType Is GetType(Int32) Then
                Dim intVal As Integer
                ' A value that does not parse leaves the default silently while the option still
                ' counts as known; the Double and DateTime branches behave the same.
                If GetOptionValue(propInfo.Name, optionValue) AndAlso Int32.TryParse(optionValue, NumberStyles.Integer, CultureInfo.InvariantCulture, intVal) Then
                    propInfo.SetValue(Me, intVal, Nothing)
                End If
            ElseIf propInfo.PropertyType Is GetType(Double) Then
                Dim dblVal As Double
                If GetOptionValue(propInfo.Name, optionValue) AndAlso Double.TryParse(optionValue, NumberStyles.Number, CultureInfo.InvariantCulture, dblVal) Then
                    propInfo.SetValue(Me, dblVal, Nothing)
                End If
            ElseIf propInfo.PropertyType Is GetType(DateTime) Then
                Dim dtVal As DateTime
                If GetOptionValue(propInfo.Name, optionValue) AndAlso DateTime.TryParse(optionValue, CultureInfo.InvariantCulture, DateTimeStyles.None, dtVal) Then
                    propInfo.SetValue(Me, dtVal, Nothing)
                End If
            ElseIf propInfo.PropertyType.BaseType Is GetType(System.Enum) AndAlso GetOptionValue(propInfo.Name, optionValue) Then
                Try
                    propInfo.SetValue(Me, [Enum].Parse(propInfo.PropertyType, optionValue, True), Nothing)
                Catch ex As ArgumentException
                    Throw New ArgumentException(String.Concat("/", propInfo.Name, "=", optionValue, " : ", ex.Message), ex)
                End Try
            End If
        Next
    End Sub

#End Region
#Region "Parameters"
    ''' <summary>
    ''' Helper that prints the non-flag parameters and the property values out
    ''' </summary>
    Public Sub PrintParameters()
        ' Print the parameters
        For Each param As String In _Parameters
            Console.WriteLine(param)
        Next


        ' Same filter as ParseCommandLine, so exactly the settable properties are printed.
        For Each propInfo As PropertyInfo In Me.GetType().GetProperties()
            ' Only print the readable properties
            If Not propInfo.CanRead Then
                Continue For
            End If
            If propInfo.PropertyType.IsArray Then Continue For
            If propInfo.GetGetMethod() Is Nothing Then Continue For
            If propInfo.GetSetMethod() Is Nothing Then Continue For

            Dim value As Object = Nothing
            ' WriteLine is inside the Try, so a property whose getter throws is skipped entirely.
            Try
                value = propInfo.GetValue(Me, Nothing)
                Console.WriteLine("{0}={1}", propInfo.Name, value)
            Catch ex As Exception
                ' Swallow value getter exceptions.
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Get a command line parameter by index
    ''' </summary>
    ''' <param name="index">Index of the parameter to get a value 0 based</param>
    ''' <returns>Always returns null if the index is invalid</returns>
    Default Public ReadOnly Property Parameter(ByVal index As Integer) As String
        Get
            If index < 0 OrElse _Parameters.Count <= index Then
                Return Nothing
            End If
            ' Values are trimmed here and in FileNameParameter, but the Parameters list keeps them
            ' as typed.
            Return _Parameters(index).Trim()
        End Get
    End Property
    ''' <summary>
    ''' Same as the regular parameter except that any invalid file name chars are replaced with "_"
    ''' </summary>
    ''' <param name="index"></param>
    Public ReadOnly Property FileNameParameter(ByVal index As Integer) As String
        Get
            If index < 0 OrElse _Parameters.Count <= index Then
                Return Nothing
            End If
            Return GetSafeFileMask(_Parameters(index).Trim())
        End Get
    End Property
    Public ReadOnly Property Count() As Integer
        Get
            Return _Parameters.Count
        End Get
    End Property

    ''' <summary>
    ''' All parameters sent to the app.
    ''' </summary>
    Protected ReadOnly Property Parameters() As IList(Of String)
        Get
            Return _Parameters
        End Get
    End Property

    ''' <summary>
    ''' Look up the ParameterCountAttribute on the current value of the Mode property,
    ''' which holds the min and max parameter count
    ''' </summary>
    Private Function GetParamCountAttribute() As ParameterCountAttribute
        ' If we have a "Mode" property, check to see if it has a min/max arg
        ' count
        Dim modeProp As PropertyInfo = Me.GetType().GetProperty("Mode")
        If modeProp IsNot Nothing AndAlso modeProp.PropertyType.IsEnum Then
            ' Look up the value of the enum and it's max/min args
            Try
                ' The empty Object array is the index list for a non-indexed property. A value
                ' that is not a single defined member, such as a combined flags value or an
                ' undefined number, finds no member and gives Nothing.
                Dim info As MemberInfo() = modeProp.PropertyType.GetMember(modeProp.GetValue(Me, New Object(-1) {}).ToString())
                If info IsNot Nothing AndAlso info.Length > 0 Then
                    Return TryCast(System.Attribute.GetCustomAttribute(info(0), GetType(ParameterCountAttribute)), ParameterCountAttribute)
                End If
            Catch ex As ArgumentException
                ' Swallow exceptions from trying to get our enum values.
            End Try
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Works on any object by matching its ToString text against a member name of its type; Nothing
    ''' gives Nothing.
    ''' </summary>
    Private Shared Function GetParamCountAttribute(ByVal mode As Object) As ParameterCountAttribute
        If mode IsNot Nothing Then
            Dim info As MemberInfo() = mode.GetType().GetMember(mode.ToString())
            If info IsNot Nothing AndAlso info.Length > 0 Then
                Return TryCast(System.Attribute.GetCustomAttribute(info(0), GetType(ParameterCountAttribute)), ParameterCountAttribute)
            End If
        End If

        Return Nothing
    End Function
    ''' <summary>
    ''' Returns the required parameter count (minimum) for the current Mode property.
    ''' </summary>
    ''' <returns></returns>
    Public Function MinParameterCount() As Integer
        Dim attr As ParameterCountAttribute = GetParamCountAttribute()
        If attr IsNot Nothing Then
            Return attr.MinCount
        End If
        ' 0 is returned for both limits when there is no Mode enum or its member has no
        ' ParameterCountAttribute, so callers cannot tell that apart from an explicit zero.
        Return 0
    End Function
    ''' <summary>
    ''' Returns the maximum allowed parameter count for the current Mode property.
    ''' </summary>
    ''' <returns></returns>
    Public Function MaxParameterCount() As Integer
        Dim attr As ParameterCountAttribute = GetParamCountAttribute()
        If attr IsNot Nothing Then
            Return attr.MaxCount
        End If
        Return 0
    End Function
    Public Shared Function MinParameterCount(ByVal mode As Object) As Integer
        Dim attr As ParameterCountAttribute = GetParamCountAttribute(mode)
        If attr IsNot Nothing Then
            Return attr.MinCount
        End If
        Return 0
    End Function
    Public Shared Function MaxParameterCount(ByVal mode As Object) As Integer
        Dim attr As ParameterCountAttribute = GetParamCountAttribute(mode)
        If attr IsNot Nothing Then
            Return attr.MaxCount
        End If
        Return 0
    End Function


#End Region
#Region "Options (flags)"
    ''' <summary>
    ''' All flags sent to the app
    ''' </summary>
    Protected ReadOnly Property Options() As IList(Of String)
        Get
            Return _Options
        End Get
    End Property

    ''' <summary>
    ''' True if the option name (or its part before "=") has been asked for
    ''' through HasOption or GetOptionValue.
    ''' </summary>
    ''' <param name="name"></param>
    ''' <returns></returns>
    Private Function IsKnownOption(ByVal name As String) As Boolean
        If String.IsNullOrEmpty(name) Then
            Return False
        End If

        If KnownOptions.Contains(name) Then
            Return True
        End If
        ' "Name=value" counts as known when "Name" was looked up; an option starting with "=" is
        ' never split.
        If name.IndexOf("="c) > 0 Then
            If KnownOptions.Contains(name.Substring(0, name.IndexOf("="c))) Then
                Return True
            End If
        End If

        Return False
    End Function
    Protected Function HasOption(ByVal name As Object) As Boolean
        ' An enum value is looked up by its member name; a value with no defined name gives
        ' Nothing and so False.
        If TypeOf name Is System.Enum Then
            Return HasOption([Enum].GetName(name.GetType(), name))
        End If
        Return HasOption(CStr(name))
    End Function
    ''' <summary>
    ''' Some option exists.
    ''' </summary>
    ''' <param name="name">The name (without - or /) to check</param>
    ''' <returns>True if the given option exist</returns>
    Protected Function HasOption(ByVal name As String) As Boolean
        If String.IsNullOrEmpty(name) Then
            Return False
        End If

        ' Recording the name even when the option is absent is what keeps a looked-up option off
        ' the unknown list.
        KnownOptions.Add(name)
        For Each opt As String In Options
            If String.Equals(opt, name, StringComparison.OrdinalIgnoreCase) Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Get the option value of a parameter that begins with /name= or -name=
    ''' </summary>
    ''' <param name="name">The case insensitive option name to look for.</param>
    ''' <param name="value">The output value</param>
    ''' <returns>True if the option was found with the given name.</returns>
    Protected Function GetOptionValue(ByVal name As String, ByRef value As String) As Boolean
        If String.IsNullOrEmpty(name) Then
            Return False
        End If

        KnownOptions.Add(name)
        ' With repeated options the first match wins; "/a=1 /a=2" yields "1".
        For Each opt As String In Options
            If opt.StartsWith(name & "=", StringComparison.OrdinalIgnoreCase) Then
                If opt.Length = (name.Length + 1) Then
                    value = Nothing
                Else
                    value = opt.Substring(name.Length + 1)
                End If
                Return True
            End If
        Next
        Return False
    End Function
    Public ReadOnly Property UnknownOptions() As IList(Of String)
        Get
            ' Known names are collected as a side effect of HasOption and GetOptionValue, so this
            ' list is only meaningful after ParseCommandLine and any other option lookups have
            ' run.
            Dim unknownList As New List(Of String)()

            For Each opt As String In Options
                If Not IsKnownOption(opt) Then
                    unknownList.Add(opt)
                End If
            Next
            Return unknownList
        End Get
    End Property

#End Region
#Region "Path and File helper methods"
    ''' <summary>
    ''' Deletes a logfile that lives next to the assembly.
    ''' </summary>
    ''' <param name="fileName">Only a filename without path is expected here
    ''' the path is created absolute to where the assembly lives.</param>
    Public Shared Sub DeleteLogFile(ByVal fileName As String)
        ' Every error is ignored, so a missing or locked file or a bad name leaves no trace.
        On Error Resume Next
        ' CodeBase is a URI; LocalPath turns it back into a file system path.
        Dim uri As New Uri(Assembly.GetExecutingAssembly().CodeBase)
        Dim path As String = IO.Path.GetDirectoryName(uri.LocalPath)
        ' A rooted fileName makes Path.Combine ignore the assembly directory.
        path = IO.Path.Combine(path, fileName)
        If IO.File.Exists(path) Then
            IO.File.Delete(path)
        End If
    End Sub

    ''' <summary>
    ''' This method accepts a file path (a file mask) and replaces
    ''' all invalid file name characters except * and ? with _.
    ''' </summary>
    ''' <param name="fileName"></param>
    ''' <returns></returns>
    Public Shared Function GetSafeFileMask(ByVal fileName As String) As String
        If String.IsNullOrEmpty(fileName) Then
            Return fileName
        End If
        Dim dir As String = IO.Path.GetDirectoryName(fileName)
        If Not String.IsNullOrEmpty(dir) Then
            ' Only the file name part is cleaned; the directory part is kept as given. The extra 1
            ' skips the separator unless the directory already ends in one, as a drive root does.
            fileName = fileName.Substring(dir.Length + If(dir.EndsWith("\", StringComparison.Ordinal), 0, 1))
        End If

        For Each c As Char In System.IO.Path.GetInvalidFileNameChars()
            Select Case c
                ' * and ? are left alone so the result still works as a wildcard mask.
                Case "*"c
                Case "?"c
                Case Else
                    fileName = fileName.Replace(c, "_")
            End Select
        Next
        Return IO.Path.Combine(dir, fileName)
    End Function
    ''' <summary>
    ''' This method accepts an input file name and an output file name mask
    ''' and returns an output file name with the * wildcards in the mask replaced.
    ''' With a single *, it stands for the input base name and extension when the mask
    ''' has no extension, for the input extension when the mask ends in .*, and
    ''' for the input base name otherwise. With more than one *, the first stands
    ''' for the input base name and the others for the input extension.
    ''' </summary>
    ''' <param name="inputFileName">Any valid file name is accepted</param>
    ''' <param name="outputFileName">Any valid file name or mask is accepted</param>
    ''' <returns>The output file name with the wildcards replaced.</returns>
    ''' <remarks>
    ''' The mask may also use the format variables
    ''' {0} input file name without extension
    ''' {1} input file extension without dot
    ''' {2} current date time
    ''' </remarks>
    Public Shared Function GetOutputFileName(ByVal inputFileName As String, ByVal outputFileName As String) As String

        ' An empty input or mask is returned unchanged, with no wildcard or format processing.
        If String.IsNullOrEmpty(outputFileName) OrElse String.IsNullOrEmpty(inputFileName) Then
            Return outputFileName
        ElseIf outputFileName.Contains("*") Then
            If outputFileName.IndexOf("*"c) = outputFileName.LastIndexOf("*"c) Then
                If Path.GetExtension(outputFileName) = "" Then
                    ' A lone star in a mask with no extension stands for the full input name;
                    ' "out\*" becomes "out\{0}.{1}", and "data.txt" gives "out\data.txt".
                    outputFileName = outputFileName.Replace("*", "{0}" & "." & "{1}")
                ElseIf Path.GetExtension(outputFileName) = ".*" Then
                    ' "report.*" becomes "report.{1}", keeping the mask's base name and the
                    ' input's extension.
                    outputFileName = outputFileName.Replace("*", "{1}")
                Else
                    ' "*.bak" becomes "{0}.bak", so "data.txt" gives "data.bak".
                    outputFileName = outputFileName.Replace("*", "{0}")
                End If
            Else
                ' With several stars the first becomes {0} and every later one {1}; e.g. "*_old.*"
                ' turns into "{0}_old.{1}", so input "data.txt" gives "data_old.txt".
                outputFileName = outputFileName.Insert(outputFileName.IndexOf("*"c) + 1, "{0}").Remove(outputFileName.IndexOf("*"c), 1).Replace("*", "{1}")
            End If
        End If
        Dim outputFileBase As String = Path.GetFileNameWithoutExtension(inputFileName)

        Dim outputExt As String = Path.GetExtension(inputFileName)
        If Not String.IsNullOrEmpty(outputExt) Then
            outputExt = outputExt.Substring(1)
        ElseIf outputFileName.EndsWith(".{1}", StringComparison.Ordinal) Then
            outputFileName = outputFileName.Replace(".{1}", "")
        End If
        ' The mask is a composite format string: {2} takes the current local time and accepts a
        ' format such as {2:yyyyMMdd}, and any other brace must be doubled or String.Format throws
        ' FormatException.
        Return String.Format(CultureInfo.InvariantCulture, outputFileName, outputFileBase, outputExt, Now)
    End Function
#End Region
#Region "Execute/Search"
    ''' <summary>
    ''' Look for a help file in .\help relative to the path, then in the path itself
    ''' </summary>
    ''' <param name="path">The base path of the application with our help files</param>
    ''' <param name="baseFileName">The base filename of the help files to compose xx-yy.chm</param>
    ''' <param name="cultureInfo">The language of the help file, whose two letter code is postfixed to the basefilename. If null, en-US is assumed.</param>
    ''' <returns>null if there is no help file else the path to a .chm file</returns>
    Friend Shared Function FindHelpFile(ByVal path As String, ByVal baseFileName As String, ByVal cultureInfo As CultureInfo) As String
        If cultureInfo Is Nothing Then
            cultureInfo = New CultureInfo("en-US")
        End If

        Dim postFixes As New List(Of String)()
        ' Look for the two letter language first, then fall back to English
        If cultureInfo.TwoLetterISOLanguageName <> "en" Then
            postFixes.AddRange(New String() {"-" & cultureInfo.TwoLetterISOLanguageName, "_" & cultureInfo.TwoLetterISOLanguageName})
        End If
        ' Search order for culture de-DE: name-de, name_de, name-en, name_en, then the plain name,
        ' first under path\help and then under path itself. For English the language entries are
        ' not added twice.
        postFixes.AddRange(New String() {"-en", "_en", ""})

        For Each folder As String In New String() {path & "\help", path}
            For Each postFix As String In postFixes
                If File.Exists(folder & "\" & baseFileName & postFix & ".chm") Then
                    Return folder & "\" & baseFileName & postFix & ".chm"
                End If
            Next
        Next
        Return Nothing
    End Function
    ''' <summary>
    ''' Starts a file or program through the shell, so that the file's associated
    ''' program is used. Failures to start are ignored.
    ''' </summary>
    ''' <param name="fileName"></param>
    ''' <param name="arguments"></param>
    ''' <remarks></remarks>
    Friend Shared Sub StartProcess(ByVal fileName As String, ByVal arguments As String)
        Dim psi As New ProcessStartInfo()
        ' Shell execution lets a document open with its associated program. Exception types other
        ' than the three caught below still propagate.
        psi.UseShellExecute = True
        psi.WorkingDirectory = Environment.CurrentDirectory
        psi.FileName = fileName
        psi.Arguments = arguments


        Try
            Process.Start(psi)
        Catch ex As Win32Exception
            ' The file did not resolve to a program to start.
            Return
        Catch ex As ObjectDisposedException
            Return
        Catch ex As System.IO.FileNotFoundException
            Return
        End Try
    End Sub

#End Region
#Region "File and console IO"
    Public Shared Function ReadAllConsoleText() As String
        Dim buffer As New StringBuilder()
        Dim line As String = Console.ReadLine()
        Do While line IsNot Nothing
            ' AppendLine ends every line with Environment.NewLine, so the result always ends with
            ' a line break and the input's own line endings are not kept.
            buffer.AppendLine(line)
            line = Console.ReadLine()
        Loop
        Return buffer.ToString()
    End Function
    Public Shared Function ReadAllConsoleAllLines() As String()
        Dim lines As New List(Of String)()
        Dim line As String = Console.ReadLine()
        Do While line IsNot Nothing
            lines.Add(line)
            line = Console.ReadLine()
        Loop
        Return lines.ToArray()
    End Function
    Public Shared Function ReadAllText(ByVal fileName As String, ByVal fileEncoding As Encoding) As String
        If String.IsNullOrEmpty(fileName) Then
            Return ReadAllConsoleText()
        End If
        If fileEncoding Is Nothing Then
            ' Without a byte order mark or declaration, the system ANSI code page is the fallback.
            fileEncoding = DetectFileEncoding(fileName, Encoding.Default)
        End If
        Return File.ReadAllText(fileName, fileEncoding)
    End Function
    Public Shared Function ReadAllLines(ByVal fileName As String, ByVal fileEncoding As Encoding) As String()
        If String.IsNullOrEmpty(fileName) Then
            Return ReadAllConsoleAllLines()
        End If
        If fileEncoding Is Nothing Then
            fileEncoding = DetectFileEncoding(fileName, Encoding.Default)
        End If
        Return File.ReadAllLines(fileName, fileEncoding)
    End Function

    ''' <summary>
    ''' By rule all file writers support a null filename to mean write to the Console.
    ''' A null encoding means the default encoding.
    ''' </summary>
    ''' <param name="fileName"></param>
    ''' <param name="text"></param>
    ''' <param name="outputEncoding"></param>
    Public Shared Sub WriteAllText(ByVal fileName As String, ByVal text As String, ByVal outputEncoding As System.Text.Encoding)
        If String.IsNullOrEmpty(fileName) Then
            WriteAllTextToConsole(text, outputEncoding)
        ElseIf outputEncoding Is Nothing Then
            ' Without an encoding File.WriteAllText writes UTF-8 without a byte order mark.
            File.WriteAllText(fileName, text)
        Else
            File.WriteAllText(fileName, text, outputEncoding)
        End If
    End Sub
    Public Shared Sub AppendAllText(ByVal fileName As String, ByVal text As String, ByVal outputEncoding As System.Text.Encoding)
        If String.IsNullOrEmpty(fileName) Then
            WriteAllTextToConsole(text, outputEncoding)
        ElseIf outputEncoding Is Nothing Then
            File.AppendAllText(fileName, text)
        Else
            File.AppendAllText(fileName, text, outputEncoding)
        End If
    End Sub

    Public Shared Sub WriteAllTextToConsole(ByVal text As String, ByVal outputEncoding As System.Text.Encoding)
        If outputEncoding Is Nothing OrElse Console.OutputEncoding.CodePage = outputEncoding.CodePage Then
            Console.Write(text)
        Else
            Dim existingEncoding As Encoding = Console.OutputEncoding
            ' The console encoding is switched only for this write and restored in Finally, even
            ' when Write throws. Encodings are compared by code page alone.
            Console.OutputEncoding = outputEncoding
            Try
                Console.Write(text)
            Finally
                Console.OutputEncoding = existingEncoding
            End Try
        End If

    End Sub

    ''' <summary>
    ''' This function peeks at the start of the file and tries to
    ''' detect the file type to get the appropriate encoding.
    ''' Defaults to the specified encoding passed in.
    ''' 
    ''' Note only very basic checks are done.
    ''' </summary>
    ''' <param name="fileName">The fully qualified path to the file to read from</param>
    ''' <param name="defaultEncoding">A default encoding to use as a fallback</param>
    ''' <returns>The detected encoding, else the default encoding</returns>
    Public Shared Function DetectFileEncoding(ByVal fileName As String, ByVal defaultEncoding As System.Text.Encoding) As Encoding
        If Not File.Exists(fileName) Then
            Return defaultEncoding
        End If

        Dim bytes As Byte() = Nothing
        Dim bytesToRead As Integer

        ' Read at most the first 1000 bytes
        Using fs As New FileStream(fileName, FileMode.Open, FileAccess.Read, FileShare.Read)
            ' At most 1000 bytes are read, which also bounds the text searched for declarations.
            bytesToRead = CInt(If(fs.Length > 1000L, 1000L, fs.Length))
            ' At least four bytes are needed because the UTF-32 check reads bytes(3); smaller
            ' files, even a bare three-byte UTF-8 mark, get the default.
            If bytesToRead < 4 Then
                ' No testable content
                Return defaultEncoding
            ElseIf fs.CanSeek Then
                bytes = New Byte(bytesToRead - 1) {}
                fs.Read(bytes, 0, bytesToRead)
            Else
                ' Need a seekable stream
                Return defaultEncoding
            End If
        End Using

        ' EF BB BF Unicode UTF-8
        If bytes(0) = 239 AndAlso bytes(1) = 187 AndAlso bytes(2) = 191 Then
            Return System.Text.Encoding.UTF8
        ElseIf bytes(0) = &HFF AndAlso bytes(1) = &HFE Then
            Return System.Text.Encoding.Unicode
        ElseIf bytes(0) = &HFE AndAlso bytes(1) = &HFF Then
            Return System.Text.Encoding.BigEndianUnicode
        ElseIf bytes(0) = 0 AndAlso bytes(1) = 0 AndAlso bytes(2) = &HFE AndAlso bytes(3) = &HFF Then
            ' 00 00 FE FF is the big-endian UTF-32 mark; the arguments select big-endian with a
            ' byte order mark.
            Return New UTF32Encoding(True, True)
        End If


        ' Look for an xml encoding or a html meta charset declaration
        Dim content As String = Encoding.UTF8.GetString(bytes, 0, bytesToRead)
        Return DetectTextEncoding(content, defaultEncoding)
    End Function

    Private Shared Function DetectTextEncoding(ByVal text As String, ByVal defaultEncoding As Encoding) As Encoding
        ' An XML declaration wins over an HTML meta charset; the default is used when neither
        ' gives a usable encoding.
        Dim encoding As Encoding = DetectXmlEncoding(text)
        If encoding Is Nothing Then
            encoding = DetectHtmlEncoding(text)
        End If
        If encoding Is Nothing Then
            encoding = defaultEncoding
        End If

        Return encoding
    End Function

    Private Shared Function DetectXmlEncoding(ByVal text As String) As Encoding
        If String.IsNullOrEmpty(text) Then
            Return Nothing
        End If

        ' e.g. <?xml version="1.0" encoding="utf-8"?>
        Dim xmlPattern As New Regex("<?xml [^<]*?encoding=""([^""']+)")
        Dim xmlMatch As Match = xmlPattern.Match(text.Substring(0, (If(text.Length > 1000, 1000, text.Length))))
        Try
            If xmlMatch.Success Then
                ' An unknown or unsupported name is caught below and returns Nothing, so the HTML
                ' check and then the default apply.
                Return Encoding.GetEncoding(xmlMatch.Groups(1).Value)
            End If
        Catch ex As ArgumentException
            ' If they specified a invalid codepage name.
        Catch ex As NotSupportedException
            ' They requested a codepage type not supported
        End Try
        Return Nothing
    End Function

    Private Shared Function DetectHtmlEncoding(ByVal text As String) As Encoding
        If String.IsNullOrEmpty(text) Then
            Return Nothing
        End If

        ' e.g. <meta itemprop="contentType" content="text/html; charset=utf-8">
        ' e.g. <meta content="text/html; charset=UTF-16" http-equiv="Content-Type">
        Dim meta As New Regex("<meta [^<]*?charset=([^""']+)")
        Dim metaMatch As Match = meta.Match(text.Substring(0, (If(text.Length > 1000, 1000, text.Length))))
        Try
            If metaMatch.Success Then
                Return Encoding.GetEncoding(metaMatch.Groups(1).Value)
            End If
        Catch ex As ArgumentException
            ' If they specified a invalid codepage name.
        Catch ex As NotSupportedException
            ' They requested a codepage type not supported
        End Try
        Return Nothing
    End Function
#End Region
End Class
