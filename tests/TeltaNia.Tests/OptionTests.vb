''' <summary>
''' Covers the options page opened from the cabinet. The first test shows that saving refuses a
''' memory amount above physical RAM and a javaw.exe path that does not exist. It then accepts a
''' path chosen through the file dialog and writes memory and javapath to settings.ini. The second
''' test turns on the theme download and shows that theme.xml is fetched from the site and kept
''' across a restart. Messages.Last() is read after each save because saves report their result in a
''' message box.
''' </summary>
Class OptionTests
    Public Shared Sub OptionsRefuseTooMuchMemoryAndAMissingJavaThenSave()
        File.WriteAllLines(Path.Combine(Data, "users.txt"), {"player1:secret1:150"})
        Using app As New Launcher()
            app.LogIn("player1", "secret1")
            app.Click("cp", "options")
            Check(app.Visible("op") And Not app.Visible("cp"), "options shown")
            Dim memory = CType(app.Control("op", "memory"), ListBox)
            CheckEqual("1024", memory.Text, "default memory")
            ' This adds one more than the physical memory in megabytes and selects it. For
            ' example, 8,589,934,592 bytes gives 8192 + 1 = 8193, which is just past the limit.
            memory.SelectedIndex = memory.Items.Add(CStr(My.Computer.Info.TotalPhysicalMemory \ 1024 \ 1024 + 1))
            app.Click("op", "saveBtn")
            CheckEqual("Вы указали слишком большое кол-во памяти ОЗУ", Messages.Last(), "memory above physical")
            ' A refused save leaves the stored value as it was.
            CheckEqual("1024", SettingsInit.Get("memory"), "memory kept")
            memory.Text = "2048"
            app.Type("op", "javaPath", Path.Combine(Root, "javaw.exe"))
            app.Click("op", "saveBtn")
            CheckEqual("Укажите верный путь к javaw.exe! Иначе приложение не запустится", Messages.Last(), "missing Java")
            ' The file dialog is given the Java path before javaBtn opens it, so browsing returns
            ' that path with no user input.
            AnswerFile(Harness.Field(Harness.Field(app.Manager, "op"), "fileDialog"), Java())
            app.Click("op", "javaBtn")
            CheckEqual(Java(), app.Control("op", "javaPath").Text, "browsed Java path")
            app.Click("op", "saveBtn")
            CheckEqual("Настройки успешно сохранены!", Messages.Last(), "saved")
            Dim saved As String = File.ReadAllText(Settings.mcpath & "settings.ini")
            Check(saved.Contains("memory=2048") And saved.Contains("javapath=" & Java()), "settings.ini: " & saved)
            ' Picking a server writes settings.ini at once, with no click on saveBtn.
            CType(app.Control("op", "serverList"), ComboBox).SelectedIndex = 2
            Check(File.ReadAllText(Settings.mcpath & "settings.ini").Contains("server=2"), "server stored at once")
            app.Click("op", "clearAuth")
            Check(String.IsNullOrEmpty(SettingsInit.Get("username")), "login cleared")
            app.Click("op", "backBtn")
            Check(app.Visible("cp") And Not app.Visible("op"), "back to the cabinet")
        End Using
    End Sub

    Public Shared Sub ThemeDownloadOptionFetchesTheSiteTheme()
        File.WriteAllLines(Path.Combine(Data, "users.txt"), {"player1:secret1:150"})
        ' The site copy differs from the bundled theme only in the login caption, so btnLogin's
        ' text shows which copy was read.
        File.WriteAllText(Path.Combine(Data, "theme.xml"), File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "theme.xml")).Replace("Войти", "Войти на сайт"))
        Settings.useDlTheme = True
        ' With no local theme.xml, the start has to take the theme from the site.
        File.Delete(Settings.mcpath & "theme.xml")
        Using app As New Launcher("javapath=" & Java())
            CheckEqual("Войти на сайт", app.Control("ap", "btnLogin").Text, "theme read from the site")
            app.LogIn("player1", "secret1")
            app.Click("cp", "options")
            Check(app.Control("op", "dlTheme").Visible, "option shown")
            CType(app.Control("op", "dlTheme"), CheckBox).Checked = True
            app.Click("op", "saveBtn")
            Check(File.ReadAllText(Settings.mcpath & "theme.xml").Contains("Войти на сайт"), "site theme downloaded")
            app.Click("op", "saveBtn")
        End Using
        ' The site copy is put back to the bundled text. After the restart, the site caption can
        ' then only come from the theme.xml that the earlier saves left on disk.
        File.WriteAllText(Path.Combine(Data, "theme.xml"), File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "theme.xml")))
        Using app As New Launcher(True)
            CheckEqual("Войти на сайт", app.Control("ap", "btnLogin").Text, "downloaded theme kept after another save")
        End Using
    End Sub
End Class
