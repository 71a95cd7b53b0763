''' <summary>
''' Walks the registration page through each of its messages. The register lambda fills the three
''' fields, clicks regBtn and returns the mes label. The inputs are chosen so that each breaks
''' exactly one rule: mismatched passwords, an empty login, a three-letter login, a non-Latin login,
''' and an existing account. One valid sign-up then follows. The web part is made to fail by putting
''' a directory where users.txt was, and the Finally block puts the file back for later tests.
''' </summary>
Class RegTests
    Public Shared Sub RegistrationChecksFieldsThenRegistersThroughTheWebPart()
        File.WriteAllLines(Path.Combine(Data, "users.txt"), {"player1:secret1:150"})
        ' With goRegLink False, btnReg is expected to open the rp page.
        Settings.goRegLink = False
        Using app As New Launcher()
            app.Click("ap", "btnReg")
            Check(app.Visible("rp") And Not app.Visible("ap"), "registration page shown")
            Dim register = Function(user As String, password As String, repeat As String) As String
                               app.Type("rp", "username", user)
                               app.Type("rp", "passwd", password)
                               app.Type("rp", "repasswd", repeat)
                               CType(app.Control("rp", "regBtn"), Button).PerformClick()
                               Return app.Control("rp", "mes").Text
                           End Function
            CheckEqual("Введенные пароли не совпадают.", register("newbie", "secret2", "secret3"), "mismatch")
            CheckEqual("Заполните все поля регистрации.", register("", "secret2", "secret2"), "empty field")
            CheckEqual("Логин и пароли должны быть > 4 симв.", register("abc", "secret2", "secret2"), "short field")
            CheckEqual("Установите английскую раскладку.", register("игрок", "secret2", "secret2"), "bad input")
            CheckEqual("Введенный аккаунт уже существует!", register("player1", "secret2", "secret2"), "exists")
            CheckEqual("Регистрация нового пользователя успешна!", register("newbie", "secret2", "secret2"), "registered")
            ' A new account is stored with a balance of 0.
            Check(File.ReadAllText(Path.Combine(Data, "users.txt")).Contains("newbie:secret2:0"), "user stored")
            File.Move(Path.Combine(Data, "users.txt"), Path.Combine(Data, "users.bak"))
            ' A directory with the account file's name replaces the file.
            Directory.CreateDirectory(Path.Combine(Data, "users.txt"))
            Try
                CheckEqual("Получена ошибка. Настройте веб-часть.", register("other1", "secret2", "secret2"), "web part error")
            Finally
                Directory.Delete(Path.Combine(Data, "users.txt"))
                File.Move(Path.Combine(Data, "users.bak"), Path.Combine(Data, "users.txt"))
            End Try
            ' The same input fails for a different reason when the web part does not answer.
            WithWebPartDown(Sub() CheckEqual("Сервер регистрации не отвечает", register("other1", "secret2", "secret2"), "no response"))
            app.Click("rp", "backBtn")
            Check(app.Visible("ap") And Not app.Visible("rp"), "back returns to login")
        End Using
    End Sub
End Class
