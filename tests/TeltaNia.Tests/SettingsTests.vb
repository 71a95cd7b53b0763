''' <summary>
''' Checks SettingsInit directly against files under Root and through a full launcher start. The
''' first test covers comments, malformed lines, key case and spaces, defaults, a missing file, and
''' a save-and-reload cycle. The second test answers the debug prompt first No, then Yes, and reads
''' log.txt.
''' </summary>
Class SettingsTests
    Public Shared Sub SettingsFileLoadsDefaultsCommentsAndSaves()
        Dim file As String = Path.Combine(Root, "other.ini")
        ' The lines are a ### comment, a key with spaces and mixed case, and a line with no equals
        ' sign.
        IO.File.WriteAllLines(file, {"### comment=1", "Memory = 2048", "broken line"})
        Check(SettingsInit.LoadSettings(file), "file read")
        CheckEqual("2048", SettingsInit.Get("MEMORY"), "value with spaces and any case")
        CheckEqual("0", SettingsInit.Get("dltheme"), "default")
        CheckEqual("", SettingsInit.Get("comment"), "comment skipped")
        SettingsInit.Save(file)
        ' Loading a missing file falls back to the defaults, so memory becomes 1024 instead of
        ' staying 2048.
        SettingsInit.LoadSettings(Path.Combine(Root, "missing.ini"))
        CheckEqual("1024", SettingsInit.Get("memory"), "defaults without a file")
        SettingsInit.LoadSettings(file)
        CheckEqual("2048", SettingsInit.Get("memory"), "saved and read again")
    End Sub

    Public Shared Sub DebugAsksAtStartAndLogsWithoutTheSession()
        File.WriteAllLines(Path.Combine(Data, "users.txt"), {"player1:secret1:150"})
        Settings.debug = True
        File.Delete(Settings.mcpath & "log.txt")
        ' The queued answer refuses the debug prompt, so no page is shown.
        Answers.Enqueue(DialogResult.No)
        Using app As New Launcher()
            Check(Messages(0).StartsWith("Вы включили режим Debug."), "confirmation: " & Messages(0))
            Check(Not app.Visible("ap"), "no page when refused")
        End Using
        Answers.Enqueue(DialogResult.Yes)
        Using app As New Launcher()
            Check(app.Visible("ap"), "login page when confirmed")
            app.LogIn("player1", "secret1")
            Check(app.Visible("cp"), "debug login")
        End Using
        Dim log As String = File.ReadAllText(Settings.mcpath & "log.txt")
        ' The logged answer shows the version and balance, with the session masked as ***.
        Check(log.Contains("Получен раскодированный ответ... " & Settings.version & ":***:150"), "log: " & log)
    End Sub
End Class
