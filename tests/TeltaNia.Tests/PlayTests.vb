''' <summary>
''' Checks how the launcher starts Java. Each run is detected through the lines of javaw.log under
''' Root: a test counts them, clicks play, waits for the count to grow, then reads the last line as
''' the command line. InstallClient puts the reference jars into the server's bin folder, because
''' the jar check runs before Java is started. The tests cover offline play, online play with the
''' session, finding Java through JAVA_HOME, and refusals for a changed jar or no Java.
''' </summary>
Class PlayTests
    Private Shared Function JavaRuns() As String()
        Dim log As String = Path.Combine(Root, "javaw.log")
        ' A missing log counts as zero runs, so the first comparison still works.
        Return If(File.Exists(log), File.ReadAllLines(log), New String() {})
    End Function

    Private Shared Sub InstallClient()
        Dim local As String = Settings.mcpath & "PD - Industrial/bin/"
        Directory.CreateDirectory(local)
        For Each jar In Directory.GetFiles(Client)
            ' Overwriting restores a jar that an earlier step changed.
            File.Copy(jar, local & Path.GetFileName(jar), True)
        Next
    End Sub

    Public Shared Sub OfflinePlayStartsJavaWithTheSavedNameAndNoSession()
        Using app As New Launcher("username=walker", "javapath=" & Java())
            ' Index 2 is offline play. It disables both fields, hides the login button, and plays
            ' under the name saved in settings.ini.
            CType(app.Control("ap", "offline"), ComboBox).SelectedIndex = 2
            Check(Not app.Control("ap", "username").Enabled And Not app.Control("ap", "password").Enabled, "fields disabled")
            Check(Not app.Control("ap", "btnLogin").Visible, "login button hidden")
            Dim before = JavaRuns().Length
            CType(app.Control("ap", "btnPlay"), Button).PerformClick()
            WaitFor(Function() JavaRuns().Length > before)
            Dim run = JavaRuns().Last()
            ' The offline command line ends with the saved name followed by 123456.
            Check(run.EndsWith("net.minecraft.client.Minecraft walker 123456"), "offline command line: " & run)
            Check(run.Contains("PD - Industrial/bin/minecraft.jar"), "client jar on the class path: " & run)
        End Using
    End Sub

    Public Shared Sub PlayFindsTheInstalledJavaWhenThePathIsNotSet()
        ' With useJavaPath off and no javapath line, the launcher must find javaw.exe itself. The
        ' copy placed under JAVA_HOME\bin is the only one it can find.
        Settings.useJavaPath = False
        Dim home As String = Path.Combine(Root, "jre")
        Directory.CreateDirectory(Path.Combine(home, "bin"))
        File.Copy(Java(), Path.Combine(home, "bin", "javaw.exe"), True)
        Environment.SetEnvironmentVariable("JAVA_HOME", home)
        Using app As New Launcher("username=walker")
            CType(app.Control("ap", "offline"), ComboBox).SelectedIndex = 2
            Dim before = JavaRuns().Length
            CType(app.Control("ap", "btnPlay"), Button).PerformClick()
            WaitFor(Function() JavaRuns().Length > before)
            Check(JavaRuns().Last().EndsWith("walker 123456"), "started from JAVA_HOME")
        End Using
    End Sub

    Private Shared Function Session() As String
        ' Util keeps the session in a private static field as colon-separated text. The part at
        ' index 1 is what the command line ends with; for example, "a:b:c" gives "b".
        Dim answer = GetType(Util).GetField("sess", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).GetValue(Nothing)
        Return CStr(answer).Split(":"c)(1)
    End Function

    Public Shared Sub PlayAtOnceChecksTheGuardThenStartsJavaWithTheSession()
        File.WriteAllLines(Path.Combine(Data, "users.txt"), {"player1:secret1:150"})
        InstallClient()
        Using app As New Launcher("javapath=" & Java())
            Dim before = JavaRuns().Length
            ' Mode 1 starts the game right after login, so no cabinet click is needed.
            app.LogIn("player1", "secret1", 1)
            WaitFor(Function() JavaRuns().Length > before)
            ' The text is cut from the first "net.", which drops the Java options and the class
            ' path.
            CheckEqual("net.minecraft.client.Minecraft player1 " & Session(), JavaRuns().Last().Substring(JavaRuns().Last().IndexOf("net.")), "command line")
        End Using
    End Sub

    Public Shared Sub PlayRefusesAChangedJarAndAMissingJava()
        File.WriteAllLines(Path.Combine(Data, "users.txt"), {"player1:secret1:150"})
        InstallClient()
        ' Appending text changes lwjgl.jar's content, so the jar check refuses to start and no
        ' Java run is logged.
        File.AppendAllText(Settings.mcpath & "PD - Industrial/bin/lwjgl.jar", "patched")
        Using app As New Launcher("javapath=" & Java())
            app.LogIn("player1", "secret1")
            Dim before = JavaRuns().Length
            app.Click("cp", "btnPlay")
            WaitFor(Function() Messages.Count > 0)
            Check(Messages(0).StartsWith("Невозможно запустить клиент на сервере PD - Industrial"), "guard message: " & Messages(0))
            CheckEqual(before, JavaRuns().Length, "Java runs")
            ' The jars are restored before javapath is cleared, so the second refusal can only
            ' come from the missing Java.
            InstallClient()
            SettingsInit.Set("javapath", "")
            app.Click("cp", "btnPlay")
            WaitFor(Function() Messages.Count > 1)
            Check(Messages(1).StartsWith("Не удалось найти Java."), "no Java message: " & Messages(1))
            CheckEqual(before, JavaRuns().Length, "Java runs")
        End Using
    End Sub
End Class
