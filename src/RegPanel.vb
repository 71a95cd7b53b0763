''' <summary>
''' Registration form. Enter in any of the three text boxes, or a click on regBtn, passes their text
''' to regIn, which validates it locally and then calls Util.RegNewUser. Every outcome, local or
''' from the server, appears through mesShow in the mes label, which stays hidden until the first
''' message. The backBtn label returns to the parent PanelManager through BackReg. Each control is
''' styled by name through Util.StyleTheme with "RegPanel" as the panel name.
''' </summary>
Class RegPanel
    Inherits ThemePanel
    Private username As TextBox
    Private passwd As TextBox
    Private repasswd As TextBox
    Private loginLabel As Label
    Private passLabel As Label
    Private repassLabel As Label
    Private backBtn As Label
    Private mes As Label
    Private regBtn As Button
    Public Sub New(ByVal parent As PanelManager)
        MyBase.New(parent, parent.Form.Size, 0, 0)
    End Sub
    Protected Overrides Sub InitChildrens()
        backGroundInit()
        usernameInit()
        passwdInit()
        repasswdInit()
        backBtnInit()
        regBtnInit()
        loginLabelInit()
        passLabelInit()
        repassLabelInit()
        mesLabelInit()
    End Sub
    Private Sub backGroundInit()
        Pane.BackgroundImage = My.Resources.reg
    End Sub
    Private Sub usernameInit()
        username = New TextBox
        StyleTheme(username, "username")
        username.BorderStyle = BorderStyle.None
        ' All three boxes cap input at 15 characters, so a login or password that passes regIn's
        ' checks is 4 to 15 characters long.
        username.MaxLength = 15
        AddHandler username.KeyDown, AddressOf usernameKeyDown
        Pane.Controls.Add(username)
    End Sub
    Private Sub passwdInit()
        passwd = New TextBox
        StyleTheme(passwd, "passwd")
        passwd.BorderStyle = BorderStyle.None
        passwd.MaxLength = 15
        passwd.UseSystemPasswordChar = True
        AddHandler passwd.KeyDown, AddressOf passwdKeyDown
        Pane.Controls.Add(passwd)
    End Sub
    Private Sub repasswdInit()
        repasswd = New TextBox
        repasswd.BorderStyle = BorderStyle.None
        StyleTheme(repasswd, "repasswd")
        repasswd.MaxLength = 15
        repasswd.UseSystemPasswordChar = True
        AddHandler repasswd.KeyDown, AddressOf repasswdKeyDown
        Pane.Controls.Add(repasswd)
    End Sub
    Private Sub backBtnInit()
        ' backBtn is a clickable Label rather than a Button, with a hand cursor to mark it as
        ' clickable.
        backBtn = New Label
        backBtn.AutoSize = True
        StyleTheme(backBtn, "backBtn")
        backBtn.Cursor = Cursors.Hand
        AddHandler backBtn.Click, AddressOf backBtnClick
        Pane.Controls.Add(backBtn)
    End Sub
    Private Sub regBtnInit()
        regBtn = New Button
        regBtn.FlatStyle = FlatStyle.System
        StyleTheme(regBtn, "regBtn")
        regBtn.UseVisualStyleBackColor = False
        AddHandler regBtn.Click, AddressOf regBtnClick
        Pane.Controls.Add(regBtn)
    End Sub
    Private Sub loginLabelInit()
        loginLabel = New Label
        loginLabel.AutoSize = True
        StyleTheme(loginLabel, "loginLabel")
        Pane.Controls.Add(loginLabel)
    End Sub
    Private Sub passLabelInit()
        passLabel = New Label
        passLabel.AutoSize = True
        StyleTheme(passLabel, "passLabel")
        Pane.Controls.Add(passLabel)
    End Sub
    Private Sub repassLabelInit()
        repassLabel = New Label
        repassLabel.AutoSize = True
        StyleTheme(repassLabel, "repassLabel")
        Pane.Controls.Add(repassLabel)
    End Sub
    Private Sub mesLabelInit()
        mes = New Label
        mes.AutoSize = True
        StyleTheme(mes, "mes")
        ' Hidden until regIn first reports an outcome; mesShow makes it visible each time it is
        ' called.
        mes.Visible = False
        Pane.Controls.Add(mes)
    End Sub
    Private Sub backBtnClick(sender As Object, e As EventArgs)
        Parent.BackReg()
    End Sub
    ''' <summary>
    ''' Each call replaces the previous text and colour, so only the latest outcome is ever shown.
    ''' </summary>
    Private Sub mesShow(text As String, color As Color)
        mes.Show()
        mes.ForeColor = color
        mes.Text = text
    End Sub
    Private Sub regBtnClick()
        regIn(username.Text, passwd.Text, repasswd.Text)
    End Sub
    ''' <summary>
    ''' Enter in any of the three boxes submits the form exactly as the button does.
    ''' </summary>
    Private Sub usernameKeyDown(sender As Object, e As KeyEventArgs)
        If e.KeyCode = Keys.Enter Then
            Call regBtnClick()
        End If
    End Sub
    Private Sub passwdKeyDown(sender As Object, e As KeyEventArgs)
        If e.KeyCode = Keys.Enter Then
            Call regBtnClick()
        End If
    End Sub
    Private Sub repasswdKeyDown(sender As Object, e As KeyEventArgs)
        If e.KeyCode = Keys.Enter Then
            Call regBtnClick()
        End If
    End Sub

    Private Sub StyleTheme(ByVal control As Control, ByVal controlName As String, Optional useFontBackColorAndText As Boolean = True)
        Util.StyleTheme("RegPanel", control, controlName, useFontBackColorAndText)
    End Sub

    ''' <summary>
    ''' Checks run in order and stop at the first failure. Mismatched passwords are tested first, so
    ''' an empty password against a filled repeat reports a mismatch rather than empty fields.
    ''' Lengths below 4 are rejected, so "abc" fails and "abcd" passes. The checks read the text
    ''' boxes directly, while RegNewUser receives the parameters, which regBtnClick fills from the
    ''' same boxes.
    ''' </summary>
    Private Sub regIn(ByVal login As String, ByVal pass As String, ByVal repass As String)
        If (passwd.Text <> repasswd.Text) Then
            mesShow("Введенные пароли не совпадают.", Color.Red)
        ElseIf (username.Text = "" Or passwd.Text = "" Or repasswd.Text = "") Then
            mesShow("Заполните все поля регистрации.", Color.Red)
        ElseIf (username.Text.Length < 4 Or passwd.Text.Length < 4 Or repasswd.Text.Length < 4) Then
            mesShow("Логин и пароли должны быть > 4 симв.", Color.Red)
        Else
            ' Each handled RegResult maps to one message, red for failures and green for REG_OK.
            ' Any other value leaves the message as it was.
            Select Case (Util.RegNewUser(login, pass, repass))
                Case RegResult.REG_ERR_SPACES
                    mesShow("Установите английскую раскладку.", Color.Red)
                    Return
                Case RegResult.REG_EXISTS
                    mesShow("Введенный аккаунт уже существует!", Color.Red)
                    Return
                Case RegResult.REG_ERROR
                    mesShow("Получена ошибка. Настройте веб-часть.", Color.Red)
                    Return
                Case RegResult.REG_NOT_RESPONSE
                    mesShow("Сервер регистрации не отвечает", Color.Red)
                    Return
                Case RegResult.REG_OK
                    mesShow("Регистрация нового пользователя успешна!", Color.Green)
                    Return
            End Select
        End If
    End Sub
End Class
