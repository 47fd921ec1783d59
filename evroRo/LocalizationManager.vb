Imports System.IO
Imports System.Text
Imports System.Globalization

''' <summary>
''' Manages the translation of forms, ribbons and strings by language files.
''' </summary>
Public NotInheritable Class LocalizationManager

    ''' <summary>
    ''' Holds the captions captured before translation and the strings registered by AddString.
    ''' Entries are only added, never replaced or removed, so it keeps the first value seen for each
    ''' key.
    ''' </summary>
    Private Shared dicDefault As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Holds the entries of the current language file plus the keys collected by the Save methods;
    ''' Load clears it. Both dictionaries compare keys case-insensitively.
    ''' </summary>
    Private Shared dicLoaded As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' Set by Load; Save names its output file after this culture.
    ''' </summary>
    Public Shared Property CultureInfo As CultureInfo = New CultureInfo("EN-US")
    ''' <summary>
    ''' Gets or sets the path where language files are stored.
    ''' </summary>
    Public Shared Property Path As String = Application.StartupPath

    ''' <summary>
    ''' The class has only shared members and is not instantiated.
    ''' </summary>
    Private Sub New()
    End Sub

#Region " Helper methods "

    ''' <summary>
    ''' Gets the CultureInfo by its specific name.
    ''' </summary>
    Public Shared Function GetCultureInfoByName(name As String, defaultCultureInfo As CultureInfo) As CultureInfo
        Try
            If Not String.IsNullOrEmpty(name) Then
                Return New CultureInfo(name)
            End If
        Catch e As CultureNotFoundException
        Catch e As ArgumentNullException
        End Try

        ' An empty or unknown name falls back to defaultCultureInfo, or to en-US when that is
        ' Nothing.
        Return If(defaultCultureInfo IsNot Nothing, defaultCultureInfo, New CultureInfo("en-US"))
    End Function

    ''' <summary>
    ''' Scans the specified path and creates a list of all available cultures without installing the required language interfaces.
    ''' </summary>
    ''' <param name="prefix">The prefix for the language files.</param>
    ''' <returns>A list of all available cultures without installing the required language interfaces.</returns>
    Public Shared Function AvailableInterfaceCultures(prefix As String) As IList(Of CultureInfo)
        Dim list As New List(Of CultureInfo)
        Dim langFiles As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        Dim folder As New DirectoryInfo(LocalizationManager.Path)
        ' Only the file names are collected here; the files are not opened.
        For Each fileInfo As FileInfo In folder.GetFiles(prefix & "*.txt")
            langFiles.Add(fileInfo.Name)
        Next

        For Each culture As CultureInfo In CultureInfo.GetCultures(CultureTypes.NeutralCultures)
            ' Only neutral cultures are tested, so a file named only with a specific culture, such
            ' as app_it-IT.txt, does not list Italian. English is always listed, with or without a
            ' file.
            If (langFiles.Contains(prefix & culture.Name & ".txt") OrElse _
             langFiles.Contains(prefix & culture.TwoLetterISOLanguageName & ".txt") OrElse _
             culture.TwoLetterISOLanguageName = "en") AndAlso Not list.Contains(culture) Then
                list.Add(culture)
            End If
        Next

        Return list
    End Function

    ''' <summary>
    ''' Creates a list of the cultures of the installed input languages.
    ''' </summary>
    ''' <returns>A list of the cultures of the installed input languages.</returns>
    Public Shared Function InstalledCultures() As IList(Of CultureInfo)
        Dim list As New List(Of CultureInfo)
        For Each lang As InputLanguage In InputLanguage.InstalledInputLanguages
            ' Several input languages can share one culture, so duplicates are dropped.
            If Not list.Contains(lang.Culture) Then
                list.Add(lang.Culture)
            End If
        Next
        Return list
    End Function

#End Region

#Region " Load & Save Language "

    ''' <summary>
    ''' Loads the language file from the specified path.
    ''' </summary>
    ''' <param name="prefix">The prefix for the language files.</param>
    Public Shared Sub Load(prefix As String, cultureInfo As CultureInfo)
        ' The culture is stored even when no file is found, so Save later writes under this
        ' culture's two-letter name.
        _CultureInfo = cultureInfo

        ' Cleared before the file lookup, so a culture without a file leaves no entries and every
        ' control falls back to dicDefault on its next load.
        dicLoaded.Clear()

        Dim fullPath As String
        ' The specific name wins over the two-letter name: with prefix "app_" and culture it-IT,
        ' "app_it-IT.txt" is tried before "app_it.txt".
        If File.Exists(LocalizationManager.Path & "\" & prefix & _CultureInfo.Name & ".txt") Then
            'eventualmente con la sigla come evroRo_it_IT
            fullPath = LocalizationManager.Path & "\" & prefix & _CultureInfo.Name & ".txt"
        ElseIf File.Exists(LocalizationManager.Path & "\" & prefix & _CultureInfo.TwoLetterISOLanguageName & ".txt") Then
            'eventualmente con la sigla come evroRo_it
            fullPath = LocalizationManager.Path & "\" & prefix & _CultureInfo.TwoLetterISOLanguageName & ".txt"
        Else
            Return
        End If

        Dim split As Char() = New Char() {"="c}
        Dim parts As String() = Nothing

        ' A read error stops loading without a message; entries read up to that point stay in
        ' dicLoaded.
        Try
            Using reader As StreamReader = New StreamReader(fullPath, Encoding.UTF8, True)
                Do While reader.Peek >= 0
                    ' Splitting into at most two parts keeps any further "=" in the value:
                    ' "Form1.btnOk.Text=A=B" gives key "Form1.btnOk.Text" and value "A=B".
                    parts = reader.ReadLine.Split(split, 2)
                    ' Lines starting with ";" are comments and lines without "=" are ignored.
                    ' Spaces around "=" are not trimmed and become part of the key or value. A
                    ' later line with the same key replaces an earlier one.
                    If parts.Length > 1 And Not parts(0).StartsWith(";", StringComparison.Ordinal) Then
                        ' Line breaks are stored in the file as the two characters \r\n and turned
                        ' back into a real line break here.
                        dicLoaded.Item(parts(0)) = parts(1).Replace("\r\n", ControlChars.CrLf)
                    End If
                Loop
            End Using
        Catch e As IOException
        End Try
    End Sub

    ''' <summary>
    ''' Applies the changes and prepare the changes to the file.
    ''' </summary>
    Public Shared Sub Save()

        Dim lines As New List(Of String)
        For Each entry As KeyValuePair(Of String, String) In dicLoaded
            If Not String.IsNullOrEmpty(entry.Value) Then
                ' CrLf is replaced before single Cr and Lf, otherwise one CrLf would become two
                ' escaped breaks. Empty values are skipped, so a key with an empty translation is
                ' not written.
                lines.Add(String.Format(CultureInfo.InvariantCulture, "{0}={1}", entry.Key, entry.Value.Replace(ControlChars.CrLf, "\r\n").Replace(ControlChars.Cr, "\r\n").Replace(ControlChars.Lf, "\r\n")))
            End If
        Next

        'aggiunge tutte le chiavi che nel frattempo hanno aggiunto e che erano gia diventate di default
        For Each entry As KeyValuePair(Of String, String) In dicDefault
            ' Keys that only have a captured or registered default are written too, so the output
            ' lists every known key even when the loaded file lacked it.
            If Not dicLoaded.ContainsKey(entry.Key) Then
                If Not String.IsNullOrEmpty(entry.Value) Then
                    lines.Add(String.Format(CultureInfo.InvariantCulture, "{0}={1}", entry.Key, entry.Value.Replace(ControlChars.CrLf, "\r\n").Replace(ControlChars.Cr, "\r\n").Replace(ControlChars.Lf, "\r\n")))
                End If
            End If
        Next

        ' Keys start with the form or ribbon name, so sorting groups the entries of each form
        ' together.
        lines.Sort()

        ' The output name carries neither the prefix nor the specific culture name, for example
        ' "it_new.txt", so it never overwrites the file Load read, and Load does not find it under
        ' this name.
        Dim fullPath As String = LocalizationManager.Path & "\" & CultureInfo.TwoLetterISOLanguageName & "_new.txt"

        Try
            File.WriteAllLines(fullPath, lines, Encoding.UTF8)
        Catch ex As IOException
            ' Registers the message only if its key is not yet known; the box below shows the
            ' exception text.
            AddString("SaveLanguageFileError", "It is an error due the saving of the language file\r\n{0}")
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "SaveLanguageFile")
        End Try
    End Sub

#End Region

#Region " Language form "

    Private Delegate Sub ApplyFormFunc(formName As String, control As Object, propertyName As String)

    Private Shared Sub ApplyForm(formName As String, control As Object, func As ApplyFormFunc)

        ' Text
        Select Case control.GetType.ToString
            ' Types are matched by exact full name, so a subclass of a listed control falls to
            ' Case Else and gets a message box instead of translation.
            Case "System.Windows.Forms.Button", _
                 "System.Windows.Forms.CheckBox", _
                 "System.Windows.Forms.RadioButton", _
                 "System.Windows.Forms.Label", _
                 "System.Windows.Forms.GroupBox", _
                 "System.Windows.Forms.TabPage", _
                 "System.Windows.Forms.LinkLabel", _
                 "System.Windows.Forms.ToolStripMenuItem", _
                 "System.Windows.Forms.ToolStripButton", _
                 "System.Windows.Forms.ToolStripStatusLabel"

                For Each propertyName In {"Text"}
                    func(formName, control, propertyName)
                Next

            Case "System.Windows.Forms.ListView"

                Dim listView As ListView = control
                For Each column As Object In listView.Columns
                    ApplyForm(formName, column, func)
                Next
                ' Returning here skips the second Select, so only the columns are visited, not
                ' child controls.
                Return

            Case "System.Windows.Forms.ColumnHeader"

                For Each propertyName In {"Text"}
                    func(formName, control, propertyName)
                Next
                Return

            Case "System.Windows.Forms.DataGridView"

                Dim grid As DataGridView = control
                For Each column As Object In grid.Columns
                    ApplyForm(formName, column, func)
                Next
                Return

            Case "System.Windows.Forms.DataGridViewButtonColumn", _
                 "System.Windows.Forms.DataGridViewCheckBoxColumn", _
                 "System.Windows.Forms.DataGridViewComboBoxColumn", _
                 "System.Windows.Forms.DataGridViewImageColumn", _
                 "System.Windows.Forms.DataGridViewLinkColumn", _
                 "System.Windows.Forms.DataGridViewTextBoxColumn", _
                 "SaveToDB.Forms.DataGridViewComboBoxColumnEdit", _
                 "Galtario.Core.DataGridViewAutoFilterTextBoxColumn"

                For Each propertyName In {"HeaderText"}
                    func(formName, control, propertyName)
                Next
                Return

            Case "System.Windows.Forms.Panel", _
                 "System.Windows.Forms.FlowLayoutPanel", _
                 "System.Windows.Forms.TextBox", _
                 "Galtario.Core.TextBoxEx", "Galtario.Core.TextBoxSizable", _
                 "System.Windows.Forms.MaskedTextBox", _
                 "System.Windows.Forms.ComboBox", _
                 "System.Windows.Forms.ListBox", _
                 "System.Windows.Forms.MonthCalendar", _
                 "System.Windows.Forms.TabControl", _
                 "System.Windows.Forms.SplitContainer", _
                 "System.Windows.Forms.SplitterPanel", _
                 "System.Windows.Forms.VScrollBar", _
                 "System.Windows.Forms.HScrollBar", _
                 "System.Windows.Forms.TableLayoutPanel", _
                 "System.Windows.Forms.PictureBox", _
                 "SaveToDB.PictureBoxEx", _
                 "System.Windows.Forms.TrackBar", _
                 "System.Windows.Forms.WebBrowser", _
                 "System.Windows.Forms.MenuStrip", _
                 "System.Windows.Forms.ToolStrip", _
                 "Galtario.Core.ToolStripEx", _
                 "RealTimeToDB.ToolStripEx", _
                 "System.Windows.Forms.ToolStripContainer", _
                 "System.Windows.Forms.ToolStripContentPanel", _
                 "System.Windows.Forms.ToolStripComboBox", _
                 "System.Windows.Forms.ToolStripPanel", _
                 "System.Windows.Forms.ToolStripSeparator", _
                 "System.Windows.Forms.StatusStrip", _
                 "Microsoft.VisualBasic.PowerPacks.ShapeContainer"
                ' do nothing

            Case Else

                ' Only a form whose direct base type is Form matches; a form derived from another
                ' form class ends up in the message box branch.
                If control.GetType.BaseType.ToString = "System.Windows.Forms.Form" Then
                    For Each propertyName In {"Text"}
                        func(formName, control, propertyName)
                    Next
                ElseIf TypeOf control Is UserControl Then
                    For Each propertyName In {"Text"}
                        func(formName, control, propertyName)
                    Next
                Else
                    Try
                        ' Reports a control type this method does not handle; the Catch covers
                        ' objects without a Name member, which late binding rejects.
                        MsgBox(formName & " " & control.Name & " " & control.GetType.ToString, MsgBoxStyle.Exclamation)
                    Catch ex As Exception
                        MsgBox(formName & " " & control.GetType.ToString, MsgBoxStyle.Exclamation) ' name does not exist
                    End Try
                End If

        End Select

        ' Menu/Items
        Select Case control.GetType.ToString
            Case "System.Windows.Forms.MenuStrip", _
                 "System.Windows.Forms.ToolStrip", _
                 "System.Windows.Forms.StatusStrip"
                ' Tool strips keep their entries in Items, not Controls, so they are walked here.
                For Each itm In control.Items
                    ApplyForm(formName, itm, func)
                Next

            Case "System.Windows.Forms.ToolStripMenuItem"
                For Each itm In control.DropDownItems
                    ApplyForm(formName, itm, func)
                Next

            Case "System.Windows.Forms.ToolStripButton", _
                 "System.Windows.Forms.ToolStripStatusLabel", _
                 "System.Windows.Forms.ToolStripSeparator", _
                 "System.Windows.Forms.ToolStripComboBox"
                ' do nothing

            Case Else
                ' Every type reaching this branch must expose a Controls collection; types without
                ' one need their own case above.
                For Each itm In control.Controls
                    ApplyForm(formName, itm, func)
                Next
        End Select
    End Sub

    ''' <summary>
    ''' Changes the language.
    ''' </summary>
    ''' <param name="formName">The form name that is included in the string definition.</param>
    ''' <param name="control">The form or tool strip item that should be changed.</param>
    ''' <param name="propertyName">The property name of the string of the control.</param>
    Private Shared Sub ApplyFormLoad(formName As String, control As Object, propertyName As String)
        ' Name and the property are read by late binding, so control may be any type that has a
        ' Name member and the given property.
        Dim name As String = control.Name

        If name.Contains("Copyright") Then
            Return
        End If

        Dim fullName As String = formName & "." & name & "." & propertyName
        Dim value As String = Nothing

        'my extension only methods. Keep Name cannot be used with methods
        If String.IsNullOrEmpty(name) Then
            Select Case control.GetType.ToString
                Case "System.Windows.Forms.ColumnHeader"
                    ' A column header without a name is keyed by its first text, kept in its Tag so
                    ' that a translation keeps the key: a header "Price" on Form1 gives
                    ' "Form1.ColumnHeaderPrice.Text".
                    If control.Tag Is Nothing Then control.Tag = control.Text
                    fullName = formName & ".ColumnHeader" & control.Tag & "." & propertyName
            End Select
        End If

        'carica la nuova lingua
        If dicLoaded.TryGetValue(fullName, value) Then

            'salva la lingua default, se non esiste
            If Not dicDefault.ContainsKey(fullName) Then
                ' The original caption is captured only the first time a key is translated, before
                ' it is overwritten, so dicDefault keeps the text the control had before any
                ' language file touched it.
                Dim originalValue = CallByName(control, propertyName, CallType.Get)
                dicDefault.Item(fullName) = originalValue.ToString
            End If

            CallByName(control, propertyName, CallType.Let, value)
        ElseIf dicDefault.TryGetValue(fullName, value) Then 'se non esiste la lingua nuova recupera quella di default
            ' A key missing from the current file restores that captured caption, so switching to
            ' a language without the key undoes the earlier translation instead of keeping it.
            CallByName(control, propertyName, CallType.Let, value)
        End If
    End Sub

    ''' <summary>
    ''' Prepare the changes to the file.
    ''' </summary>
    Private Shared Sub ApplyFormSave(formName As String, control As Object, propertyName As String)
        Dim name As String = control.Name

        If name.Contains("Copyright") Then
            Return
        End If

        Dim fullName As String = formName & "." & name & "." & propertyName

        'my extension only methods. keepname cannot be used with methods
        If String.IsNullOrEmpty(name) Then
            Select Case control.GetType.ToString
                Case "System.Windows.Forms.ColumnHeader"
                    If control.Tag Is Nothing Then control.Tag = control.Text
                    fullName = formName & ".ColumnHeader" & control.Tag & "." & propertyName
            End Select
        End If

        If Not dicLoaded.ContainsKey(fullName) Then
            Dim value = CallByName(control, propertyName, CallType.Get)

            ' Only missing keys are taken, so translations loaded from a file are kept and only
            ' new captions are added, with line breaks escaped for the file format.
            dicLoaded(fullName) = value.ToString.Replace(ControlChars.CrLf, "\r\n")
        End If
    End Sub

    ''' <summary>
    ''' Changes the value of the selected items form.
    ''' </summary>
    ''' <param name="form">The form that should be changed.</param>
    Public Shared Sub Load(form As Form)

        If form Is Nothing Then
            Return
        End If

        ' Covers the form's own Text and, through the Case Else branch of the second Select, its
        ' nested controls.
        ApplyForm(form.Name, form, AddressOf ApplyFormLoad)

        For Each itm In form.Controls
            ApplyForm(form.Name, itm, AddressOf ApplyFormLoad)
        Next
    End Sub

    ''' <summary>
    ''' Prepare the changed information.
    ''' </summary>
    Public Shared Sub Save(form As Form)
        If form Is Nothing Then
            Return
        End If

        ApplyForm(form.Name, form, AddressOf ApplyFormSave)

        For Each itm In form.Controls
            ApplyForm(form.Name, itm, AddressOf ApplyFormSave)
        Next
    End Sub

#End Region

#Region " Language ribbon "

    Private Delegate Sub ApplyRibbonFunc(ribbonName As String, control As Object, name As String, propertyName As String)

    Private Shared Sub ApplyRibbon(ribbonName As String, control As Object, func As ApplyRibbonFunc)

        ' Matched by exact runtime type name; any other type produces a message box.
        Select Case control.GetType.ToString
            Case "Microsoft.Office.Tools.Ribbon.RibbonButtonImpl",
                "Microsoft.Office.Tools.Ribbon.RibbonCheckBoxImpl",
                "Microsoft.Office.Tools.Ribbon.RibbonComboBoxImpl",
                "Microsoft.Office.Tools.Ribbon.RibbonDropDownImpl",
                "Microsoft.Office.Tools.Ribbon.RibbonEditBoxImpl",
                "Microsoft.Office.Tools.Ribbon.RibbonGalleryImpl",
                "Microsoft.Office.Tools.Ribbon.RibbonMenuImpl",
                "Microsoft.Office.Tools.Ribbon.RibbonSplitButtonImpl",
                "Microsoft.Office.Tools.Ribbon.RibbonToggleButtonImpl"

                ' Ribbon keys have the form "RibbonName.ControlName.Property", one each for Label,
                ' ScreenTip and SuperTip.
                For Each propertyName In {"Label", "ScreenTip", "SuperTip"}
                    func(ribbonName, control, control.Name, propertyName)
                Next

            Case "Microsoft.Office.Tools.Ribbon.RibbonLabelImpl", _
                 "Microsoft.Office.Tools.Ribbon.RibbonTabImpl", _
                 "Microsoft.Office.Tools.Ribbon.RibbonGroupImpl"

                For Each propertyName In {"Label"}
                    func(ribbonName, control, control.Name, propertyName)
                Next

            Case "Microsoft.Office.Tools.Ribbon.RibbonDropDownItemImpl"

                For Each propertyName In {"Label", "ScreenTip", "SuperTip"}
                    ' Drop-down items are keyed by parent name and Tag, e.g.
                    ' "Ribbon1.cboMode.fast.Label" for an item tagged "fast" in cboMode, so each
                    ' item needs a distinct Tag within its parent.
                    func(ribbonName, control, control.Parent.Name & "." & control.Tag, propertyName)
                Next

            Case "Microsoft.Office.Tools.Ribbon.RibbonButtonGroupImpl", _
                 "Microsoft.Office.Tools.Ribbon.RibbonSeparatorImpl"
                'do nothing

            Case Else
                MsgBox(ribbonName & " " & control.Name & " " & control.GetType.ToString, MsgBoxStyle.Exclamation)
        End Select
    End Sub

    ''' <summary>
    ''' Changes the language of the selected ribbon.
    ''' </summary>
    Private Shared Sub ApplyRibbonLoad(ribbonName As String, control As Object, name As String, propertyName As String)
        If name.Contains("Copyright") Then
            Return
        End If

        Dim fullName As String = ribbonName & "." & name & "." & propertyName
        Dim value As String = Nothing

        'carica la nuova lingua
        If dicLoaded.TryGetValue(fullName, value) Then

            'salva la lingua default, se non esiste
            If Not dicDefault.ContainsKey(fullName) Then
                Dim originalValue = CallByName(control, propertyName, CallType.Get)
                dicDefault.Item(fullName) = originalValue.ToString
            End If

            CallByName(control, propertyName, CallType.Let, value)
        ElseIf dicDefault.TryGetValue(fullName, value) Then 'se non esiste la lingua nuova recupera quella di default
            CallByName(control, propertyName, CallType.Let, value)
        End If
    End Sub

    ''' <summary>
    ''' Prepares the changes to the ribbon.
    ''' </summary>
    Private Shared Sub ApplyRibbonSave(ribbonName As String, control As Object, name As String, propertyName As String)
        If name.Contains("Copyright") Then
            Return
        End If

        Dim fullName As String = ribbonName & "." & name & "." & propertyName

        If Not dicLoaded.ContainsKey(fullName) Then
            Dim value = CallByName(control, propertyName, CallType.Get)

            dicLoaded(fullName) = value.ToString
        End If
    End Sub

    ''' <summary>
    ''' Changes the language of the specified ribbon.
    ''' </summary>
    Public Shared Sub LoadRibbon(ribbon As Object)
        ' The walk covers tabs, groups, their items, button group items and gallery buttons and
        ' items; items nested deeper, such as those inside a menu, are not visited.
        For Each ribbonTab In ribbon.Tabs
            ApplyRibbon(ribbon.Name, ribbonTab, AddressOf ApplyRibbonLoad)

            For Each pgr In ribbonTab.Groups
                ApplyRibbon(ribbon.Name, pgr, AddressOf ApplyRibbonLoad)

                For Each itm In pgr.Items
                    ApplyRibbon(ribbon.Name, itm, AddressOf ApplyRibbonLoad)

                    If itm.GetType.ToString = "Microsoft.Office.Tools.Ribbon.RibbonButtonGroupImpl" Then
                        For Each sitm In itm.Items
                            ApplyRibbon(ribbon.Name, sitm, AddressOf ApplyRibbonLoad)
                        Next
                    End If

                    If itm.GetType.ToString = "Microsoft.Office.Tools.Ribbon.RibbonGalleryImpl" Then
                        For Each sitm In itm.Buttons
                            ApplyRibbon(ribbon.Name, sitm, AddressOf ApplyRibbonLoad)
                        Next

                        For Each sitm In itm.Items
                            ApplyRibbon(ribbon.Name, sitm, AddressOf ApplyRibbonLoad)
                        Next
                    End If
                Next
            Next
        Next
    End Sub

    ''' <summary>
    ''' Prepares the strings of the specified ribbon for saving.
    ''' </summary>
    Public Shared Sub SaveRibbon(ribbon As Object)
        For Each ribbonTab In ribbon.Tabs
            ApplyRibbon(ribbon.Name, ribbonTab, AddressOf ApplyRibbonSave)

            For Each pgr In ribbonTab.Groups
                ApplyRibbon(ribbon.Name, pgr, AddressOf ApplyRibbonSave)

                For Each itm In pgr.Items
                    ApplyRibbon(ribbon.Name, itm, AddressOf ApplyRibbonSave)

                    If itm.GetType.ToString = "Microsoft.Office.Tools.Ribbon.RibbonButtonGroupImpl" Then
                        For Each sitm In itm.Items
                            ApplyRibbon(ribbon.Name, sitm, AddressOf ApplyRibbonSave)
                        Next
                    End If

                    If itm.GetType.ToString = "Microsoft.Office.Tools.Ribbon.RibbonGalleryImpl" Then
                        For Each sitm In itm.Buttons
                            ApplyRibbon(ribbon.Name, sitm, AddressOf ApplyRibbonSave)
                        Next

                        For Each sitm In itm.Items
                            ApplyRibbon(ribbon.Name, sitm, AddressOf ApplyRibbonSave)
                        Next
                    End If
                Next
            Next
        Next
    End Sub

    ''' <summary>
    ''' Gets the translated value of the specified name.
    ''' </summary>
    ''' <param name="name">The full name of the value.</param>
    ''' <returns>The value, or Nothing, if no value is found.</returns>
    Friend Shared Function GetValue(name As String) As Object
        Dim val As String = Nothing

        If dicLoaded.TryGetValue(name, val) Then

        ElseIf dicDefault.TryGetValue(name, val) Then

        Else
            Return Nothing
        End If

        ' Prepares the value for a ribbon XML attribute: the escaped line break becomes a
        ' character reference and double quotes become single quotes. Returning Nothing lets
        ' callers tell a missing key from an empty value.
        Return val.Replace("\r\n", "&#13;").Replace("""", "'")
    End Function

    ''' <summary>
    ''' Translates the labels of the node and of its children.
    ''' </summary>
    ''' <param name="root">The root node to start.</param>
    Private Shared Sub TranslateNode(root As Xml.XmlNode)
        Dim idAttribute As Xml.XmlAttribute = root.Attributes("id") 'enabled = "False" label="UnVisibleGroup"
        If idAttribute Is Nothing Then idAttribute = root.Attributes("idQ") 'getVisible="GetVisibleGroupVar" for dynamic

        If idAttribute IsNot Nothing Then
            Dim itm As String = idAttribute.Value
            ' InStr is one-based, so its result used as a zero-based start skips the colon:
            ' "x:btn" gives 2 and Substring(2) is "btn".
            If itm.Contains(":") Then itm = itm.Substring(InStr(itm, ":")) 'removes schema information like idQ="ns:button"

            'clone
            Dim clone As String = Nothing
            ' Fills clone only when a clone list was given and holds this id; otherwise clone
            ' stays Nothing and no fallback happens.
            If _CloneIDList Is Nothing = False AndAlso _CloneIDList.TryGetValue(itm, clone) = True Then
            End If

            For Each attrName In {"label", "screentip", "supertip"}

                idAttribute = root.Attributes(attrName)

                If idAttribute IsNot Nothing Then

                    Dim n As String = String.Format(CultureInfo.InvariantCulture, "{0}.{1}.{2}", _RibbonName, itm, attrName)
                    Dim val = GetValue(n)

                    'in case the id is the clone out we change to the clone id
                    If val Is Nothing AndAlso Not clone Is Nothing AndAlso Not String.Equals(clone, itm, StringComparison.Ordinal) Then
                        ' From here on itm holds the clone id, so the remaining attributes of this
                        ' node are looked up under the clone id first.
                        itm = clone
                        n = String.Format(CultureInfo.InvariantCulture, "{0}.{1}.{2}", _RibbonName, itm, attrName)
                        val = GetValue(n)
                    End If

                    If val IsNot Nothing Then
                        ' The document escapes the value itself when it is written.
                        idAttribute.Value = CStr(val)
                    End If
                End If

            Next

        End If

        If root.HasChildNodes Then
            For x As Integer = 0 To root.ChildNodes.Count - 1
                TranslateNode(root.ChildNodes(x))
            Next
        End If

    End Sub

    ''' <summary>
    ''' Set only for the duration of TranslateRibbonXml, because the recursive TranslateNode reads
    ''' them instead of taking parameters.
    ''' </summary>
    Private Shared _RibbonName As String = Nothing
    Private Shared _CloneIDList As IDictionary(Of String, String) = Nothing

    ''' <summary>
    ''' Gets the translated ribbon xml.
    ''' </summary>
    ''' <param name="ribbonName">The name of the ribbon.</param>
    ''' <param name="xml">The original ribbon xml.</param>
    ''' <returns>The translated ribbon xml.</returns>
    Public Shared Function TranslateRibbonXml(ribbonName As String, xml As String) As String
        Return TranslateRibbonXml(ribbonName, xml, Nothing)
    End Function

    ''' <summary>
    ''' Gets the translated ribbon xml.
    ''' </summary>
    ''' <param name="ribbonName">The name of the ribbon.</param>
    ''' <param name="xml">The original ribbon xml.</param>
    ''' <param name="cloneIdList">A Dictionary(Of id, idq) with the ids of the clones.</param>
    ''' <returns>The translated ribbon xml.</returns>
    Public Shared Function TranslateRibbonXml(ribbonName As String, xml As String, cloneIdList As IDictionary(Of String, String)) As String
        If String.IsNullOrEmpty(xml) Then
            Throw New ArgumentNullException("xml")
        End If

        _RibbonName = ribbonName
        _CloneIDList = cloneIdList

        Dim xmlDocument As New Xml.XmlDocument
        ' With no resolver, external DTDs and entities referenced by the markup are not fetched.
        xmlDocument.XmlResolver = Nothing
        ' The root element is taken as the node after the first one, so the markup must start with
        ' exactly one node, such as the XML declaration, before the root element.
        xmlDocument.LoadXml(xml)

        'ricerca ricorsiva del elemento idQ e valore label id
        TranslateNode(xmlDocument.FirstChild.NextSibling)

        _RibbonName = Nothing
        _CloneIDList = Nothing

        Return xmlDocument.OuterXml
    End Function

    Public Shared Sub SaveRibbonXmlTranslation(ribbonName As String, xml As String, cloneIdList As IDictionary(Of String, String))
        Dim xmlDocument As New Xml.XmlDocument
        xmlDocument.XmlResolver = Nothing
        ' As in TranslateRibbonXml, the markup must start with one node, such as the XML
        ' declaration, before the root element.
        xmlDocument.LoadXml(xml)

        'ricerca ricorsiva del elemento idQ e valore label id
        SaveNodeTranslation(ribbonName, xmlDocument.FirstChild.NextSibling, cloneIdList)
    End Sub

    ''' <summary>
    ''' Stores the labels of the node and of its children.
    ''' </summary>
    ''' <param name="root">The root node to start.</param>
    Private Shared Sub SaveNodeTranslation(ribbonName As String, root As Xml.XmlNode, cloneIDList As IDictionary(Of String, String))
        Dim idAttribute As Xml.XmlAttribute = root.Attributes("id") 'enabled = "False" label="UnVisibleGroup"
        If idAttribute Is Nothing Then idAttribute = root.Attributes("idQ") 'getVisible="GetVisibleGroupVar" for dynamic

        If idAttribute IsNot Nothing Then
            Dim itm As String = idAttribute.Value
            If itm.Contains(":") Then itm = itm.Substring(InStr(itm, ":")) 'removes schema information like idQ="ns:button"

            ' Clones are skipped because, when translating, their text is looked up under the id
            ' they clone.
            If cloneIDList Is Nothing OrElse cloneIDList.ContainsKey(itm) = False Then 'clones are not stored
                For Each attrName In {"label", "screentip", "supertip"}
                    idAttribute = root.Attributes(attrName)

                    If idAttribute IsNot Nothing Then
                        Dim n As String = String.Format(CultureInfo.InvariantCulture, "{0}.{1}.{2}", ribbonName, itm, attrName)
                        ' Unlike ApplyFormSave, this overwrites existing entries, so text from the
                        ' markup replaces values loaded from a file.
                        dicLoaded(n) = idAttribute.Value
                    End If
                Next
            End If
        End If

        If root.HasChildNodes Then
            For x As Integer = 0 To root.ChildNodes.Count - 1
                SaveNodeTranslation(ribbonName, root.ChildNodes(x), cloneIDList)
            Next
        End If

    End Sub

#End Region

#Region " Language string "

    ''' <summary>
    ''' Gets back the language by the given name.
    ''' </summary>
    ''' <param name="name">Contains the name of the string without the String. prefix.</param>
    ''' <returns>The language string.</returns>
    Public Shared Function GetString(name As String) As String
        Dim fullname = "String." & name
        Dim val As String = Nothing

        If dicLoaded.TryGetValue(fullname, val) Then

        ElseIf dicDefault.TryGetValue(fullname, val) Then

        Else
            ' An unknown key returns the name itself, so a message without translation shows its
            ' key rather than nothing.
            val = name
        End If

        ' Only reached when a stored value is Nothing, for example one added by AddString with
        ' Nothing.
        If val Is Nothing Then Return Nothing

        Return val.Replace("\r\n", ControlChars.CrLf)
    End Function

    ''' <summary>
    ''' Gets the language string parsed with the message parameters.
    ''' </summary>
    ''' <param name="name">Contains the name of the string without the String. prefix.</param>
    ''' <param name="args">The parameters of the message.</param>
    ''' <returns>The language string.</returns>
    Public Shared Function GetString(name As String, ParamArray args() As Object) As String
        Dim value = GetString(name)

        Try
            ' Invariant formatting keeps numbers independent of the user's culture: {0:N2} with
            ' 1234.5 gives "1,234.50". On a bad format string or Nothing, the unformatted text is
            ' returned.
            Return String.Format(CultureInfo.InvariantCulture, value, args)
        Catch ex As ArgumentNullException 'the string is null
        Catch ex As FormatException 'the string has syntax errors
        End Try

        Return value
    End Function

    ''' <summary>
    ''' Add a new string to the language file at runtime. This function doesn't touches the existing file.
    ''' </summary>
    ''' <param name="name">Contains the name of the string without the String. prefix.</param>
    ''' <param name="value">The message value.</param>
    Public Shared Sub AddString(name As String, value As String)
        Dim fullname = "String." & name

        ' A default never replaces an existing key, so a caption already captured or registered
        ' wins; values from a loaded file still take precedence in GetString.
        If Not dicDefault.ContainsKey(fullname) Then
            dicDefault.Add(fullname, value)
        End If
    End Sub

#End Region

End Class
