''' <summary>
''' Checks the client update on the options page. The first test shows that only differing files of
''' the selected server are downloaded: lwjgl.jar has matching content but an old date and is left
''' alone, while minecraft.jar holding "old client" is replaced. The second test writes its own
''' update list, and the Finally block deletes it. That list has a path that climbs out of the
''' client folder, a download that does not exist, and a web part that does not answer.
''' </summary>
Class UpdateTests
    Public Shared Sub UpdateLoadsOnlyChangedFilesOfTheChosenServer()
        File.WriteAllLines(Path.Combine(Data, "users.txt"), {"player1:secret1:150"})
        Dim local As String = Settings.mcpath & "PD - Industrial/bin/"
        ' The folder is recreated empty, so it holds only the two files prepared below.
        If Directory.Exists(local) Then Directory.Delete(local, True)
        Directory.CreateDirectory(local)
        File.Copy(Path.Combine(Client, "lwjgl.jar"), local & "lwjgl.jar")
        ' The old date shows whether the file is rewritten, since an untouched copy keeps it.
        File.SetLastWriteTime(local & "lwjgl.jar", New Date(2000, 1, 1))
        File.WriteAllText(local & "minecraft.jar", "old client")
        Using app As New Launcher("server=1")
            app.LogIn("player1", "secret1")
            app.Click("cp", "options")
            ' settings.ini chose server 1, and picking index 0 here shows the update follows the
            ' list selection.
            CType(app.Control("op", "serverList"), ComboBox).SelectedIndex = 0
            app.Click("op", "update")
            ' The update hides op while it runs, so its return means the update has finished.
            WaitFor(Function() app.Visible("op"))
            CheckEqual("Обновление клиента завершено.", Messages.Last(), "update message")
            For Each jar In Directory.GetFiles(Client)
                Check(File.ReadAllBytes(jar).SequenceEqual(File.ReadAllBytes(local & Path.GetFileName(jar))), Path.GetFileName(jar) & " updated")
            Next
            CheckEqual(New Date(2000, 1, 1), File.GetLastWriteTime(local & "lwjgl.jar"), "unchanged file not loaded again")
            app.Click("op", "update")
            WaitFor(Function() app.Visible("op"))
            ' A second run finds every file matching and has nothing to load.
            CheckEqual("Нечего загружать!!!", Messages.Last(), "all files match")
        End Using
    End Sub

    Public Shared Sub UpdateRefusesPathsOutsideTheClientFolderAndReportsFailures()
        File.WriteAllLines(Path.Combine(Data, "users.txt"), {"player1:secret1:150"})
        Dim list As String = Path.Combine(Data, "update_PD - Industrial.upd")
        ' Each list entry is a source, [cell], a number, [cell], and a target path inside the
        ' server folder. "/../../outside.jar" climbs out of that folder, so the entry is skipped
        ' and nothing is left to load.
        File.WriteAllText(list, "http://forum.gameportal.example/clients/PD%20-%20Industrial/bin/lwjgl.jar[cell]0[cell]/../../outside.jar" & vbCrLf)
        Try
            Using app As New Launcher()
                app.LogIn("player1", "secret1")
                app.Click("cp", "options")
                app.Click("op", "update")
                WaitFor(Function() app.Visible("op"))
                CheckEqual("Нечего загружать!!!", Messages.Last(), "outside path refused")
                Check(Not File.Exists(Settings.mcpath & "outside.jar"), "nothing written outside")
                ' The target path is valid, but the source file does not exist, so the update ends
                ' with an error report.
                File.WriteAllText(list, "http://forum.gameportal.example/clients/PD%20-%20Industrial/bin/missing.jar[cell]0[cell]/bin/missing.jar" & vbCrLf)
                app.Click("op", "update")
                WaitFor(Function() app.Visible("op"))
                Check(Messages.Last().StartsWith("Обновление клиента завершено с ошибками:"), "failed download reported: " & Messages.Last())
                WithWebPartDown(Sub()
                                    app.Click("op", "update")
                                    WaitFor(Function() app.Visible("op"))
                                End Sub)
                Check(Messages.Last().StartsWith("Не удалось загрузить список обновлений:"), "unreachable list reported: " & Messages.Last())
            End Using
        Finally
            File.Delete(list)
        End Try
    End Sub
End Class
