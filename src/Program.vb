''' <summary>
''' The start: a main window that holds the borderless cleaner screen and, along the bottom, the
''' progress bar that System_Ninja.API.ChangeProgress moves.
''' </summary>
Module Program

    Sub Main()
        Application.EnableVisualStyles()
        Application.Run(main_window())
    End Sub

    Function main_window() As Form
        Dim window As New Form With {.Text = "Registry Cleaner", .ClientSize = New Size(603, 338)}
        System_Ninja.API.progress_bar = New ProgressBar With {.Dock = DockStyle.Bottom}
        window.Controls.Add(New RegistryCleaner With {.TopLevel = False, .Dock = DockStyle.Fill, .Visible = True})
        window.Controls.Add(System_Ninja.API.progress_bar)
        Return window
    End Function

End Module
