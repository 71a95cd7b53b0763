''' <summary>
''' Drives the login page through Launcher the way a user would. Each test writes a users.txt in the
''' data folder holding one account as user:password:balance, starts a fresh launcher, fills in the
''' page's fields and clicks, then reads which pane is visible, the mes label or the settings. The
''' Launcher constructor clears the settings held in memory, so each start sees only the
''' settings.ini it was given. Launcher(True) reopens the file that the previous run left.
''' </summary>
Class LoginTests
    Public Shared Sub LoginOpensCabinetWithGreetingAndBalance()
        File.WriteAllLines(Path.Combine(Data, "users.txt"), {"player1:secret1:150"})
        Using app As New Launcher()
            app.LogIn("player1", "secret1")
            Check(app.Visible("cp") And Not app.Visible("ap"), "cabinet shown")
            CheckEqual("Привет, player1", app.Control("cp", "helloLabel").Text, "greeting")
            ' The 150 stored as the third field of the users.txt line is shown in the cabinet as
            ' "$150".
            CheckEqual("$150", app.Control("cp", "money").Text, "balance")
            ' A successful login leaves the user name in the settings as well as opening the
            ' cabinet.
            CheckEqual("player1", SettingsInit.Get("username"), "saved login")
            app.Click("cp", "exitBtn")
            Check(app.Visible("ap") And Not app.Visible("cp"), "exit returns to login")
        End Using
    End Sub

    Public Shared Sub LoginMessagesForEmptyFieldsWrongPasswordAndNoWebPart()
        File.WriteAllLines(Path.Combine(Data, "users.txt"), {"player1:secret1:150"})
        Using app As New Launcher()
            ' This is a lambda and not a stored string, because the label changes after every
            ' attempt and each check needs the current text.
            Dim message = Function() app.Control("ap", "mes").Text
            ' The password here is the right one, so the message can only come from the empty
            ' login field.
            app.LogIn("", "secret1")
            CheckEqual("Заполните поле логина", message(), "empty login")
            app.LogIn("player1", "")
            CheckEqual("Заполните поле пароля", message(), "empty password")
            app.LogIn("player1", "wrong")
            CheckEqual("Неправильный логин или пароль!", message(), "wrong password")
            ' With the web part down, the first attempt gets no answer at all. A listener then
            ' serves one HTML error page on the same port, which gives the second message.
            WithWebPartDown(Sub()
                                app.LogIn("player1", "secret1")
                                CheckEqual("Сервер авторизации не отвечает", message(), "web part down")
                                Using page As New Net.HttpListener
                                    page.Prefixes.Add("http://*:" & WebPort & "/")
                                    page.Start()
                                    ' BeginGetContext is called only once, so the listener serves
                                    ' just the login request sent below. The Using block stops the
                                    ' listener after that request.
                                    page.BeginGetContext(Sub(result)
                                                             Dim answer = Text.Encoding.UTF8.GetBytes("<html><body>Fatal error</body></html>")
                                                             Dim response = page.EndGetContext(result).Response
                                                             response.OutputStream.Write(answer, 0, answer.Length)
                                                             response.Close()
                                                         End Sub, Nothing)
                                    app.LogIn("player1", "secret1")
                                End Using
                                CheckEqual("Получена ошибка. Настройте веб-часть.", message(), "an error page for an answer")
                            End Sub)
            ' None of these failures moves the user away from the login page.
            Check(app.Visible("ap"), "still on the login page")
        End Using
    End Sub

    Public Shared Sub RememberMeFillsTheLoginPageAtNextStart()
        File.WriteAllLines(Path.Combine(Data, "users.txt"), {"player1:secret1:150"})
        Using app As New Launcher()
            ' The box is ticked before logging in, so the check below finds the password written
            ' in plain form into settings.ini.
            CType(app.Control("ap", "remember"), CheckBox).Checked = True
            app.LogIn("player1", "secret1")
        End Using
        Check(File.ReadAllText(Settings.mcpath & "settings.ini").Contains("password=secret1"), "password stored")
        ' True skips rewriting settings.ini, so this start reads what the first run saved.
        Using app As New Launcher(True)
            CheckEqual("player1", app.Control("ap", "username").Text, "login prefilled")
            CheckEqual("secret1", app.Control("ap", "password").Text, "password prefilled")
            Check(CType(app.Control("ap", "remember"), CheckBox).Checked, "remember stays checked")
        End Using
    End Sub
End Class
