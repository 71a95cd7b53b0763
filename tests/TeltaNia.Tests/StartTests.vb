''' <summary>
''' Starts the launcher with an empty settings.ini and checks the window title, the icon, that the
''' login page is the only one of the six panes shown, and that the themed caption comes from
''' theme.xml written into the launcher folder.
''' </summary>
Class StartTests
    Public Shared Sub StartShowsLoginPageWithTitleAndIcon()
        Using app As New Launcher()
            CheckEqual("GallaVel Launcher by NightOwl", app.Form.Text, "window title")
            Check(app.Form.Icon IsNot Nothing, "window icon")
            Check(app.Visible("ap"), "login page shown")
            For Each page In {"rp", "cp", "op", "dp", "rs"}
                Check(Not app.Visible(page), page & " hidden")
            Next
            ' Six controls are expected: one pane for each page.
            CheckEqual(6, app.Form.Controls.Count, "pages on the window")
            CheckEqual("Войти", app.Control("ap", "btnLogin").Text, "themed caption")
            Check(File.Exists(Settings.mcpath & "theme.xml"), "theme written to the launcher folder")
        End Using
    End Sub
End Class
