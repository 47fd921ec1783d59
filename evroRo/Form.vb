' Three helper classes for Windows Forms. FormService sizes DataGridView columns, sizes forms
' around their grids and keeps them on the primary screen's working area. FormSettings stores each
' form's window state, bounds, splitter distances and grid column widths through one shared
' ApplicationSettingsBase instance whose properties are added at run time. Every FormSettings
' entry point sets SettingsKey to the form's type name before registering, reloading or saving, so
' the same property names hold separate values per form class. AppHelp finds a culture-specific
' .chm file once and opens it on request.
Imports System.Configuration
Imports System.Windows.Forms.VisualStyles

''' <summary>
''' Holds only shared methods; the private constructor means no instances are created outside the
''' class.
''' </summary>
Public NotInheritable Class FormService
   Private Sub New()
   End Sub

   ''' <summary>
   ''' Sets alignment and format for text box columns from the type of their first non-null value in
   ''' the first three rows. String, Char, DateTime and Boolean columns keep their existing style.
   ''' Double columns are right-aligned and may get two-decimal formatting. Any other type is
   ''' right-aligned.
   ''' </summary>
   Public Shared Sub SetDataGridViewAlignment(table As DataGridView)
      Dim value As Object
      Dim decimalRows As Integer
      Dim decimals As Integer
      Dim text As String
      Dim sampleRows As Integer

      If (table Is Nothing) Then Return

      ' With 25 rows, 3 rows are sampled for the type and 10 are scanned for decimals; with 2
      ' rows, both limits become 2.
      sampleRows = If((table.Rows.Count > 3), 3, table.Rows.Count)
      decimalRows = If((table.Rows.Count > 10), 10, table.Rows.Count)

      ' An empty grid is left unchanged.
      If (sampleRows = 0) Then Return

      For Each col As DataGridViewColumn In table.Columns
         If (TypeOf col Is DataGridViewTextBoxColumn) Then
            value = Nothing
            For row As Integer = 0 To sampleRows - 1
               value = table.Rows(row).Cells(col.Name).Value
               If (value IsNot Nothing AndAlso Not TypeOf value Is DBNull) Then Exit For
            Next
            ' Only all-Nothing samples skip the column; if the last sampled value is DBNull, its
            ' type name is System.DBNull, which falls to Case Else and right-aligns the column.
            If (value Is Nothing) Then Continue For
            ' Matching is on the full type name, so Single or Decimal values take Case Else and
            ' are right-aligned with no decimal scan.
            Select Case value.GetType().ToString()
               Case "System.String", "System.Char"

               Case "System.DateTime"

               Case "System.Boolean"

               Case "System.Double"
                  col.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                  decimals = 0
                  ' This scan may read more rows than the type sample. Decimals are the characters
                  ' after the first '.' in the invariant text, so "3.125" gives 5 - 1 - 1 = 3, and
                  ' DBNull converts to an empty string that adds nothing.
                  For row As Integer = 0 To decimalRows - 1
                     value = table.Rows(row).Cells(col.Name).Value
                     If (value IsNot Nothing) Then
                        text = Convert.ToString(value, Globalization.CultureInfo.InvariantCulture)
                        If text.IndexOf("."c) > 0 Then
                           If decimals < text.Length() - text.IndexOf("."c) - 1 Then
                              decimals = text.Length() - text.IndexOf("."c) - 1
                           End If
                        End If
                     End If
                  Next
                  ' Only a maximum of exactly 2 decimals gets "f2". Values 1.5 and 2.25 give
                  ' decimals 2, so 1.5 shows as "1.50".
                  If (decimals = 2) Then col.DefaultCellStyle.Format = "f2"

               Case Else
                  col.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            End Select
         End If
      Next
   End Sub

   ''' <summary>
   ''' Columns whose preferred width is at least 150 pixels get Fill and share the spare width; the
   ''' others keep their content width. With widths 80, 200 and 60, column 1 fills. With 80, 120 and
   ''' 60, none reach 150, so the widest (column 1) fills. On ties, the first widest wins because
   ''' the comparison is strict. The form is only null-checked.
   ''' </summary>
   Public Shared Sub ResizeDataGridViewColumns(ByVal form As Form, ByVal table As DataGridView)
      If (form Is Nothing OrElse table Is Nothing OrElse table.ColumnCount = 0) Then Return

      table.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.AllCells

      Dim hasFill = False

      Dim maxWidth = 0
      Dim maxIndex = 0

      For index = 0 To table.ColumnCount - 1
         Dim width = table.Columns(index).GetPreferredWidth(DataGridViewAutoSizeColumnMode.AllCells, True)
         If width > maxWidth Then
            maxWidth = width
            maxIndex = index
         End If
         If width >= 150 Then
            table.Columns(index).AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
            hasFill = True
         Else
            table.Columns(index).AutoSizeMode = DataGridViewAutoSizeColumnMode.AllCells
         End If
      Next

      If Not hasFill Then
         table.Columns(maxIndex).AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
      End If
   End Sub

   ''' <summary>
   ''' Sizes the form so the grid can show every column and all rows at their preferred size, capped
   ''' at the working area minus 100 pixels each way. It then picks which columns fill and
   ''' re-centres the form if it spills off screen.
   ''' </summary>
   Public Shared Sub ResizeFormAndDataGridViewColumns(ByVal form As Form, ByVal table As DataGridView)
      If (form Is Nothing OrElse table Is Nothing OrElse table.ColumnCount = 0) Then Return

      table.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.AllCells

      ' Starts from the space the form uses outside the grid; a form 800 wide with a grid 760 wide
      ' gives 40, and columns of 100 and 300 make the total 440.
      Dim preferredWidth = form.Width - table.Width
      Dim maxWidth = 0
      Dim maxIndex = 0

      For index = 0 To table.ColumnCount - 1
         table.Columns(index).AutoSizeMode = DataGridViewAutoSizeColumnMode.AllCells
         Dim width = table.Columns(index).GetPreferredWidth(DataGridViewAutoSizeColumnMode.AllCells, True)
         If width > maxWidth Then
            maxWidth = width
            maxIndex = index
         End If
         preferredWidth += width
      Next

      Dim workArea = Screen.PrimaryScreen.WorkingArea
      ' The same idea applies to height: the form's non-grid height plus the grid's preferred
      ' height.
      Dim preferredHeight = form.Height - table.Height + table.PreferredSize.Height

      If preferredHeight < workArea.Height - 100 Then
         form.Height = preferredHeight
      Else
         form.Height = workArea.Height - 100
      End If

      ' When the width fits, only the widest column fills, taking any rounding slack. Otherwise,
      ' as in ResizeDataGridViewColumns, wide columns fill, with the widest as a fallback.
      If preferredWidth < workArea.Width - 100 Then
         form.Width = preferredWidth
         table.Columns(maxIndex).AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
      Else
         form.Width = workArea.Width - 100
         Dim hasFill = False
         For index = 0 To table.ColumnCount - 1
            Dim width = table.Columns(index).GetPreferredWidth(DataGridViewAutoSizeColumnMode.AllCells, True)
            If width >= 150 Then
               table.Columns(index).AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
               hasFill = True
            End If
         Next
         If Not hasFill Then
            table.Columns(maxIndex).AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
         End If
      End If

      CenterIfNotVisible(form)
   End Sub

   Public Overloads Shared Sub ResizeFormByDataGridView(ByVal form As Form, ByVal table As DataGridView)
      ResizeFormByDataGridView(form, table, 0)
   End Sub

   ''' <summary>
   ''' Grows the form, never shrinks it, by the extra width and height the grid would need. A
   ''' positive maxRows caps the rows counted for height.
   ''' </summary>
   Public Overloads Shared Sub ResizeFormByDataGridView(ByVal form As Form, ByVal table As DataGridView, ByVal maxRows As Integer)
      If (form Is Nothing OrElse table Is Nothing) Then Return

      Dim preferredHeight = table.PreferredSize.Height
      ' Starts at 5 pixels of slack beyond the column widths.
      Dim preferredWidth = 5

      If maxRows > 0 AndAlso table.RowCount > maxRows Then
         ' Assumes every row is as tall as row 0. With 30 rows, maxRows 10 and 22-pixel rows with
         ' no divider, 20 * 22 = 440 pixels are removed.
         preferredHeight -= (table.RowCount - maxRows) * (table.Rows(0).Height + table.Rows(0).DividerHeight)
         preferredWidth += 15 ' // Leave a little extra for the scroll bar
      End If

      If preferredHeight > table.Height Then
         form.Height += preferredHeight - table.Height
      End If

      ' Only visible columns count, each at least its MinimumWidth.
      For Each column As DataGridViewColumn In table.Columns
         If column.Visible Then
            Dim width = column.GetPreferredWidth(DataGridViewAutoSizeColumnMode.AllCells, True)
            If width < column.MinimumWidth Then width = column.MinimumWidth
            preferredWidth += width
         End If
      Next

      ' When the summed width lies between the grid's current width and its own preferred width,
      ' the larger preferred width is used.
      If preferredWidth < table.PreferredSize.Width AndAlso preferredWidth > table.Width Then
         preferredWidth = table.PreferredSize.Width
      End If

      If preferredWidth > table.Width Then
         form.Width += preferredWidth - table.Width
      End If

      ' The order matters: columns are fitted first, then the form is clamped to the screen, then
      ' re-centred with its final size.
      table.AutoResizeColumns()
      FitToScreen(form)
      CenterIfNotVisible(form)
   End Sub

   ''' <summary>
   ''' Keeps a 100-pixel vertical and 200-pixel horizontal margin. A clamped form is placed 50 or
   ''' 100 pixels in, so it sits centred; on a work area 1080 high, a form taller than 980 becomes
   ''' 980 high at Top + 50.
   ''' </summary>
   Friend Shared Sub FitToScreen(ByVal form As Form)
      If form.Height > Screen.PrimaryScreen.WorkingArea.Height - 100 Then
         form.Height = Screen.PrimaryScreen.WorkingArea.Height - 100
         form.Top = Screen.PrimaryScreen.WorkingArea.Top + 50
      End If
      If form.Width > Screen.PrimaryScreen.WorkingArea.Width - 200 Then
         form.Width = Screen.PrimaryScreen.WorkingArea.Width - 200
         form.Left = Screen.PrimaryScreen.WorkingArea.Left + 100
      End If
   End Sub

   ''' <summary>
   ''' Centres the form only along an axis where it runs past the working area but is smaller than
   ''' it. With an area from 0 to 1000 and a form 600 high at top 500, the bottom is 1100, so the
   ''' top becomes (1000 - 600) \ 2 = 200.
   ''' </summary>
   Friend Shared Sub CenterIfNotVisible(ByVal form As Form)
      Dim workArea = Screen.PrimaryScreen.WorkingArea
      If form.Bottom > workArea.Bottom AndAlso form.Height < workArea.Height Then
         form.Top = workArea.Top + (workArea.Height - form.Height) \ 2
      End If
      If form.Right > workArea.Right AndAlso form.Width < workArea.Width Then
         form.Left = workArea.Left + (workArea.Width - form.Width) \ 2
      End If
   End Sub

   ''' <summary>
   ''' Meant for a CellPainting handler. With visual styles it paints the cell background and a
   ''' disabled check box 5 pixels right and 4 down, then sets Handled so the grid skips its own
   ''' content. Without visual styles nothing is drawn and Handled stays False, so the grid paints
   ''' the cell as usual.
   ''' </summary>
   Public Shared Sub DrawReadOnlyCheckBox(ByVal e As DataGridViewCellPaintingEventArgs, ByVal renderWithVisualStyles As Boolean, ByVal checked As Boolean)
      If (e Is Nothing) Then Return

      If renderWithVisualStyles Then
         e.PaintBackground(e.ClipBounds, True)
         Dim location = New Point(e.CellBounds.X + 5, e.CellBounds.Y + 4)

         If checked Then
            CheckBoxRenderer.DrawCheckBox(e.Graphics, location, CheckBoxState.CheckedDisabled)
         Else
            CheckBoxRenderer.DrawCheckBox(e.Graphics, location, CheckBoxState.UncheckedDisabled)
         End If

         e.Handled = True
      Else
      End If
   End Sub
End Class

''' <summary>
''' Keeps one synchronized instance. All forms share its property list while SettingsKey selects
''' whose stored values are read or written, so a name registered for one form keeps that first
''' default for every form.
''' </summary>
Public Class FormSettings
   Inherits ApplicationSettingsBase

   Private DefaultProvider As New LocalFileSettingsProvider()

   Public Shared ReadOnly Property [Default]() As FormSettings
      Get
         Return DefaultInstance
      End Get
   End Property

   ''' <summary>
   ''' Synchronized wraps the single instance so that access from several threads is serialized.
   ''' </summary>
   Private Shared DefaultInstance As FormSettings = CType(Synchronized(New FormSettings()), FormSettings)

   Private Sub New()
      ' // Initialize the provider.
      DefaultProvider.Initialize("LocalFileSettingsProvider", New Specialized.NameValueCollection())

      ' // Add the provider to the ProvidersCollection.
      Me.Providers.Add(DefaultProvider)
   End Sub

   ''' <summary>
   ''' Adds a user-scoped, string-serialized property that writes through the shared
   ''' LocalFileSettingsProvider. A name that already exists is left as is, so its first default
   ''' wins. The default string is converted to propertyType when no stored value exists, for
   ''' example "0, 0" becomes an empty Point.
   ''' </summary>
   Private Shared Sub RegisterSettingsProperty(ByVal propertyName As String, ByVal propertyType As Type, ByVal defaultValue As String)
      If [Default].Properties(propertyName) IsNot Nothing Then Return

      Dim provider As SettingsProvider = [Default].DefaultProvider

      Dim attributes = New SettingsAttributeDictionary()
      ' User scope is what lets Save write the value to the user's settings file.
      Dim attribute As SettingAttribute = New UserScopedSettingAttribute()
      attributes.Add(attribute.TypeId, attribute)

      Dim newProperty As SettingsProperty = New SettingsProperty(propertyName, propertyType, provider, False, defaultValue, SettingsSerializeAs.String, attributes, True, True)
      [Default].Properties.Add(newProperty)
   End Sub

   ''' <summary>
   ''' Sets only the in-memory value, and silently ignores names that were never registered; a later
   ''' Save writes it.
   ''' </summary>
   Private Shared Sub SaveSettingsProperty(ByVal propertyName As String, ByVal value As Object)
      Dim prop = [Default].Properties(propertyName)
      If prop Is Nothing Then Return

      [Default](propertyName) = value
   End Sub


   ''' <summary>
   ''' Registers the property under the form's key and reloads, so the stored value for this form
   ''' class is returned, or the default if none exists. Argument and configuration errors yield
   ''' Nothing.
   ''' </summary>
   Public Shared Function LoadFormProperty(ByVal form As Form, ByVal propertyName As String, ByVal propertyType As Type, ByVal defaultValue As String) As Object
      If form Is Nothing Then Return Nothing

      Try
         [Default].SettingsKey = form.[GetType]().Name
         RegisterSettingsProperty(propertyName, propertyType, defaultValue)
         ' Reload is needed after changing SettingsKey, because values already cached belong to
         ' the previously used key.
         [Default].Reload()
         Return [Default](propertyName)
      Catch ex As ArgumentException

      Catch ex As ConfigurationException

      End Try

      Return Nothing
   End Function

   Public Shared Sub SaveFormProperty(ByVal form As Form, ByVal propertyName As String, ByVal propertyType As Type, ByVal value As Object)
      If form Is Nothing Then Return

      Try
         [Default].SettingsKey = form.[GetType]().Name
         ' The value's own text becomes the registered default, and Nothing becomes "".
         RegisterSettingsProperty(propertyName, propertyType, If((value Is Nothing), "", value.ToString()))
         SaveSettingsProperty(propertyName, value)
         [Default].Save()
      Catch ex As ArgumentException

      Catch ex As ConfigurationException
         ' Configuration errors while saving are shown to the user, while the loading methods
         ' swallow them silently.
         MsgBox(ex.Message)
      End Try
   End Sub

   ''' <summary>
   ''' A zero width or height means nothing was stored (the registered default is "0, 0"), so the
   ''' designer layout stays. For a work area from 0 to 1920 wide, a saved location X of 1900 with a
   ''' width of 800 becomes min(1900, 1120) = 1120.
   ''' </summary>
   Private Shared Sub SetFormSizeAndLocation(ByVal form As Form, ByVal location As Point, ByVal size As Size)
      If size.Width = 0 OrElse size.Height = 0 Then Return

      ' The size is clamped to the working area of the screen holding, or nearest to, the saved
      ' location, and the location is moved so that the form lies within that area.
      Dim currentScreen = Screen.FromPoint(location)
      Dim workArea As Rectangle = currentScreen.WorkingArea

      size.Width = Math.Min(size.Width, workArea.Width)
      size.Height = Math.Min(size.Height, workArea.Height)
      location.X = Math.Max(workArea.Left, Math.Min(location.X, workArea.Right - size.Width))
      location.Y = Math.Max(workArea.Top, Math.Min(location.Y, workArea.Bottom - size.Height))

      form.Location = location
      form.Size = size
   End Sub

   Public Shared Sub LoadFormState(ByVal form As Form)
      If form Is Nothing Then Return

      Try
         [Default].SettingsKey = form.[GetType]().Name
         RegisterSettingsProperty("WindowState", GetType(FormWindowState), "Normal")
         RegisterSettingsProperty("Location", GetType(Point), "0, 0")
         RegisterSettingsProperty("Size", GetType(Size), "0, 0")
         [Default].Reload()

         ' Any state other than Normal, Minimized included, is restored as Maximized, and the
         ' stored bounds are then not applied.
         Dim windowState = CType([Default]("WindowState"), FormWindowState)

         ' Any state other than Normal, Minimized included, is restored as Maximized.
         If windowState <> FormWindowState.Normal Then
            form.WindowState = FormWindowState.Maximized
         Else
            form.WindowState = FormWindowState.Normal

            Dim location As Point = CType([Default]("Location"), Point)
            Dim size As Size = CType([Default]("Size"), Size)

            SetFormSizeAndLocation(form, location, size)
         End If

         ' Each child control tree is walked so nested splitters and grids restore too.
         For Each c As Control In form.Controls
            LoadControl(c)
         Next
      Catch ex As ArgumentException

      Catch ex As ConfigurationException

      End Try
   End Sub

   ''' <summary>
   ''' WindowState, Location and Size are saved only if registered earlier in the run, as
   ''' LoadFormState does. Bounds are written only in the Normal state, so maximizing keeps the last
   ''' normal size.
   ''' </summary>
   Public Shared Sub SaveFormState(ByVal form As Form)

      If form Is Nothing Then Return
      Try
         [Default].SettingsKey = form.[GetType]().Name
         SaveSettingsProperty("WindowState", form.WindowState)

         If form.WindowState = FormWindowState.Normal Then
            SaveSettingsProperty("Location", form.Location)
            SaveSettingsProperty("Size", form.Size)
         End If

         ' This Save is followed by a second one after the controls register and set their values.
         [Default].Save()

         For Each c As Control In form.Controls
            SaveControl(c)
         Next

         [Default].Save()
      Catch ex As ArgumentException

      Catch ex As ConfigurationException
         MsgBox(ex.Message)
      End Try
   End Sub

   ''' <summary>
   ''' Dispatches on the exact type name, so controls derived from SplitContainer or DataGridView
   ''' only get the recursion into their children. Keys use the control Name alone, so equally named
   ''' controls on one form share a value.
   ''' </summary>
   Friend Shared Sub LoadControl(ByVal ctrl As Control)
      Select Case ctrl.[GetType]().ToString()
         Case "System.Windows.Forms.SplitContainer"
            LoadControl(CType(ctrl, SplitContainer))
         Case "System.Windows.Forms.DataGridView"
            LoadControl(CType(ctrl, DataGridView))
      End Select

      ' Recursion also reaches the panels of a SplitContainer and whatever they contain.
      For Each c As Control In ctrl.Controls
         LoadControl(c)
      Next
   End Sub

   Friend Shared Sub SaveControl(ByVal ctrl As Control)
      Select Case ctrl.[GetType]().ToString()
         Case "System.Windows.Forms.SplitContainer"
            SaveControl(CType(ctrl, SplitContainer))
         Case "System.Windows.Forms.DataGridView"
            SaveControl(CType(ctrl, DataGridView))
      End Select

      For Each c As Control In ctrl.Controls
         SaveControl(c)
      Next
   End Sub

   ''' <summary>
   ''' The current distance is registered as the default, so a form with nothing stored keeps its
   ''' designer value after the assignment.
   ''' </summary>
   Friend Shared Sub LoadControl(ByVal ctrl As SplitContainer)
      RegisterSettingsProperty((ctrl.Name + ".SplitterDistance"), GetType(Integer), ctrl.SplitterDistance.ToString("G", System.Globalization.CultureInfo.InvariantCulture))
      [Default].Reload()
      ctrl.SplitterDistance = CType([Default](ctrl.Name + ".SplitterDistance"), Integer)
   End Sub

   Friend Shared Sub SaveControl(ByVal ctrl As SplitContainer)
      RegisterSettingsProperty((ctrl.Name + ".SplitterDistance"), GetType(Integer), ctrl.SplitterDistance.ToString("G", System.Globalization.CultureInfo.InvariantCulture))
      SaveSettingsProperty((ctrl.Name + ".SplitterDistance"), ctrl.SplitterDistance)
   End Sub

   ''' <summary>
   ''' Only columns with AutoSizeMode None or NotSet store a width; under any other mode the grid
   ''' sets the width itself. Registration comes before a single Reload, and widths are applied only
   ''' to columns whose Resizable is not False.
   ''' </summary>
   Friend Shared Sub LoadControl(ByVal ctrl As DataGridView)
      For Each column As DataGridViewColumn In ctrl.Columns
         Select Case column.AutoSizeMode
            Case DataGridViewAutoSizeColumnMode.None, DataGridViewAutoSizeColumnMode.NotSet
               RegisterSettingsProperty((ctrl.Name + "." + column.Name + ".Width"), GetType(Integer), column.Width.ToString("G", System.Globalization.CultureInfo.InvariantCulture))
               ' // All other resize style: must leave default with!
         End Select
      Next

      [Default].Reload()

      For Each column As DataGridViewColumn In ctrl.Columns
         If column.Resizable <> DataGridViewTriState.[False] Then
            Select Case column.AutoSizeMode
               Case DataGridViewAutoSizeColumnMode.None, DataGridViewAutoSizeColumnMode.NotSet
                  column.Width = CType([Default](ctrl.Name + "." + column.Name + ".Width"), Integer)
                  ' // All other resize style: must leave default with!
            End Select
         End If
      Next
   End Sub

   ''' <summary>
   ''' Registers and sets each eligible column under "grid.column.Width"; SaveFormState's final Save
   ''' writes them.
   ''' </summary>
   Friend Shared Sub SaveControl(ByVal ctrl As DataGridView)
      For Each column As DataGridViewColumn In ctrl.Columns
         If column.Resizable <> DataGridViewTriState.[False] Then
            Select Case column.AutoSizeMode
               Case DataGridViewAutoSizeColumnMode.None, DataGridViewAutoSizeColumnMode.NotSet
                  RegisterSettingsProperty((ctrl.Name + "." + column.Name + ".Width"), GetType(Integer), column.Width.ToString("G", System.Globalization.CultureInfo.InvariantCulture))
                  SaveSettingsProperty(ctrl.Name + "." + column.Name + ".Width", column.Width)
                  ' // All other resize style: must leave default with!
            End Select
         End If
      Next
   End Sub
End Class

Public NotInheritable Class AppHelp
   Private Sub New()
   End Sub

   ''' <summary>
   ''' Holds Nothing when no help file was found, which turns ShowHelp into a no-op.
   ''' </summary>
   Friend Shared Property HelpFile As String = Nothing

   Public Shared Sub Load(ByVal path As String, ByVal baseFileName As String, ByVal cultureInfo As System.Globalization.CultureInfo)
      HelpFile = FindHelpFile(path, baseFileName, cultureInfo)
   End Sub

   ''' <summary>
   ''' Searches a help subfolder first, then the folder itself. Within each folder the search tries
   ''' the culture's language suffix, then English, then no suffix. For path C:\App, Manual.chm and
   ''' de-DE, the order is help\Manual-de.chm, help\Manual_de.chm, help\Manual-en.chm,
   ''' help\Manual_en.chm, help\Manual.chm, then the same five in C:\App. A null culture means
   ''' en-US, which skips the language pair.
   ''' </summary>
   Public Shared Function FindHelpFile(ByVal path As String, ByVal baseFileName As String, ByVal cultureInfo As System.Globalization.CultureInfo) As String
      If String.IsNullOrEmpty(baseFileName) Then Return Nothing

      If cultureInfo Is Nothing Then
         cultureInfo = New System.Globalization.CultureInfo("en-US")
      End If

      If baseFileName.EndsWith(".chm", StringComparison.OrdinalIgnoreCase) Then
         baseFileName = baseFileName.Substring(0, baseFileName.Length - 4)
      End If

      Dim postFix = New List(Of String)()

      If cultureInfo.TwoLetterISOLanguageName <> "en" Then
         postFix.AddRange(New String() {"-" + cultureInfo.TwoLetterISOLanguageName, "_" + cultureInfo.TwoLetterISOLanguageName})
      End If

      postFix.AddRange(New String() {"-en", "_en", ""})

      ' // Search order:
      ' //
      ' // "path\help\)basefilename - cultureinfo.twoletterisolanguage.chm"
      ' //   "path\help\)basefilename - en.chm"
      ' //     "path\help\)basefilename.chm"
      ' // "path\)basefilename - cultureinfo.twoletterisolanguage.chm"
      ' //   "path\)basefilename - en.chm"
      ' //     "path\)basefilename.chm"

      For Each dir As String In New String() {path + "\help", path}
         For Each postfix2 In postFix
            If (IO.File.Exists(dir + "\" + baseFileName + postfix2 + ".chm")) Then
               Return dir + "\" + baseFileName + postfix2 + ".chm"
            End If
         Next
      Next

      Return Nothing
   End Function

   Public Shared Sub ShowHelp(ByVal parent As Control, ByVal command As HelpNavigator, ByVal parameter As Object)
      If Not String.IsNullOrEmpty(HelpFile) Then
         Help.ShowHelp(parent, HelpFile, command, parameter)
      End If
   End Sub
End Class
