' Lists registry keys named by the winapp2.ini cleaning definitions, then deletes or excludes the
' ones the user picks. Scanning fills the list through return_keys, which drops any key already
' recorded as an exclusion. The delete button either clears every listed key or only the selected
' ones, depending on the caption set by the selection handler. The context menu acts on a single
' selected row: it either deletes the key or records it as an exclusion.
Imports System_Ninja.API
Imports System.Windows.Forms.ListView
Imports System.ComponentModel
Imports System.Threading
Imports System.IO

Public Class RegistryCleaner
    
    ''' <summary>
    ''' Built once from the working directory, so the scan always looks for the definitions under
    ''' its scripts folder.
    ''' </summary>
    Dim winapp_file As String = System_Ninja.API.getWorkingDirectory() + "\scripts\winapp2.ini"
    Dim reg(1) As String
    Dim itm As ListViewItem

    ''' <summary>
    ''' Moves focus to the list so the read-only description keeps no selection.
    ''' </summary>
    Private Sub txtRegistryDescription_MouseMove(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtRegistryDescription.MouseMove
        lbRegistry.Focus()
        txtRegistryDescription.DeselectAll()
    End Sub

    Private Sub btnScanRegistry_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnScanRegistry.Click
        ' Old results are cleared and both buttons disabled, so a second scan cannot be started or
        ' results deleted while this one fills the list.
        lbRegistry.Items.Clear()
        btnScanRegistry.Enabled = False
        btnDeleteRegKeys.Enabled = False
        If File.Exists(winapp_file) = True Then
            return_keys()
        Else
            ' Below the button: under Mono a tip that opens under the pointer closes at once.
            ToolTip1.Show(System_Ninja.API.translate_string("The registry cleaning definitions could not be found. Ensure that you have CleanSync enabled."), btnScanRegistry, 0, btnScanRegistry.Height, 1000)
        End If
        ' Delete stays disabled after a scan that finds nothing or cannot find the definitions
        ' file.
        If lbRegistry.Items.Count > 0 Then
            btnDeleteRegKeys.Enabled = True
        End If
        btnScanRegistry.Enabled = True
    End Sub

    Private Sub form_load() Handles MyBase.Load
        System_Ninja.API.translate_form(Me)
        mnuDeleteItem.Text = System_Ninja.API.translate_string("Delete Item")
        mnuExcludeItem.Text = System_Ninja.API.translate_string("Exclude Item")
    End Sub

    Private Sub btnDeleteRegKeys_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDeleteRegKeys.Click
        ' The mode is read back from the caption that lbRegistry_SelectedIndexChanged sets, so
        ' both must use the same translate_string text for "Delete Everything".
        Dim delete_all As Boolean = False
        If btnDeleteRegKeys.Text = System_Ninja.API.translate_string("Delete Everything") Then
            delete_all = True
        End If
        ' A copy of the items, as removing a row from the list it runs over would skip the next one.
        For Each RegIt As ListViewItem In lbRegistry.Items.Cast(Of ListViewItem)().ToArray()
            ' Column 1 is the "Key" column added in formload, and it holds the path handed to
            ' DeleteFromRegistry.
            Dim itm_to_delete As String = RegIt.SubItems(1).Text
            If delete_all = True Then
                System_Ninja.API.DeleteFromRegistry(itm_to_delete)
                RegIt.Remove()
            Else
                If (RegIt.Selected = True) Then
                    System_Ninja.API.DeleteFromRegistry(itm_to_delete)
                    RegIt.Remove()
                End If
            End If
        Next
        ' Once the last row is gone there is nothing left to delete, so the button is disabled
        ' until the next scan.
        If lbRegistry.Items.Count = 0 Then
            btnDeleteRegKeys.Enabled = False
        End If
        Me.Cursor = Cursors.Default
    End Sub
    Sub return_keys()
        Try
            Dim items = System_Ninja.API.GetWinappRegistryValues()
            Dim count As Integer = 0
            For Each item In items
                ' Excluded keys are left out of the list but still counted, so progress follows
                ' the number of definitions read.
                If System_Ninja.API.exclusion_exists(item.SubItems(1).Text) = False Then
                    lbRegistry.Items.Add(item)
                End If
                count += 1
                ' The raw count is passed, not a percentage; with 3 entries progress goes 1, 2, 3
                ' and then jumps to 100 after the loop.
                System_Ninja.API.ChangeProgress(count)
                ' Each entry adds a 20 ms pause, so 50 entries add about one second to the scan.
                Thread.Sleep(20)
            Next
            System_Ninja.API.ChangeProgress(100)
        Catch ex As Exception
            ' A failure is logged and not rethrown; rows added before it stay in the list, and the
            ' final 100 is never sent.
            System_Ninja.API.write_error(ex)
        End Try
    End Sub

    Private Sub formload(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Columns are rebuilt so that the key is always at subitem index 1, which every handler
        ' reads.
        lbRegistry.Columns.Clear()
        lbRegistry.Columns.Add(System_Ninja.API.translate_string("Program"), 145, System.Windows.Forms.HorizontalAlignment.Left)
        lbRegistry.Columns.Add(System_Ninja.API.translate_string("Key"), 400, System.Windows.Forms.HorizontalAlignment.Left)
    End Sub

    Private Sub lbRegistry_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lbRegistry.SelectedIndexChanged
        ' With nothing selected, the button caption switches it into delete-all mode.
        If lbRegistry.SelectedItems.Count = 0 Then
            btnDeleteRegKeys.Text = System_Ninja.API.translate_string("Delete Everything")
        Else
            btnDeleteRegKeys.Text = System_Ninja.API.translate_string("Delete Item")
        End If
    End Sub

    Private Sub mnuRegistry_Opening(ByVal sender As System.Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles mnuRegistry.Opening
        If lbRegistry.SelectedItems.Count = 1 Then
            mnuRegistry.Enabled = True
            mnuRegistry.Opacity = 100
        Else
            mnuRegistry.Enabled = False
            ' The menu is hidden, and cancelled as Mono draws it at any opacity, so it only shows
            ' when exactly one entry is selected.
            mnuRegistry.Opacity = 0
            e.Cancel = True
        End If
    End Sub

    ''' <summary>
    ''' The menu only opens with exactly one row selected, so this deletes that single key and
    ''' removes its row.
    ''' </summary>
    Private Sub mnuDeleteItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuDeleteItem.Click
        For Each RegIt As ListViewItem In lbRegistry.Items
            Dim itm_to_delete As String = RegIt.SubItems(1).Text
            If RegIt.Selected = True Then
                System_Ninja.API.DeleteFromRegistry(itm_to_delete)
                RegIt.Remove()
            End If
        Next
        If lbRegistry.Items.Count = 0 Then
            btnDeleteRegKeys.Enabled = False
        End If
    End Sub

    Private Sub mnuExcludeItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuExcludeItem.Click
        For Each RegIt As ListViewItem In lbRegistry.Items
            Dim itm_to_exclude As String = RegIt.SubItems(1).Text
            If RegIt.Selected = True Then
                ' The recorded exclusion is what exclusion_exists checks during return_keys, so
                ' this key stays out of later scans.
                System_Ninja.API.exclusion_set(itm_to_exclude)
                RegIt.Remove()
            End If
        Next
        If lbRegistry.Items.Count = 0 Then
            btnDeleteRegKeys.Enabled = False
        End If
    End Sub
End Class
