Namespace Global.System_Ninja

    ''' <summary>
    ''' What the cleaner screen calls: the definitions and the registry, the exclusions, the language
    ''' file, the progress bar of the start and the error log. The files live in the program's folder.
    ''' </summary>
    Public Module API

        ''' <summary>The bar that ChangeProgress moves; the start hands it on.</summary>
        Friend progress_bar As ProgressBar

        Private ReadOnly hives As New Dictionary(Of String, RegistryKey) From {
            {"HKCU", Registry.CurrentUser}, {"HKLM", Registry.LocalMachine},
            {"HKCR", Registry.ClassesRoot}, {"HKU", Registry.Users}}

        Public Function getWorkingDirectory() As String
            Return AppDomain.CurrentDomain.BaseDirectory.TrimEnd("\"c, "/"c)
        End Function

        ''' <summary>
        ''' One item, program and entry, for each RegKeyN line of winapp2.ini whose entry exists in
        ''' the registry.
        ''' </summary>
        Public Function GetWinappRegistryValues() As List(Of ListViewItem)
            Dim items As New List(Of ListViewItem)
            Dim program As String = ""
            For Each line As String In File.ReadAllLines(getWorkingDirectory() + "\scripts\winapp2.ini")
                line = line.Trim()
                If line.StartsWith("[") Then
                    program = line.Trim("["c, "]"c)
                ElseIf line.StartsWith("RegKey", StringComparison.OrdinalIgnoreCase) AndAlso line.Contains("=") Then
                    Dim entry As String = line.Substring(line.IndexOf("=") + 1)
                    Dim path As String = Nothing, value_name As String = Nothing
                    Using key As RegistryKey = split_entry(entry, path, value_name).OpenSubKey(path)
                        If key IsNot Nothing AndAlso (value_name Is Nothing OrElse key.GetValue(value_name) IsNot Nothing) Then
                            items.Add(New ListViewItem(New String() {program, entry}))
                        End If
                    End Using
                End If
            Next
            Return items
        End Function

        ''' <summary>Deletes the key HIVE\path with its subkeys, or for HIVE\path|name only that value.</summary>
        Public Sub DeleteFromRegistry(ByVal entry As String)
            Dim path As String = Nothing, value_name As String = Nothing
            Dim hive As RegistryKey = split_entry(entry, path, value_name)
            If value_name Is Nothing Then
                hive.DeleteSubKeyTree(path, False)
            Else
                Using key As RegistryKey = hive.OpenSubKey(path, True)
                    If key IsNot Nothing Then key.DeleteValue(value_name, False)
                End Using
            End If
        End Sub

        ''' <summary>The hive of an entry HIVE\path or HIVE\path|name, with its path and value name.</summary>
        Private Function split_entry(ByVal entry As String, ByRef path As String, ByRef value_name As String) As RegistryKey
            Dim parts() As String = entry.Split("|"c)
            value_name = If(parts.Length > 1, parts(1), Nothing)
            Dim hive_name As String = parts(0).Split("\"c)(0)
            path = parts(0).Substring(hive_name.Length).Trim("\"c)
            Return hives(hive_name.ToUpper())
        End Function

        Public Function exclusion_exists(ByVal key As String) As Boolean
            Dim exclusions_file As String = getWorkingDirectory() + "\exclusions.txt"
            Return File.Exists(exclusions_file) AndAlso File.ReadAllLines(exclusions_file).Contains(key)
        End Function

        Public Sub exclusion_set(ByVal key As String)
            File.AppendAllText(getWorkingDirectory() + "\exclusions.txt", key + Environment.NewLine)
        End Sub

        ''' <summary>The translation from language.ini, lines of English text=translated text; else the text itself.</summary>
        Public Function translate_string(ByVal text As String) As String
            Dim language_file As String = getWorkingDirectory() + "\language.ini"
            If File.Exists(language_file) Then
                For Each line As String In File.ReadAllLines(language_file)
                    If line.StartsWith(text + "=") Then Return line.Substring(text.Length + 1)
                Next
            End If
            Return text
        End Function

        ''' <summary>Translates the Text of the form and of every control on it, nested ones included.</summary>
        Public Sub translate_form(ByVal form As Control)
            form.Text = translate_string(form.Text)
            For Each child As Control In form.Controls
                translate_form(child)
            Next
        End Sub

        Public Sub ChangeProgress(ByVal value As Integer)
            progress_bar.Value = Math.Min(value, 100)
            progress_bar.Refresh()
        End Sub

        Public Sub write_error(ByVal ex As Exception)
            File.AppendAllText(getWorkingDirectory() + "\error.log", DateTime.Now.ToString() + " " + ex.ToString() + Environment.NewLine)
        End Sub

    End Module

End Namespace
