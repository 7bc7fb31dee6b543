''' <summary>
''' The cleaner screen as the start joins it, on keys that each test makes under
''' HKCU\Software\RegistryCleanerTests and definitions it writes into the program's folder. One
''' class, so that no two tests use those at once.
''' </summary>
Public Class RegistryCleanerTests
    Implements IDisposable

    ''' <summary>
    ''' Each test reads and writes its keys only under this subkey of HKCU, and Dispose removes the
    ''' whole subkey again.
    ''' </summary>
    Const tests_key As String = "Software\RegistryCleanerTests"
    ''' <summary>
    ''' Each listed entry is "program: entry" when its key, and its value if one is named, exists.
    ''' A, B|name, C and D exist. Missing has no key and B has no value "missing", so a scan lists
    ''' four rows: A, B_name, C, D.
    ''' </summary>
    Const definitions As String =
        "[First Program]" & vbLf &
        "RegKey1=HKCU\Software\RegistryCleanerTests\A" & vbLf &
        "RegKey2=HKCU\Software\RegistryCleanerTests\Missing" & vbLf &
        "RegKey3=HKCU\Software\RegistryCleanerTests\B|name" & vbLf &
        "[Second Program]" & vbLf &
        "RegKey1=HKCU\Software\RegistryCleanerTests\B|missing" & vbLf &
        "RegKey2=HKCU\Software\RegistryCleanerTests\C" & vbLf &
        "RegKey3=HKCU\Software\RegistryCleanerTests\D" & vbLf
    ''' <summary>
    ''' Rows are compared as text, in the "program: entry" form that listed builds.
    ''' </summary>
    Const A As String = "First Program: HKCU\Software\RegistryCleanerTests\A"
    Const B_name As String = "First Program: HKCU\Software\RegistryCleanerTests\B|name"
    Const C As String = "Second Program: HKCU\Software\RegistryCleanerTests\C"
    Const D As String = "Second Program: HKCU\Software\RegistryCleanerTests\D"

    ''' <summary>
    ''' The program's base directory, trimmed of its trailing separator; the definitions,
    ''' exclusions, language file and error log all live here.
    ''' </summary>
    ReadOnly folder As String = System_Ninja.API.getWorkingDirectory()
    Private window As Form
    Private cleaner As RegistryCleaner

    ''' <summary>
    ''' Each of A to D gets two values, so a delete of B|name can be checked to remove "name" while
    ''' "other" stays.
    ''' </summary>
    Public Sub New()
        For Each name As String In {"A", "B", "C", "D"}
            Using key As RegistryKey = Registry.CurrentUser.CreateSubKey(tests_key + "\" + name)
                key.SetValue("name", name)
                key.SetValue("other", name)
            End Using
        Next
        write_file("scripts\winapp2.ini", definitions)
    End Sub

    ''' <summary>
    ''' Passing False lets the registry delete succeed when a test has already removed the keys. The
    ''' three files are deleted so that no exclusion, translation or log carries into the next test;
    ''' winapp2.ini is written again by the constructor.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If window IsNot Nothing Then window.Dispose()
        Registry.CurrentUser.DeleteSubKeyTree(tests_key, False)
        For Each name As String In {"exclusions.txt", "language.ini", "error.log"}
            File.Delete(Path.Combine(folder, name))
        Next
    End Sub

    Private Sub write_file(ByVal name As String, ByVal text As String)
        ' Names are written with backslashes and turned into the platform's separator here.
        File.WriteAllText(Path.Combine(folder, name.Replace("\"c, Path.DirectorySeparatorChar)), text)
    End Sub

    ''' <summary>Opens the main window as Sub Main does, and finds the cleaner screen in it.</summary>
    Private Sub open_window()
        ' Disposes the window of any earlier open, since main_window builds a new window and a new
        ' progress bar each time.
        If window IsNot Nothing Then window.Dispose()
        window = Program.main_window()
        window.Show()
        ' Lets queued window messages run before the test reads the screen's controls.
        Application.DoEvents()
        ' Single fails unless the window holds exactly one cleaner screen among its direct
        ' controls.
        cleaner = window.Controls.OfType(Of RegistryCleaner)().Single()
    End Sub

    Private Function scan() As String()
        ' PerformClick runs the scan synchronously, so the list is complete when listed reads it.
        cleaner.btnScanRegistry.PerformClick()
        Return listed()
    End Function

    Private Function listed() As String()
        Return cleaner.lbRegistry.Items.Cast(Of ListViewItem)().Select(Function(item) item.SubItems(0).Text + ": " + item.SubItems(1).Text).ToArray()
    End Function

    Private Sub select_rows(ByVal ParamArray indexes() As Integer)
        For Each index As Integer In indexes
            ' Selecting a row adds it to the selection without clearing the rows already selected.
            cleaner.lbRegistry.Items(index).Selected = True
        Next
    End Sub

    ''' <summary>
    ''' With no value name only the key must exist; otherwise the value must exist as well.
    ''' </summary>
    Private Function exists(ByVal name As String, Optional ByVal value_name As String = Nothing) As Boolean
        Using key As RegistryKey = Registry.CurrentUser.OpenSubKey(tests_key + "\" + name)
            Return key IsNot Nothing AndAlso (value_name Is Nothing OrElse key.GetValue(value_name) IsNot Nothing)
        End Using
    End Function

    <Fact>
    Public Sub Start_opens_the_screen_with_description_columns_and_disabled_delete()
        open_window()
        ' The expected description comes from the screen's own resources rather than a copy in the
        ' test.
        Dim resources As New System.ComponentModel.ComponentResourceManager(GetType(RegistryCleaner))
        Assert.Equal(resources.GetString("txtRegistryDescription.Text"), cleaner.txtRegistryDescription.Text)
        Assert.Equal({"Program", "Key"}, cleaner.lbRegistry.Columns.Cast(Of ColumnHeader)().Select(Function(column) column.Text))
        Assert.Equal("Delete Everything", cleaner.btnDeleteRegKeys.Text)
        Assert.False(cleaner.btnDeleteRegKeys.Enabled)
    End Sub

    <Fact>
    Public Sub Scan_lists_exactly_the_entries_that_exist()
        open_window()
        Assert.Equal({A, B_name, C, D}, scan())
        ' ChangeProgress caps the bar at 100, the value expected once a scan has finished.
        Assert.Equal(100, System_Ninja.API.progress_bar.Value)
        Assert.True(cleaner.btnDeleteRegKeys.Enabled)
    End Sub

    <Fact>
    Public Sub Scan_without_definitions_lists_nothing()
        ' With no winapp2.ini the scan must list nothing and keep the delete button disabled.
        File.Delete(Path.Combine(folder, "scripts", "winapp2.ini"))
        open_window()
        Assert.Empty(scan())
        Assert.False(cleaner.btnDeleteRegKeys.Enabled)
    End Sub

    <Fact>
    Public Sub Delete_everything_removes_every_listed_key_and_only_the_named_value()
        open_window()
        scan()
        cleaner.btnDeleteRegKeys.PerformClick()
        Assert.Empty(listed())
        Assert.False(cleaner.btnDeleteRegKeys.Enabled)
        ' Deleting B|name removes only that value, so key B keeps "other".
        Assert.False(exists("A") OrElse exists("C") OrElse exists("D") OrElse exists("B", "name"))
        Assert.True(exists("B", "other"))
    End Sub

    <Fact>
    Public Sub Screen_shows_translated_and_delete_item_still_deletes_only_the_selection()
        ' Lines take the form English text=translated text; translate_string returns what follows
        ' the first line that starts with the text and "=".
        write_file("language.ini", "Scan Registry=Registre analysieren" & vbLf & "Delete Everything=Alles löschen" & vbLf &
                   "Delete Item=Eintrag löschen" & vbLf & "Exclude Item=Eintrag ausschließen" & vbLf &
                   "Program=Programm" & vbLf & "Key=Schlüssel" & vbLf)
        open_window()
        Assert.Equal("Registre analysieren", cleaner.btnScanRegistry.Text)
        Assert.Equal("Alles löschen", cleaner.btnDeleteRegKeys.Text)
        Assert.Equal({"Eintrag löschen", "Eintrag ausschließen"}, {cleaner.mnuDeleteItem.Text, cleaner.mnuExcludeItem.Text})
        Assert.Equal({"Programm", "Schlüssel"}, cleaner.lbRegistry.Columns.Cast(Of ColumnHeader)().Select(Function(column) column.Text))
        scan()
        ' Row 0 is A. With a row selected the button reads Delete Item, and its click removes only
        ' A.
        select_rows(0)
        Assert.Equal("Eintrag löschen", cleaner.btnDeleteRegKeys.Text)
        cleaner.btnDeleteRegKeys.PerformClick()
        Assert.Equal({B_name, C, D}, listed())
    End Sub

    <Fact>
    Public Sub Scan_error_is_logged_and_the_window_stays()
        ' An unknown hive has no registry key to open.
        write_file("scripts\winapp2.ini", "[Broken]" & vbLf & "RegKey1=HKXX\Software\RegistryCleanerTests\A" & vbLf)
        open_window()
        Assert.Empty(scan())
        ' split_entry looks up "HKXX" in its hive dictionary, which throws KeyNotFoundException,
        ' and write_error logs it by its full text.
        Assert.Contains("KeyNotFoundException", File.ReadAllText(Path.Combine(folder, "error.log")))
        Assert.True(window.Visible)
    End Sub

    <Fact>
    Public Sub Excluded_key_leaves_the_list_and_later_scans()
        open_window()
        scan()
        ' Row 2 is C.
        select_rows(2)
        cleaner.mnuExcludeItem.PerformClick()
        Assert.Equal({A, B_name, D}, listed())
        ' A new screen reads exclusions.txt again, so C stays out of the next scan, and the
        ' exclusion leaves the key itself in place.
        open_window()
        Assert.Equal({A, B_name, D}, scan())
        Assert.True(exists("C"))
    End Sub

    <Fact>
    Public Sub Delete_item_deletes_the_selected_rows_next_to_each_other()
        open_window()
        scan()
        ' Rows 1 and 2 are B_name and C, which are next to each other in the list.
        select_rows(1, 2)
        Assert.Equal("Delete Item", cleaner.btnDeleteRegKeys.Text)
        cleaner.btnDeleteRegKeys.PerformClick()
        Assert.Equal({A, D}, listed())
        Assert.False(exists("B", "name") OrElse exists("C"))
        Assert.True(exists("A") AndAlso exists("D"))
    End Sub

    <Fact>
    Public Sub Menu_shows_for_one_selected_row_and_its_delete_item_deletes_that_key()
        open_window()
        scan()
        ' With two rows selected, C and D, the menu is expected to stay hidden.
        select_rows(2, 3)
        cleaner.mnuRegistry.Show(cleaner.lbRegistry, Drawing.Point.Empty)
        Assert.False(cleaner.mnuRegistry.Visible)
        ' Deselecting C leaves only D, row 3, selected, so the menu shows and its Delete Item
        ' removes D alone.
        cleaner.lbRegistry.Items(2).Selected = False
        cleaner.mnuRegistry.Show(cleaner.lbRegistry, Drawing.Point.Empty)
        Assert.True(cleaner.mnuRegistry.Visible)
        cleaner.mnuDeleteItem.PerformClick()
        Assert.Equal({A, B_name, C}, listed())
        Assert.False(exists("D"))
        Assert.True(exists("A") AndAlso exists("B", "name") AndAlso exists("C"))
    End Sub

End Class
