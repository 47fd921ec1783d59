''' <summary>
''' The settings editor's jobs on its own code; the forms need a display (Xvfb).
''' </summary>
<Collection("evroRo")>
Public Class EvroRoTests
    ''' <summary>
    ''' Registry key under the current user that holds DisplayLanguage; both RestoreDisplayLanguage
    ''' and the culture test open it writable by this name.
    ''' </summary>
    Private Const KeyName As String = "Software\Galtario\evroRo\3.0"

    ''' <summary>
    ''' The forms keep their settings in a LocalApplicationData of the test run's own.
    ''' </summary>
    Shared Sub New()
        ' Runs once, before any test makes a form, so every saved form state lands in a fresh
        ' random folder. On Linux, .NET resolves LocalApplicationData from XDG_DATA_HOME, so one
        ' run's stored sizes never reach the next.
        Environment.SetEnvironmentVariable("XDG_DATA_HOME", NewFolder())
    End Sub

    ''' <summary>
    ''' Puts the user's DisplayLanguage back, or deletes the value when the user had none.
    ''' </summary>
    Private Shared Sub RestoreDisplayLanguage(saved As String)
        If saved IsNot Nothing Then
            FormManager.DisplayLanguage = saved
        Else
            ' The False argument below lets the delete pass quietly when the value is already
            ' gone.
            Using key = Registry.CurrentUser.OpenSubKey(KeyName, True)
                key.DeleteValue("DisplayLanguage", False)
            End Using
        End If
    End Sub

    Private Shared Function NewFolder() As String
        ' A random name gives each call a new, empty folder, so no two tests share a file.
        Dim folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    <Fact>
    Public Sub SettingsFileRoundTrip()
        Dim fileName As String = Path.Combine(NewFolder(), "Quotes.dll.config")
        File.WriteAllText(fileName, "<?xml version=""1.0"" encoding=""utf-8""?><configuration><appSettings><add key=""RefreshInterval"" value=""0:30:00"" /><add key=""DataSource"" value=""x"" /></appSettings></configuration>")
        Using form As New FormManager
            Dim table As New DataTable
            FormManager.InitializeTable(table)
            form.OpenConfigurationFile(fileName, table)
            Dim row As DataRow = table.Rows(0)
            ' The row's Name is taken from the file name: "Quotes.dll.config" gives "Quotes".
            Assert.Equal("Quotes", row("Name"))
            ' The value written as 0:30:00 comes back normalized to 00:30:00.
            Assert.Equal("00:30:00", row("RefreshInterval").ToString)
            ' NextRequestDelay is not in the file, so the row holds 1000 for it.
            Assert.Equal(1000, CInt(row("NextRequestDelay")))
            ' A string is assigned, and the row takes it as 750.
            row("NextRequestDelay") = "750"
            form.SaveConfigurationFile(fileName, table)
        End Using

        ' Reads the saved appSettings as key to value; ToDictionary throws on a repeated key, so
        ' this also checks that each key is written once.
        Dim settings = XDocument.Load(fileName).Root.Element("appSettings").Elements("add").ToDictionary(Function(e) e.Attribute("key").Value, Function(e) e.Attribute("value").Value)
        Assert.Equal("750", settings("NextRequestDelay"))
        ' LoadOnSunday was never in the file, yet it is saved with "1".
        Assert.Equal("1", settings("LoadOnSunday"))
        ' DataSource's value is written back as read.
        Assert.Equal("x", settings("DataSource"))
        ' AuthProvider is left out, so not every known key is written.
        Assert.False(settings.ContainsKey("AuthProvider"))
    End Sub

    <Fact>
    Public Sub LoadOnChoiceOfAFileOpenedAtLoadIsSaved()
        Dim fileName As String = Path.Combine(NewFolder(), "Quotes.dll.config")
        File.WriteAllText(fileName, "<?xml version=""1.0"" encoding=""utf-8""?><configuration><appSettings><add key=""LoadOnSaturday"" value=""1"" /></appSettings></configuration>")
        Dim saved As String = FormManager.DisplayLanguage
        Try
            Using form As New FormManager
                ' The file is opened where Load opens the command line's files, before the grid is bound.
                AddHandler form.LoadOnValues.ListChanged, Sub(sender, e)
                                                              ' Count = 3 is reached when the three choices
                                                              ' checked below have been added to the list.
                                                              If form.LoadOnValues.Count = 3 Then form.OpenConfigurationFile(fileName, form.Configurations)
                                                          End Sub
                form.Show()
                Dim grid As DataGridView = form.TableConnections
                ' Row 0 is the file's only row.
                grid.CurrentCell = grid(form.ColumnLoadOnSaturday.Index, 0)
                grid.BeginEdit(True)
                Dim comboBox As ComboBox = DirectCast(grid.EditingControl, ComboBox)
                ' Index 2 of this list is "No", which the pick below relies on.
                Assert.Equal({"Yes", "Once", "No"}, comboBox.Items.Cast(Of Object).Select(Function(item) comboBox.GetItemText(item)))
                ' The edit menu leaves a list's editing control alone.
                For Each item In {form.MenuItemEditCut, form.MenuItemEditCopy, form.MenuItemEditPaste, form.MenuItemSelectAll}
                    item.PerformClick()
                Next

                ' "No" is picked as the mouse picks it, then the cell is edited again and left as it is.
                comboBox.SelectedIndex = 2
                ' Setting SelectedIndex in code does not raise SelectionChangeCommitted, so the
                ' protected OnSelectionChangeCommitted is invoked through reflection to commit the
                ' pick as a user's would.
                GetType(ComboBox).GetMethod("OnSelectionChangeCommitted", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(comboBox, {EventArgs.Empty})
                ' The cell is put in edit mode again, so the save happens while an edit is open.
                grid.BeginEdit(True)
                form.MenuItemFileSave.PerformClick()
                ' Saving has ended the open edit.
                Assert.Null(grid.EditingControl)
                grid.CurrentCell = grid(form.ColumnName.Index, 0)
            End Using
        Finally
            ' DisplayLanguage is put back even when an assertion fails.
            RestoreDisplayLanguage(saved)
        End Try
        ' Picking index 2, "No", is saved as value 2, replacing the file's 1.
        Assert.Contains("<add key=""LoadOnSaturday"" value=""2"" />", File.ReadAllText(fileName))
    End Sub

    <Fact>
    Public Sub ClipboardTextOfRows()
        Dim columnCount As Integer = 0
        ' The blank line between rows is dropped, giving two rows, and columnCount is the widest
        ' row's count, 2.
        Dim rows = FormManager.ParseClipboardText("a" & vbTab & "b" & vbCrLf & vbCrLf & "c", columnCount)
        Assert.Equal(2, columnCount)
        Assert.Equal({"a", "b"}, rows(0))
        Assert.Equal({"c"}, rows(1))

        Using grid As New DataGridView With {.SelectionMode = DataGridViewSelectionMode.FullRowSelect, .AllowUserToAddRows = False}
            grid.Columns.Add(New DataGridViewTextBoxColumn)
            grid.Columns.Add(New DataGridViewButtonColumn)
            grid.Columns.Add(New DataGridViewTextBoxColumn)
            grid.Rows.Add("x", "button", "y")
            grid.Rows(0).Selected = True
            ' The button column's cell is left out, so only x and y are joined by a tab, and the
            ' row ends with a newline.
            Assert.Equal("x" & vbTab & "y" & Environment.NewLine, FormManager.GetTextForClipboard(grid))
        End Using
    End Sub

    <Fact>
    Public Sub AppCultureTakesTheRegistryThenAppCulture()
        Dim saved As String = FormManager.DisplayLanguage
        Try
            FormManager.DisplayLanguage = "it-IT"
            Assert.Equal("it-IT", FormManager.GetAppCulture().Name)
            Using key = Registry.CurrentUser.OpenSubKey(KeyName, True)
                ' Without the False argument this delete throws if the value is missing, which
                ' confirms the line above wrote it to this key.
                key.DeleteValue("DisplayLanguage")
            End Using
            ' With the registry value gone, the culture comes from the other source, here ru-RU.
            Assert.Equal("ru-RU", FormManager.GetAppCulture().Name)
            Assert.Equal("ru-RU", FormManager.DisplayLanguage)
        Finally
            RestoreDisplayLanguage(saved)
        End Try
    End Sub

    <Fact>
    Public Sub LanguageFileAppliesToAForm()
        Dim folder As String = NewFolder()
        ' The "; " line is ignored. A value is split at its first "=", so "O=K" keeps its second
        ' sign, and the literal \r\n becomes a line break. "String." keys are read back through
        ' GetString.
        File.WriteAllLines(Path.Combine(folder, "evroRo-it.txt"), {
            "; FormAbout.ButtonOK.Text=commented out",
            "FormAbout.ButtonOK.Text=O=K",
            "FormAbout.FormAbout.Text=Informazioni\r\nsu evroRo",
            "FormManager.ToolStripStatusLabel1.Text=File aperto",
            "String.Hello=Ciao"})
        ' The folder is set before Load, so the language file is looked for there.
        LocalizationManager.Path = folder
        Using form As New FormAbout
            ' it-IT picks evroRo-it.txt, the prefix joined with the language's two letters.
            LocalizationManager.Load("evroRo-", CultureInfo.GetCultureInfo("it-IT"))
            LocalizationManager.Load(form)
            Assert.Equal("O=K", form.ButtonOK.Text)
            Assert.Equal("Informazioni" & vbCrLf & "su evroRo", form.Text)
            Assert.Equal("Ciao", LocalizationManager.GetString("Hello"))
            ' The status strip's labels too.
            Using manager As New FormManager
                ' The strings loaded once apply to a second form as well.
                LocalizationManager.Load(manager)
                Assert.Equal("File aperto", manager.ToolStripStatusLabel1.Text)
            End Using

            ' A language without a file gives the captions back.
            LocalizationManager.Load("evroRo-", CultureInfo.GetCultureInfo("de-DE"))
            LocalizationManager.Load(form)
            ' de-DE has no file, so the button shows its designer caption "&OK" again.
            Assert.Equal("&OK", form.ButtonOK.Text)
        End Using
    End Sub

    <Fact>
    Public Sub FormSettingsKeepAFormsSize()
        Dim size As Drawing.Size
        ' As the forms do: the state is loaded on Load and saved on closing.
        Using form As New FormAbout
            ' Loaded before the size is set, as on Load, so the later save is not overwritten.
            FormSettings.LoadFormState(form)
            form.Size = New Drawing.Size(420, 310)
            size = form.Size
            FormSettings.SaveFormState(form)
        End Using
        Using form As New FormAbout
            ' A new instance gets the size stored by the first one.
            FormSettings.LoadFormState(form)
            Assert.Equal(size, form.Size)
            ' A single property is kept as well.
            FormSettings.LoadFormProperty(form, "Note", GetType(String), "")
            FormSettings.SaveFormProperty(form, "Note", GetType(String), "kept")
            Assert.Equal("kept", FormSettings.LoadFormProperty(form, "Note", GetType(String), ""))
        End Using
    End Sub
End Class
