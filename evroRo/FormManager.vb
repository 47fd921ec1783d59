' Edits the appSettings of one or more .config files in a grid, one row per file, and writes them
' back. On load, command-line arguments choose the files and switches, each file is read into the
' Configurations DataTable keyed by its full path, and that table is bound to the grid after the
' combobox columns receive their choice lists. Edits are checked cell by cell while the grid
' validates them, and saving writes each Modified row back to its file. A file that needs
' administrator rights can restart the process elevated with a /runas switch, while the display
' language and help file come from a per-user registry value and shared localization helpers. Cut,
' copy and paste move tab-separated text between the grid and the clipboard.
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Configuration
Imports System.Data
Imports System.Globalization
Imports System.IO
Imports System.Windows.Forms
Imports Microsoft.Win32

Public Class FormManager

    ''' <summary>
    ''' Registry path under the current user's hive where DisplayLanguage keeps the chosen culture
    ''' name between runs.
    ''' </summary>
    Private Shared KeyName As String = "HKEY_CURRENT_USER\Software\Galtario\evroRo\3.0"

    ''' <summary>
    ''' Set by a /runas or -runas switch; once set, OpenFile no longer asks to restart elevated, so
    ''' a restarted instance does not ask again.
    ''' </summary>
    Private Property RequestRunAsAdmin As Boolean
    ''' <summary>
    ''' Default help file name, replaced by a /helpfile= switch; LoadLanguage resolves it to a real
    ''' file or to a culture-specific lookup.
    ''' </summary>
    Friend Property HelpFile As String = "RealTimeToExcel.chm"
    ''' <summary>
    ''' Created in the Load handler and bound to the grid; holds one row per opened file, with
    ''' FileName as primary key.
    ''' </summary>
    Private _Configurations As DataTable
    ''' <summary>
    ''' The three load choices shared by both weekend combobox columns; their values 0, 1 and 2 are
    ''' the only ones OpenConfigurationFile keeps.
    ''' </summary>
    Private _LoadOnValues As New BindingList(Of LoadOption)

    Public ReadOnly Property Configurations As DataTable
        Get
            Return _Configurations
        End Get
    End Property

    Public ReadOnly Property LoadOnValues As BindingList(Of LoadOption)
        Get
            Return _LoadOnValues
        End Get
    End Property

    ''' <summary>
    ''' Splits the arguments after the executable into file names and switches, adds matching
    ''' .config paths to files, and applies the switches to RequestRunAsAdmin and HelpFile.
    ''' </summary>
    Private Sub ReadCommandLineArgs(ByVal files As IList(Of String))
        Dim args As String() = Environment.GetCommandLineArgs()

        Dim options As New List(Of String)
        Dim names As New List(Of String)
        ' A one-character argument always counts as a name, so a lone "-" or "/" is not taken as a
        ' switch.
        For i As Integer = 1 To args.Length - 1
            If args(i).Length = 1 Then
                names.Add(args(i))
            ElseIf args(i).StartsWith("/", StringComparison.Ordinal) OrElse args(i).StartsWith("-", StringComparison.Ordinal) Then
                options.Add(args(i))
            Else
                names.Add(args(i))
            End If
        Next

        ' Only the first name is used; any further names are ignored.
        If names.Count > 0 Then
            ' Any error from a bad path or unreadable directory is swallowed, leaving files with
            ' whatever was added before it.
            Try
                Dim fileArg As String = names(0)
                ' For "C:\data\*.config" the pattern is "*.config", the prefix "C:\data\", and
                ' GetDirectoryName trims it to "C:\data"; a bare "*.config" has an empty prefix
                ' and searches the current directory.
                If fileArg.IndexOfAny(New Char() {"*"c, "?"c}) >= 0 Then
                    Dim searchPattern As String = Path.GetFileName(fileArg)
                    Dim dirPath As String = fileArg.Substring(0, fileArg.Length - searchPattern.Length)
                    If String.IsNullOrEmpty(dirPath) Then
                        dirPath = Environment.CurrentDirectory
                    Else
                        dirPath = Path.GetFullPath(Path.GetDirectoryName(dirPath))
                    End If
                    ' The pattern may match more than .config files, so each match is filtered by
                    ' extension below.
                    Dim matches As String() = Directory.GetFiles(dirPath, searchPattern)
                    For Each name As String In matches
                        If name.EndsWith(".config", StringComparison.OrdinalIgnoreCase) Then
                            files.Add(name)
                        End If
                    Next
                ElseIf File.Exists(fileArg) Then
                    ' A single existing file is added only if it ends in .config, and then as a
                    ' full path so it matches the FileName key used later.
                    If fileArg.EndsWith(".config", StringComparison.OrdinalIgnoreCase) Then
                        files.Add(Path.GetFullPath(fileArg))
                    End If
                ElseIf Directory.Exists(fileArg) Then
                    ' A directory argument adds every .config file directly inside it, without
                    ' recursing into subdirectories.
                    Dim dirPath As String = Path.GetFullPath(names(0))

                    Dim matches As String() = Directory.GetFiles(dirPath, "*.config")
                    For Each name As String In matches
                        files.Add(name)
                    Next
                End If
            Catch ex As Exception
            End Try
        End If

        ' Switches are compared without their first character and case-insensitively, so "/RunAs"
        ' and "-runas" both count.
        For Each [option] As String In options
            Dim value As String = [option].Substring(1).ToUpperInvariant()
            Select Case value
                Case "RUNAS"
                    RequestRunAsAdmin = True
                Case Else
                    ' Only the slash form is read here; "/helpfile=" is 10 characters, so the
                    ' length check ensures a name follows it.
                    If [option].StartsWith("/helpfile=", StringComparison.OrdinalIgnoreCase) AndAlso [option].Length > 10 Then
                        HelpFile = [option].Substring(10)
                    End If
            End Select
        Next
    End Sub

    ''' <summary>
    ''' Builds the table, opens the files named on the command line, binds the grid, then applies
    ''' language, control states and saved window layout.
    ''' </summary>
    Private Sub FormManager_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        Me.ToolStrip1.Renderer = New CustomToolStripProfessionalRenderer()
        Me.ToolStripStatusLabel1.Text = Nothing

        ' The invariant locale keeps the table's string comparisons, such as the FileName key
        ' lookup, independent of the user's culture.
        _Configurations = New DataTable("ConnectionStrings")
        _Configurations.Locale = CultureInfo.InvariantCulture
        Me.TableConnections.AutoGenerateColumns = False
        InitializeTable(_Configurations)

        ' The order here is the order the choices appear in both weekend comboboxes.
        LoadOnValues.Add(New LoadOption() With {.LoadOption = 0, .Name = "Yes"})
        LoadOnValues.Add(New LoadOption() With {.LoadOption = 1, .Name = "Once"})
        LoadOnValues.Add(New LoadOption() With {.LoadOption = 2, .Name = "No"})

        ' Files are read into the table before the grid is bound, so the grid receives all rows at
        ' once when DataSource is set.
        Dim files As New List(Of String)
        ReadCommandLineArgs(files)
        For Each fileName As String In files
            ' OpenFile returns False when the user refuses elevation or the app is restarting, so
            ' the remaining files are not opened.
            If Not OpenFile(fileName, True) Then
                Exit For
            End If
        Next

        ' The open dialog starts in the first command-line file's folder, or else in the current
        ' directory.
        If files.Count > 0 Then
            OpenFileDialog1.InitialDirectory = Path.GetDirectoryName(files(0))
        Else
            OpenFileDialog1.InitialDirectory = Environment.CurrentDirectory
        End If

        ' The combobox columns are set up before the grid makes its rows: Mono hands a column's
        ' DataSource only to rows made after it is set.
        ' Setup the LoadOnSaturday combobox column with our list & text/value options: 
        ColumnLoadOnSaturday.DataSource = LoadOnValues
        ColumnLoadOnSaturday.DisplayMember = "Name"
        ColumnLoadOnSaturday.ValueMember = "LoadOption"

        ' Setup the LoadOnSunday combobox column with our list & text/value options: 
        ColumnLoadOnSunday.DataSource = LoadOnValues
        ColumnLoadOnSunday.DisplayMember = "Name"
        ColumnLoadOnSunday.ValueMember = "LoadOption"

        Me.TableConnections.DataSource = Configurations

        For Each column As DataGridViewColumn In Me.TableConnections.Columns
            ' A column never shrinks below its designer width: Mono's GetPreferredWidth gives the
            ' minimum width of 5 whatever the cells hold.
            column.Width = Math.Max(column.Width, column.GetPreferredWidth(DataGridViewAutoSizeColumnMode.AllCells, False))
        Next

        ' LoadLanguage comes after binding so the localized texts apply to the finished columns,
        ' and UpdateControls needs the loaded rows.
        LoadLanguage()
        UpdateControls()
        FormSettings.LoadFormState(Me)

        Me.TableConnections.Select()
    End Sub

    ''' <summary>
    ''' Empties a table and, only when it has no columns yet, gives it the ten setting columns and
    ''' the FileName key; calling it again on a filled table just clears the rows.
    ''' </summary>
    Friend Shared Sub InitializeTable(dt As DataTable)
        ' Clearing first lets a table with an existing schema be reused without adding duplicate
        ' columns.
        dt.Clear()
        If dt.Columns.Count > 0 Then
            Return
        End If

        dt.Columns.AddRange(New DataColumn() {
                            New DataColumn("FileName", GetType(String)),
                            New DataColumn("Name", GetType(String)),
                            New DataColumn("RefreshInterval", GetType(String)),
                            New DataColumn("NextRequestDelay", GetType(String)),
                            New DataColumn("DataStartTime", GetType(String)),
                            New DataColumn("DataEndTime", GetType(String)),
                            New DataColumn("LoadEndTime", GetType(String)),
                            New DataColumn("LoadOnSaturday", GetType(Integer)),
                            New DataColumn("LoadOnSunday", GetType(Integer)),
                            New DataColumn("AuthProvider", GetType(String))
            })
        ' Name is derived from the file name when a row is created, so the data layer refuses
        ' edits to it.
        dt.Columns("Name").ReadOnly = True
        ' The key lets Rows.Find locate a file's row and makes a second row for the same path
        ' raise ConstraintException.
        dt.PrimaryKey = New DataColumn() {dt.Columns("FileName")}
    End Sub

    ''' <summary>
    ''' Reads and writes a single per-user registry value; the getter yields Nothing when that value
    ''' has not been stored.
    ''' </summary>
    Friend Shared Property DisplayLanguage As String
        Get
            Return CStr(Registry.GetValue(KeyName, "DisplayLanguage", Nothing))
        End Get
        Set(value As String)
            Registry.SetValue(KeyName, "DisplayLanguage", value)
        End Set
    End Property

    ''' <summary>
    ''' Resolves the UI culture from the registry value, falling back to the appCulture app setting;
    ''' an unknown culture name gives the current culture.
    ''' </summary>
    Friend Shared Function GetAppCulture() As CultureInfo
        Dim appCultureName As String = DisplayLanguage
        If String.IsNullOrEmpty(appCultureName) Then
            appCultureName = ConfigurationHelper.GetAppSettingsString("appCulture", Nothing)
            If Not String.IsNullOrEmpty(appCultureName) Then
                DisplayLanguage = appCultureName
            Else
                DisplayLanguage = "en-US"
            End If
        End If

        ' When neither source had a name, this call uses the current culture even though "en-US"
        ' was just stored for later runs.
        Dim culture As CultureInfo
        If String.IsNullOrEmpty(appCultureName) Then
            culture = CultureInfo.CurrentCulture
        Else
            Try
                culture = CultureInfo.GetCultureInfo(appCultureName)
            Catch ex As CultureNotFoundException
                culture = CultureInfo.CurrentCulture
            End Try
        End If
        Return culture
    End Function

    ''' <summary>
    ''' Reloads help and strings for the current culture, applies them to this form, and checks the
    ''' menu item whose language matches.
    ''' </summary>
    Private Sub LoadLanguage()
        LoadLanguage(HelpFile)
        LocalizationManager.Load(Me)
        ' The two-letter code makes "fr-FR" and "fr-CA" both check the French item; a culture
        ' outside the four leaves all items unchecked.
        Dim code As String = LocalizationManager.CultureInfo.TwoLetterISOLanguageName
        Me.MenuItemLanguageEnglish.Checked = String.Equals(code, "en", StringComparison.OrdinalIgnoreCase)
        Me.MenuItemLanguageFrench.Checked = String.Equals(code, "fr", StringComparison.OrdinalIgnoreCase)
        Me.MenuItemLanguageItalian.Checked = String.Equals(code, "it", StringComparison.OrdinalIgnoreCase)
        Me.MenuItemLanguageRussian.Checked = String.Equals(code, "ru", StringComparison.OrdinalIgnoreCase)
    End Sub

    ''' <summary>
    ''' Points the help system at a file and the localization manager at the Languages folder beside
    ''' the executable, both for the resolved culture.
    ''' </summary>
    Friend Shared Sub LoadLanguage(helpFile As String)
        Dim appCulture As CultureInfo = GetAppCulture()
        ' CodeBase is a file URI, so LocalPath gives a normal path for finding the executable's
        ' folder.
        Dim uri As New Uri(System.Reflection.Assembly.GetExecutingAssembly().CodeBase)
        Dim dir As String = Path.GetDirectoryName(uri.LocalPath)

        ' With no name, the executable's own name is the base; an existing path is used as is;
        ' otherwise ".chm" is stripped, so "RealTimeToExcel.chm" becomes "RealTimeToExcel" for
        ' AppHelp.Load to search by culture.
        If String.IsNullOrEmpty(helpFile) Then
            helpFile = Path.GetFileNameWithoutExtension(uri.LocalPath)
            AppHelp.Load(dir, helpFile, appCulture)
        Else
            If File.Exists(helpFile) Then
                AppHelp.HelpFile = helpFile
            Else
                If helpFile.EndsWith(".chm", StringComparison.OrdinalIgnoreCase) Then
                    helpFile = helpFile.Substring(0, helpFile.Length - 4)
                End If
                AppHelp.Load(dir, helpFile, appCulture)
            End If
        End If

        ' Language files are looked up under the "evroRo-" prefix in the Languages folder for the
        ' chosen culture.
        LocalizationManager.Path = dir & "\Languages"
        LocalizationManager.Load("evroRo-", appCulture)
    End Sub

    ''' <summary>
    ''' Asks about unsaved changes and cancels the close on Cancel, then drops any half-finished row
    ''' edit and stores the window layout.
    ''' </summary>
    Private Sub FormManager_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles MyBase.FormClosing
        If Not ConfirmFileClose() Then
            e.Cancel = True
        End If

        ' DataSource is Nothing only if the Load handler did not get far enough to bind the grid.
        If Me.TableConnections.DataSource IsNot Nothing Then
            Dim currencyManager As CurrencyManager = CType(Me.TableConnections.BindingContext(Me.TableConnections.DataSource), CurrencyManager)
            currencyManager.CancelCurrentEdit()
            FormSettings.SaveFormState(Me)
        End If
    End Sub

    ''' <summary>
    ''' Reopen and Close need at least one row; Cut is enabled only while a cell is being edited
    ''' with a live editing control.
    ''' </summary>
    Private Sub UpdateControls()
        Me.MenuItemFileReopen.Enabled = Configurations.Rows.Count > 0
        Me.MenuItemFileClose.Enabled = Me.MenuItemFileReopen.Enabled
        Me.MenuItemEditCut.Enabled = Me.TableConnections.IsCurrentCellInEditMode AndAlso (Me.TableConnections.EditingControl IsNot Nothing)
        Me.ButtonEditCut.Enabled = Me.MenuItemEditCut.Enabled
    End Sub

    ''' <summary>
    ''' Checks whether the file needs elevation before reading it into Configurations; returns False
    ''' when the file was not opened because the user declined or the app is restarting.
    ''' </summary>
    Private Function OpenFile(ByVal fileName As String, ByVal initialStart As Boolean) As Boolean
        Dim runAsAdmin As Boolean = AdminHelper.IsRunAsAdmin()
        Dim adminRequired As Boolean = AdminHelper.IsAdminRequired(fileName)
        ' RequestRunAsAdmin suppresses the question in an instance started with /runas, so it does
        ' not prompt or restart again.
        If adminRequired AndAlso Not runAsAdmin AndAlso Not RequestRunAsAdmin Then
            If MsgBox(LocalizationManager.GetString("Administrator privileges are required to edit this configuration file.\r\nWould you like to restart the app with the admin privileges?"), MsgBoxStyle.Question Or MsgBoxStyle.YesNo, Text) = MsgBoxResult.Yes Then
                Dim args As String
                ' At startup every original argument is passed again, each quoted and trimmed, so
                ' wildcards and switches repeat; from the menu only the chosen file is passed.
                If initialStart Then
                    Dim cmdLineArgs As String() = Environment.GetCommandLineArgs()
                    Dim sb As New System.Text.StringBuilder()
                    For i As Integer = 1 To cmdLineArgs.Length - 1
                        If sb.Length > 0 Then
                            sb.Append(" ")
                        End If
                        sb.Append("""")
                        sb.Append(Trim(cmdLineArgs(i)))
                        sb.Append("""")
                    Next
                    sb.Append(" /runas")
                    args = sb.ToString()
                Else
                    args = """" & fileName & """ /runas"
                End If
                ' When the restart succeeds this instance exits; when it fails, the file is still
                ' opened below without elevation.
                If AdminHelper.RestartAsAdmin(args) Then
                    Application.Exit()
                    Return False
                End If
            Else
                ' Declining elevation skips this file and tells the startup loop to stop.
                Return False
            End If
        End If

        ' Reaching here means no elevation is needed, the process already has it, or the restart
        ' failed.
        OpenConfigurationFile(fileName, Configurations)
        Return True
    End Function

    ''' <summary>
    ''' Returns True when the caller may discard the current rows: no changes, a DataException while
    ''' checking, or the user answered Yes (after saving) or No.
    ''' </summary>
    Private Function ConfirmFileClose() As Boolean
        Try
            ' GetChanges returns Nothing when no row is added, modified or deleted.
            If Configurations Is Nothing OrElse Configurations.GetChanges Is Nothing Then
                Return True
            End If
        Catch ex As DataException
            Return True
        End Try
        ' Yes saves and continues, No continues without saving, and Cancel stops the caller.
        Select Case MsgBox(LocalizationManager.GetString("Do you want to save the changes?"), MsgBoxStyle.YesNoCancel Or MsgBoxStyle.Question, Me.Text)
            Case MsgBoxResult.Cancel
                Return False
            Case MsgBoxResult.Yes
                SaveFiles()
            Case MsgBoxResult.No
                ' do nothing
        End Select
        Return True
    End Function

    ''' <summary>
    ''' Pushes any pending grid edit into the table, writes each Modified row to its file, and
    ''' accepts the changes only if all writes succeeded.
    ''' </summary>
    Private Sub SaveFiles()
        Try
            Dim currencyManager As CurrencyManager = CType(Me.TableConnections.BindingContext(Me.TableConnections.DataSource), CurrencyManager)
            ' This pushes the value of the cell being edited into its DataRow, so that row shows
            ' as Modified in the loop below. Mono's grid leaves its edit only by EndEdit.
            Me.TableConnections.EndEdit()
            currencyManager.EndCurrentEdit()
        Catch ex As Exception
        End Try

        Dim saved As Boolean = True
        For Each row As DataRow In Configurations.Rows
            If row.RowState = DataRowState.Modified Then
                ' The save call comes before AndAlso so every modified file is still written after
                ' an earlier one fails.
                saved = SaveConfigurationFile(CStr(row("FileName")), Configurations) AndAlso saved
            End If
        Next
        ' The rows become Unchanged only when every file was written, so a failed one still asks
        ' to be saved.
        If saved Then Configurations.AcceptChanges()
    End Sub

    ''' <summary>
    ''' Reads one file's appSettings into its row, updating an existing row for the same path or
    ''' adding a new one, and leaves the row Unchanged.
    ''' </summary>
    Friend Sub OpenConfigurationFile(fileName As String, dt As DataTable)
        If String.IsNullOrEmpty(fileName) Then
            Return
        End If

        Try
            Dim configFileMap As New ExeConfigurationFileMap()
            configFileMap.ExeConfigFilename = fileName
            Dim configuration As System.Configuration.Configuration = ConfigurationManager.OpenMappedExeConfiguration(configFileMap,
                                                                                               ConfigurationUserLevel.None)

            Dim configs As KeyValueConfigurationCollection = configuration.AppSettings.Settings
            ' Find uses the FileName primary key, so reopening a file refreshes its row instead of
            ' adding a second one.
            Dim row As DataRow = dt.Rows.Find(fileName)
            If row Is Nothing Then
                row = dt.NewRow()
                row("FileName") = fileName
                ' The extension is stripped twice, so "C:\app\Tool.exe.config" shows as "Tool".
                row("Name") = Path.GetFileNameWithoutExtension(Path.GetFileNameWithoutExtension(fileName))
            End If

            ' Missing settings take these defaults: 1000 ms delay, a 15-minute interval, and the
            ' three times with a -05:00 offset.
            row("NextRequestDelay") = ConfigurationHelper.GetInteger(configs, "NextRequestDelay", 1000)
            row("RefreshInterval") = ConfigurationHelper.GetTimeSpan(configs, "RefreshInterval", New TimeSpan(0, 15, 0))
            row("DataStartTime") = ConfigurationHelper.GetString(configs, "DataStartTime", "09:45:00 -05:00")
            row("DataEndTime") = ConfigurationHelper.GetString(configs, "DataEndTime", "16:30:00 -05:00")
            row("LoadEndTime") = ConfigurationHelper.GetString(configs, "LoadEndTime", "24:00:00 -05:00")

            row("LoadOnSaturday") = ConfigurationHelper.GetInteger(configs, "LoadOnSaturday", 1)
            row("LoadOnSunday") = ConfigurationHelper.GetInteger(configs, "LoadOnSunday", 1)

            row("AuthProvider") = ConfigurationHelper.GetString(configs, "AuthProvider", Nothing)

            ' A weekend value outside 0 to 2 becomes 1 so it always matches one of the combobox
            ' choices in LoadOnValues.
            Select Case CInt(row("LoadOnSaturday"))
                Case 0, 1, 2
                Case Else
                    row("LoadOnSaturday") = 1
            End Select
            Select Case CInt(row("LoadOnSunday"))
                Case 0, 1, 2
                Case Else
                    row("LoadOnSunday") = 1
            End Select

            Try
                ' Only a newly made row is added; a key or null violation leaves it out of the
                ' table without a message.
                If row.RowState = DataRowState.Detached Then
                    dt.Rows.Add(row)
                End If
            Catch ex As ConstraintException

            Catch ex As NoNullAllowedException

            End Try
            ' Accepting at once marks freshly loaded values as unchanged, so opening a file alone
            ' never counts as an edit to save.
            row.AcceptChanges()
        Catch ex As ConfigurationErrorsException
            MsgBox(ex.Message, MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, Text)
        End Try
    End Sub

    ''' <summary>
    ''' This writes the eight setting keys from the row back into the file's appSettings. A file
    ''' with no row is skipped, and any failure is shown in a message box and gives False.
    ''' </summary>
    Friend Function SaveConfigurationFile(fileName As String, dt As DataTable) As Boolean
        If String.IsNullOrEmpty(fileName) Then
            Return True
        End If

        Dim row As DataRow = Nothing
        For Each r As DataRow In dt.Rows()
            ' A cut row is deleted until the rows are accepted, and its fields can't be read.
            If r.RowState <> DataRowState.Deleted AndAlso CStr(r("FileName")) = fileName Then
                row = r
                Exit For
            End If
        Next
        If row Is Nothing Then
            Return True
        End If

        Try
            Dim configFileMap As New ExeConfigurationFileMap()
            configFileMap.ExeConfigFilename = fileName
            Dim config As System.Configuration.Configuration = ConfigurationManager.OpenMappedExeConfiguration(configFileMap,
                                                                                               ConfigurationUserLevel.None)

            Dim appSettings As AppSettingsSection = config.AppSettings
            For Each key As String In {"RefreshInterval",
                                         "NextRequestDelay",
                                         "DataStartTime",
                                         "DataEndTime",
                                         "LoadEndTime",
                                         "LoadOnSaturday",
                                         "LoadOnSunday",
                                         "AuthProvider"
                                         }
                Dim cellValue As Object = row(key)
                ' An empty cell is written as an empty string.
                If cellValue Is Nothing OrElse IsDBNull(cellValue) Then
                    cellValue = ""
                End If
                Dim settingValue As String = cellValue.ToString()
                Dim item As KeyValueConfigurationElement = appSettings.Settings(key)
                ' A key missing from the file is added only when it has a value, and an existing
                ' key is always overwritten, even with an empty string.
                If item Is Nothing AndAlso Not String.IsNullOrEmpty(settingValue) Then
                    item = New KeyValueConfigurationElement(key, settingValue)
                    appSettings.Settings.Add(item)
                ElseIf item IsNot Nothing Then
                    item.Value = settingValue
                End If

            Next
            ' Save writes the whole file; an error from it lands in the catch below and makes the
            ' function return False.
            config.Save()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, Text)
            Return False
        End Try
        Return True
    End Function

    Private Sub TableConnections_EditingControlShowing(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewEditingControlShowingEventArgs) Handles TableConnections.EditingControlShowing
        UpdateControls()
        ' Mono's combobox editing control does not mark the cell dirty, and Mono commits its text
        ' instead of its value, so a chosen item's value is handed to the cell and the edit ends
        ' there. The grid may reuse the control, so the handler is added only once.
        Dim comboBox As ComboBox = TryCast(e.Control, ComboBox)
        If comboBox IsNot Nothing Then
            RemoveHandler comboBox.SelectionChangeCommitted, AddressOf EditingComboBox_SelectionChangeCommitted
            AddHandler comboBox.SelectionChangeCommitted, AddressOf EditingComboBox_SelectionChangeCommitted
        End If
    End Sub

    Private Sub EditingComboBox_SelectionChangeCommitted(ByVal sender As Object, ByVal e As EventArgs)
        ' A list of plain items, such as AuthProvider's, has no values: the item is the value.
        Dim comboBox As ComboBox = DirectCast(sender, ComboBox)
        Me.TableConnections.CurrentCell.Value = If(comboBox.SelectedValue, comboBox.SelectedItem)
        Me.TableConnections.CancelEdit()
    End Sub

    Private Sub TableConnections_CellEndEdit(ByVal sender As Object, ByVal e As DataGridViewCellEventArgs) Handles TableConnections.CellEndEdit
        UpdateControls()
    End Sub

    ''' <summary>
    ''' Handles only commit errors: it ends a combobox edit and shows key or null violations, such
    ''' as a duplicate FileName, instead of throwing.
    ''' </summary>
    Private Sub TableConnections_DataError(ByVal sender As Object, ByVal e As DataGridViewDataErrorEventArgs) Handles TableConnections.DataError
        Select Case e.Context
            Case DataGridViewDataErrorContexts.Commit
                ' Mono cannot commit a combobox's text; a chosen value is in the cell already.
                If TypeOf Me.TableConnections.EditingControl Is ComboBox Then
                    Me.TableConnections.CancelEdit()
                End If
                ' Other exception types keep the grid's default ThrowException setting.
                If TypeOf e.Exception Is ConstraintException OrElse TypeOf e.Exception Is NoNullAllowedException Then
                    MsgBox(e.Exception.Message, MsgBoxStyle.Critical Or MsgBoxStyle.OkOnly, Text)
                    e.ThrowException = False
                End If

        End Select
    End Sub

    ''' <summary>
    ''' After a cell passes validation, clears any error set on that column of the bound DataRow.
    ''' </summary>
    Private Sub TableConnections_CellValidated(sender As Object, e As DataGridViewCellEventArgs) Handles TableConnections.CellValidated
        Dim dataGridView As DataGridView = DirectCast(sender, DataGridView)
        Dim cell As DataGridViewCell = dataGridView.Rows(e.RowIndex).Cells(e.ColumnIndex)
        ' Unbound columns, DBNull values and rows with no bound item, such as the new-row
        ' placeholder, have no DataRow error to clear.
        If String.IsNullOrEmpty(cell.OwningColumn.DataPropertyName) Then
            Return
        End If
        If IsDBNull(cell.Value) Then
            Return
        End If
        If cell.OwningRow.DataBoundItem Is Nothing Then
            Return
        End If

        Dim row As DataRow = CType(cell.OwningRow.DataBoundItem, DataRowView).Row
        row.SetColumnError(cell.OwningColumn.DataPropertyName, Nothing)
    End Sub

    ''' <summary>
    ''' Checks typed text before it reaches the row and cancels the edit with a message when it does
    ''' not parse; only cells being edited in existing rows are checked.
    ''' </summary>
    Private Sub TableConnections_CellValidating(sender As Object, e As DataGridViewCellValidatingEventArgs) Handles TableConnections.CellValidating
        Dim dataGridView As DataGridView = DirectCast(sender, DataGridView)
        If Not dataGridView.IsCurrentCellInEditMode Then
            Return
        End If
        If dataGridView.Rows(e.RowIndex).IsNewRow Then
            Return
        End If

        Select Case e.ColumnIndex
            Case ColumnNextRequestDelay.Index
                Dim convertedValue As Integer
                ' "50" and "1000" pass; "49", "1.5" and "1e3" fail under NumberStyles.Integer with
                ' the invariant culture.
                If Integer.TryParse(e.FormattedValue.ToString(), NumberStyles.Integer, CultureInfo.InvariantCulture, convertedValue) AndAlso convertedValue >= 50 Then
                    ' ok
                Else
                    MsgBox(LocalizationManager.GetString("Specify an integer value in milliseconds >= 50"), MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, Text)
                    e.Cancel = True
                End If
            Case ColumnDataStartTime.Index, ColumnDataEndTime.Index, ColumnLoadEndTime.Index
                Dim convertedValue As DateTime
                ' The "H" format accepts hours 0 to 23, so "24:00:00" is swapped for "00:00:00" to
                ' let the default LoadEndTime "24:00:00 -05:00" pass; "9:45:00 -05:00" also
                ' passes.
                Dim timeText As String = e.FormattedValue.ToString().Replace("24:00:00", "00:00:00")
                If Date.TryParseExact(timeText, {"H:mm:ss zzz"}, CultureInfo.InvariantCulture, DateTimeStyles.NoCurrentDateDefault, convertedValue) Then
                    ' ok
                Else
                    MsgBox(LocalizationManager.GetString("Specify a time value with a timezone offset\r\nlike 09:30:00 -05:00, 09:00:00 +00:00, or 09:30:00 +03:00"), MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, Text)
                    e.Cancel = True
                End If

            Case ColumnRefreshInterval.Index
                Dim convertedValue As DateTime
                ' An interval must parse as a time of day, so "00:15:00" passes and a value from
                ' 24 hours up fails.
                If Date.TryParseExact(e.FormattedValue.ToString(), {"H:mm:ss"}, CultureInfo.InvariantCulture, DateTimeStyles.NoCurrentDateDefault, convertedValue) Then
                    ' ok
                Else
                    MsgBox(LocalizationManager.GetString("Specify a time interval with hours, minutes, and seconds like 00:15:00"), MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, Text)
                    e.Cancel = True
                End If

        End Select
    End Sub

    Private Sub TableConnections_SelectionChanged(sender As Object, e As EventArgs) Handles TableConnections.SelectionChanged
        UpdateControls()
    End Sub

    Private Sub TableConnections_CurrentCellDirtyStateChanged(ByVal sender As Object, ByVal e As EventArgs) Handles TableConnections.CurrentCellDirtyStateChanged
        Dim dataGridView As DataGridView = DirectCast(sender, DataGridView)

        ' If this is a checkbox column, commit the value as soon as it is clicked instead 
        ' of waiting for the cell to lose the focus.
        If dataGridView.IsCurrentCellDirty Then
            If TypeOf dataGridView.Columns(dataGridView.CurrentCell.ColumnIndex) Is DataGridViewCheckBoxColumn Then
                dataGridView.CommitEdit(DataGridViewDataErrorContexts.Commit)
                ' EndEdit on the DataRow completes the row edit opened by the commit, so the
                ' checkbox change becomes a row change at once.
                Dim rowView As DataRowView = CType(Me.TableConnections.CurrentRow.DataBoundItem, DataRowView)
                If rowView IsNot Nothing Then
                    rowView.Row.EndEdit()
                End If
            End If
        End If
    End Sub


    ''' <summary>
    ''' Offers to save pending changes, lets the user pick one or more files, and adds each one to
    ''' the rows already shown.
    ''' </summary>
    Private Sub MenuItemFileOpen_Click(ByVal sender As Object, ByVal e As EventArgs) Handles MenuItemFileOpen.Click, ButtonFileOpen.Click
        If Not ConfirmFileClose() Then
            Return
        End If

        ' Work around frozen column highlight issue in the Form.Load event
        Dim timer As New Timer()
        ' The timer fires once, 100 ms after start; its tick runs while ShowDialog's modal loop is
        ' pumping messages, and the handler stops the timer after sending the keys.
        timer.Interval = 100
        AddHandler timer.Tick, Sub(sender1, e1)
                                   Windows.Forms.SendKeys.Send("{HOME}+{END}")
                                   timer.Stop()
                               End Sub
        timer.Start()

        If OpenFileDialog1.ShowDialog() <> DialogResult.OK Then
            Return
        End If

        ' OpenFile's result is ignored here, so a declined file does not stop the others; a file
        ' already listed is refreshed in place.
        For Each fileName As String In OpenFileDialog1.FileNames
            OpenFile(fileName, False)
        Next
        UpdateControls()
    End Sub

    ''' <summary>
    ''' Rereads every listed file from disk; the names are gathered before Clear empties the table,
    ''' and any unsaved edits are dropped.
    ''' </summary>
    Private Sub MenuItemFileReopen_Click(ByVal sender As Object, ByVal e As EventArgs) Handles MenuItemFileReopen.Click
        Dim openedFiles As IList(Of String) = GetOpenedFiles()
        Configurations.Clear()
        ' AcceptChanges leaves the emptied table with no pending deletions before the files are
        ' read back.
        Configurations.AcceptChanges()
        For Each fileName As String In openedFiles
            OpenConfigurationFile(fileName, Configurations)
        Next
    End Sub

    Private Function GetOpenedFiles() As IList(Of String)
        Dim result As New List(Of String)
        For Each row As DataRow In Configurations.Rows
            ' A cut row's file is no longer open.
            If row.RowState <> DataRowState.Deleted Then result.Add(CStr(row("FileName")))
        Next
        Return result
    End Function

    Private Sub MenuItemFileSave_Click(ByVal sender As Object, ByVal e As EventArgs) Handles MenuItemFileSave.Click, ButtonFileSave.Click
        SaveFiles()
    End Sub

    ''' <summary>
    ''' Removes all rows after the save prompt; accepting the cleared state leaves nothing for the
    ''' next prompt to report.
    ''' </summary>
    Private Sub MenuItemFileClose_Click(ByVal sender As Object, ByVal e As EventArgs) Handles MenuItemFileClose.Click
        If Not ConfirmFileClose() Then
            Return
        End If

        Configurations.Clear()
        Configurations.AcceptChanges()
    End Sub

    Private Sub MenuItemFileExit_Click(ByVal sender As Object, ByVal e As EventArgs) Handles MenuItemFileExit.Click
        Close()
    End Sub

    ''' <summary>
    ''' The Finally disposes the About form whether ShowDialog returns normally or throws.
    ''' </summary>
    Private Sub MenuItemHelpAbout_Click(ByVal sender As Object, ByVal e As EventArgs) Handles MenuItemHelpAbout.Click
        Dim form As Form = Nothing
        Try
            form = New FormAbout()
            form.ShowDialog()
        Finally
            If form IsNot Nothing Then
                form.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' While editing, cuts text from a TextBox editing control; otherwise copies the selected rows
    ''' and removes them from the grid.
    ''' </summary>
    Private Sub MenuItemEditCut_Click(ByVal sender As Object, ByVal e As EventArgs) Handles MenuItemEditCut.Click, ButtonEditCut.Click
        If Me.TableConnections.IsCurrentCellInEditMode AndAlso Me.TableConnections.EditingControl IsNot Nothing Then
            ' The TryCast with ?. makes this a no-op for a non-text editor such as a combobox.
            TryCast(Me.TableConnections.EditingControl, TextBox)?.Cut()
        Else
            If Me.TableConnections.SelectedRows.Count > 0 Then
                CopyToClipboard(Me.TableConnections)
                ' Removing a bound row deletes its DataRow, which stays in the table as Deleted
                ' until the changes are accepted or saved.
                For Each row As DataGridViewRow In Me.TableConnections.SelectedRows
                    If Not row.IsNewRow Then
                        Me.TableConnections.Rows.Remove(row)
                    End If
                Next
                Me.TableConnections.ClearSelection()
                ' Selecting the first cell keeps a current cell after the removal whenever any row
                ' remains.
                If (TableConnections.RowCount > 0) Then
                    Me.TableConnections(0, 0).Selected = True
                End If
            End If
        End If
    End Sub

    Private Sub MenuItemEditCopy_Click(ByVal sender As Object, ByVal e As EventArgs) Handles MenuItemEditCopy.Click, ButtonEditCopy.Click
        If Me.TableConnections.IsCurrentCellInEditMode AndAlso Me.TableConnections.EditingControl IsNot Nothing Then
            TryCast(Me.TableConnections.EditingControl, TextBox)?.Copy()
        Else
            CopyToClipboard(Me.TableConnections)
        End If
    End Sub

    Private Sub MenuItemEditPaste_Click(ByVal sender As Object, ByVal e As EventArgs) Handles MenuItemEditPaste.Click, ButtonEditPaste.Click
        If Me.TableConnections.IsCurrentCellInEditMode AndAlso Me.TableConnections.EditingControl IsNot Nothing Then
            TryCast(Me.TableConnections.EditingControl, TextBox)?.Paste()
        Else
            PasteFromClipboard(Me.TableConnections)
        End If
    End Sub

    Private Sub MenuItemSelectAll_Click(ByVal sender As Object, ByVal e As EventArgs) Handles MenuItemSelectAll.Click
        If Me.TableConnections.IsCurrentCellInEditMode AndAlso Me.TableConnections.EditingControl IsNot Nothing Then
            TryCast(Me.TableConnections.EditingControl, TextBox)?.SelectAll()
        Else
            Me.TableConnections.SelectAll()
        End If
    End Sub

    ''' <summary>
    ''' With whole rows selected, places tab-separated row text on the clipboard; with only cells
    ''' selected, uses the grid's own clipboard content. A busy clipboard's ExternalException is
    ''' ignored.
    ''' </summary>
    Private Shared Sub CopyToClipboard(table As DataGridView)
        If table.SelectedCells.Count = 0 Then
            Return
        ElseIf table.SelectedRows.Count > 0 Then
            Dim text As String = GetTextForClipboard(table)
            Try
                If Not String.IsNullOrEmpty(text) Then
                    Clipboard.SetText(text)
                End If
            Catch ex As Runtime.InteropServices.ExternalException
            End Try
            Return
        End If

        Dim content As DataObject = table.GetClipboardContent
        If content IsNot Nothing Then
            Try
                Clipboard.SetDataObject(content)
            Catch ex As Runtime.InteropServices.ExternalException
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Writes clipboard text into the grid starting at the top-left selected cell, adding rows when
    ''' several lines reach the new-row placeholder.
    ''' </summary>
    Private Sub PasteFromClipboard(ByVal table As DataGridView)
        If table.SelectedCells.Count = 0 Then
            Return
        End If

        Dim columnCount As Integer = 0
        ' columnCount receives the widest line's cell count, which the bounds check below relies
        ' on.
        Dim lines As List(Of List(Of String)) = ParseClipboardText(Clipboard.GetText(), columnCount)
        Dim cell As DataGridViewCell = GetTopLeftCell(table)
        ' With the top-left in column 7 of 10 and 4 pasted columns, 7 + 4 = 11 > 10, so the paste
        ' is refused before anything changes.
        If cell.ColumnIndex + columnCount > table.Columns.Count Then
            MsgBox(LocalizationManager.GetString("Pasted data have more columns that required"), MsgBoxStyle.Critical Or MsgBoxStyle.OkOnly, Text)
            Return
        End If
        Dim currencyManager As CurrencyManager = CType(table.BindingContext(table.DataSource), CurrencyManager)
        Dim dataTable As DataTable = DirectCast(table.DataSource, DataTable)
        ' BeginLoadData holds back constraint checks until EndLoadData, where a violation shows up
        ' as a DataException.
        dataTable.BeginLoadData()
        For i As Integer = 0 To lines.Count - 1
            ' A line landing on the placeholder row gets a real row from AddNew first; a single
            ' line is written without adding one.
            If cell.RowIndex + i = table.Rows.Count - 1 AndAlso lines.Count > 1 Then
                currencyManager.AddNew()
            End If
            For j As Integer = 0 To lines(i).Count - 1
                table.Item(cell.ColumnIndex + j, cell.RowIndex + i).Value = lines(i)(j)
            Next
        Next
        Try
            dataTable.EndLoadData()
        Catch ex As DataException
            MsgBox(ex.Message, MsgBoxStyle.Critical Or MsgBoxStyle.OkOnly, Text)
        End Try
        ' A one-line paste stays an open row edit, so it is committed explicitly.
        If lines.Count = 1 Then
            Try
                currencyManager.EndCurrentEdit()
            Catch ex As DataException
                MsgBox(ex.Message, MsgBoxStyle.Critical Or MsgBoxStyle.OkOnly, Text)
            End Try
        End If
    End Sub

    Private Shared Function GetTopLeftCell(table As DataGridView) As DataGridViewCell
        If table.SelectedCells.Count = 0 Then
            Return Nothing
        Else
            ' The result is built from the lowest row and lowest column among selected cells, so
            ' cells at (2,5) and (4,1) give (2,1) even if that cell is unselected.
            Dim topRow As Integer = table.Rows.Count - 1
            Dim topCol As Integer = table.Columns.Count - 1
            For Each cell As DataGridViewCell In table.SelectedCells
                If cell.RowIndex < topRow Then
                    topRow = cell.RowIndex
                End If
                If cell.ColumnIndex < topCol Then
                    topCol = cell.ColumnIndex
                End If
            Next
            Return table.Rows(topRow).Cells(topCol)
        End If
    End Function

    ''' <summary>
    ''' Turns clipboard text into lines of tab-separated cells and raises columnCount to the widest
    ''' line; the caller sets columnCount's starting value.
    ''' </summary>
    Friend Shared Function ParseClipboardText(text As String, ByRef columnCount As Integer) As List(Of List(Of String))
        Dim result As New List(Of List(Of String))
        ' Splitting on both CR and LF with empty entries removed makes "\r\n" one break and drops
        ' blank lines, so "a\tb\r\nc" gives [[a,b],[c]] with columnCount 2.
        Dim stringLines As String() = text.Split(New Char() {ChrW(10), ChrW(13)}, StringSplitOptions.RemoveEmptyEntries)
        For i As Integer = 0 To stringLines.Length - 1
            result.Add(New List(Of String))
            Dim cells As String() = stringLines(i).Split(New Char() {ChrW(9)})
            If columnCount < cells.Length Then
                columnCount = cells.Length
            End If
            For j As Integer = 0 To cells.Length - 1
                result(i).Add(cells(j))
            Next
        Next
        Return result
    End Function

    ''' <summary>
    ''' Builds one text line per selected non-placeholder row, with the values of the copyable
    ''' columns joined by tabs.
    ''' </summary>
    Friend Shared Function GetTextForClipboard(table As DataGridView) As String
        Const Separator As Char = ChrW(9) ' --- для разделения ячеек таблицы используется знак табуляции
        Dim result As New System.Text.StringBuilder
        Dim columns As New List(Of Integer)
        For Each col As DataGridViewColumn In table.Columns()
            ' --- для каждой колонки таб.данных определяем необходимость копирования их в буфер обмена
            Select Case col.[GetType].ToString()
                ' The match is on the exact type name, so a subclass of any of these columns is
                ' not copied.
                Case "System.Windows.Forms.DataGridViewCheckBoxColumn", "System.Windows.Forms.DataGridViewComboBoxColumn", "System.Windows.Forms.DataGridViewLinkColumn", "System.Windows.Forms.DataGridViewTextBoxColumn"
                    columns.Add(col.Index)
            End Select
        Next
        For i As Integer = table.SelectedRows.Count - 1 To 0 Step -1
            ' --- цикл по всем строкам в документе с конца
            Dim row As DataGridViewRow = table.SelectedRows(i)
            If row.IsNewRow Then
                Continue For
            End If
            ' All but the last copyable column get a trailing tab; the last one ends the line
            ' instead.
            For column As Integer = 0 To columns.Count - 2
                result.Append(row.Cells(columns(column)).Value)
                result.Append(Separator)
            Next
            result.Append(row.Cells(columns(columns.Count - 1)).Value)
            result.AppendLine()
        Next
        Return result.ToString()
    End Function

    Private Sub MenuItemHelpContents_Click(sender As Object, e As EventArgs) Handles MenuItemHelpContents.Click
        ' Help menu, help button and F1 all open the same topic ID.
        AppHelp.ShowHelp(Nothing, HelpNavigator.TopicId, "1201")
    End Sub

    Private Sub Form_HelpButtonClicked(ByVal sender As Object, ByVal e As CancelEventArgs) Handles Me.HelpButtonClicked
        AppHelp.ShowHelp(Nothing, HelpNavigator.TopicId, "1201")
        ' Cancelling stops the form's default help-button behaviour after the topic is shown.
        e.Cancel = True
    End Sub

    Private Sub Form_HelpRequested(ByVal sender As Object, ByVal hlpevent As HelpEventArgs) Handles Me.HelpRequested
        AppHelp.ShowHelp(Nothing, HelpNavigator.TopicId, "1201")
        ' Marking the event handled keeps the request from passing to parent controls.
        hlpevent.Handled = True
    End Sub

    ''' <summary>
    ''' Each language item stores a full culture name in the registry and reloads help, strings and
    ''' menu checks for it.
    ''' </summary>
    Private Sub MenuItemLanguageEnglish_Click(sender As Object, e As EventArgs) Handles MenuItemLanguageEnglish.Click
        DisplayLanguage = "en-US"
        LoadLanguage()
    End Sub

    Private Sub MenuItemLanguageFrench_Click(sender As Object, e As EventArgs) Handles MenuItemLanguageFrench.Click
        DisplayLanguage = "fr-FR"
        LoadLanguage()
    End Sub

    Private Sub MenuItemLanguageItalian_Click(sender As Object, e As EventArgs) Handles MenuItemLanguageItalian.Click
        DisplayLanguage = "it-IT"
        LoadLanguage()
    End Sub

    Private Sub MenuItemLanguageRussian_Click(sender As Object, e As EventArgs) Handles MenuItemLanguageRussian.Click
        DisplayLanguage = "ru-RU"
        LoadLanguage()
    End Sub
End Class
