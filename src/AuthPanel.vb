Imports System.Windows.Forms
Imports System.Drawing

''' <summary>
''' Builds a launcher's login screen: themed text boxes, labels, a mode drop-down and buttons placed
''' on the inherited Pane over a background image. InitChildrens creates the controls, and Show
''' refills the saved username, password and remember flag each time the panel appears. Enter in
''' either field, or the login button, validates input, checks it with Util.CheckLogInPass and on
''' success saves it, then either hands over to the parent manager or starts the game. Choosing the
''' offline mode swaps the login button for a play button that launches directly. The _rememberLP
''' flag links the checkbox, the start parameters and SaveLoginPass.
''' </summary>
Class AuthPanel : Inherits ThemePanel
    Private username, password As TextBox
    Private remember As CheckBox
    Private offline As ComboBox
    Private btnLogin, btnPlay, btnReg As Button
    Private mes As Label
    Private useLabel, passLabel, logotype As Label
    ''' <summary>
    ''' Mirrors the remember checkbox, and decides in SaveLoginPass whether the password is stored
    ''' or replaced with an empty string.
    ''' </summary>
    Private _rememberLP As Boolean
    Sub New(parent As PanelManager)
        ' The panel takes the full size of the owning form.
        MyBase.New(parent, parent.Form.Size)
    End Sub
    ''' <summary>
    ''' Each control gets its look from the theme entry named by its string key. In WinForms,
    ''' controls added to Pane earlier sit above later ones where they overlap, so this order sets
    ''' the stacking.
    ''' </summary>
    Protected Overrides Sub InitChildrens()
        logotypeInit()
        usernameInit()
        passwordInit()
        rememberInit()
        offlineInit()
        btnLoginInit()
        btnPlayInit()
        btnRegInit()
        mesInit()
        useLabelInit()
        passLabelInit()
        backGroundInit()
    End Sub
    Private Sub logotypeInit()
        logotype = New Label
        logotype.AutoSize = True
        StyleTheme(logotype, "logotype")
        logotype.Text = Settings.launcherName
        Pane.Controls.Add(logotype)
    End Sub
    Private Sub usernameInit()
        username = New TextBox
        username.AllowDrop = True
        username.AutoCompleteMode = AutoCompleteMode.Suggest
        username.BorderStyle = BorderStyle.None
        StyleTheme(username, "username")
        username.HideSelection = False
        username.MaxLength = 15
        username.TabIndex = 3
        AddHandler username.KeyDown, AddressOf username_KeyDown
        Pane.Controls.Add(username)
    End Sub
    Private Sub passwordInit()
        password = New TextBox
        password.BorderStyle = BorderStyle.None
        StyleTheme(password, "password")
        password.MaxLength = 15
        password.TabIndex = 4
        password.UseSystemPasswordChar = True
        AddHandler password.KeyDown, AddressOf password_KeyDown
        Pane.Controls.Add(password)
    End Sub
    Private Sub rememberInit()
        remember = New CheckBox
        StyleTheme(remember, "remember")
        remember.AutoSize = True
        remember.TabIndex = 8
        remember.UseVisualStyleBackColor = False
        AddHandler remember.CheckedChanged, AddressOf remember_CheckedChanged
        Pane.Controls.Add(remember)
    End Sub
    ''' <summary>
    ''' Index meanings are relied on elsewhere: 0 opens the logged-in view, 1 plays right after
    ''' login, and 2 is offline. Without Settings.useOffline only indexes 0 and 1 exist.
    ''' </summary>
    Private Sub offlineInit()
        offline = New ComboBox
        offline.Items.AddRange(New Object() {
            "Войти в кабинет",
            "Сразу играть",
            "Оффлайн"
        })
        If Not Settings.useOffline Then
            offline.Items.RemoveAt(2)
        End If
        offline.DropDownStyle = ComboBoxStyle.DropDownList
        StyleTheme(offline, "offline")
        ' The index is set before the handler is attached, so the initial selection does not run
        ' CheckOfflineMode.
        offline.SelectedIndex = 0
        AddHandler offline.SelectedIndexChanged, AddressOf offline_IndexChanged
        Pane.Controls.Add(offline)
    End Sub
    Private Sub btnLoginInit()
        btnLogin = New Button
        StyleTheme(btnLogin, "btnLogin")
        btnLogin.Visible = True
        AddHandler btnLogin.Click, Sub() LogIn()
        Pane.Controls.Add(btnLogin)
    End Sub
    Private Sub btnPlayInit()
        btnPlay = New Button
        btnPlay.Visible = False
        StyleTheme(btnPlay, "btnPlay")
        AddHandler btnPlay.Click, AddressOf btnPlay_Click
        Pane.Controls.Add(btnPlay)
    End Sub
    Private Sub btnRegInit()
        btnReg = New Button
        StyleTheme(btnReg, "btnReg")
        AddHandler btnReg.Click, AddressOf regBtn_Click
        ' The button is created and wired even when it is not shown, so CheckOfflineMode can still
        ' toggle its Enabled state.
        If Settings.useReg Then
            Pane.Controls.Add(btnReg)
        End If
    End Sub
    Private Sub mesInit()
        mes = New Label
        mes.AutoSize = True
        StyleTheme(mes, "mes")
        mes.Visible = False
        Pane.Controls.Add(mes)
    End Sub
    Private Sub useLabelInit()
        useLabel = New Label
        useLabel.AutoSize = True
        StyleTheme(useLabel, "useLabel")
        Pane.Controls.Add(useLabel)
    End Sub
    Private Sub passLabelInit()
        passLabel = New Label
        passLabel.AutoSize = True
        StyleTheme(passLabel, "passLabel")
        Pane.Controls.Add(passLabel)
    End Sub
    Private Sub backGroundInit()
        Pane.BackgroundImage = My.Resources.auth
    End Sub
    Private Sub offline_IndexChanged(sender As Object, e As EventArgs)
        ' Only index 2 counts as offline. Selecting 1 keeps the login form active, since it still
        ' needs credentials.
        CheckOfflineMode(offline.SelectedIndex <> 0 AndAlso offline.SelectedIndex <> 1)
    End Sub
    ''' <summary>
    ''' True hides login, shows play and locks the credential inputs. False restores them, also
    ''' enables the mode box and puts focus in the username field.
    ''' </summary>
    Private Sub CheckOfflineMode(mode As Boolean)
        If mode Then
            btnLogin.Visible = False
            btnPlay.Visible = True
            btnReg.Enabled = False
            username.Enabled = False
            password.Enabled = False
            remember.Enabled = False
        Else
            btnLogin.Visible = True
            btnPlay.Visible = False
            btnReg.Enabled = True
            remember.Enabled = True
            username.Enabled = True
            password.Enabled = True
            offline.Enabled = True
            username.Focus()
        End If
    End Sub
    Private Sub regBtn_Click(sender As Object, e As EventArgs)
        If Settings.goRegLink Then
            Process.Start(Settings.siteLink)
        Else
            Parent.GoReg()
        End If
    End Sub
    Private Sub remember_CheckedChanged(sender As Object, e As EventArgs)
        SetSaveLoginPass(remember.Checked)
    End Sub
    ''' <summary>
    ''' Writes the flag to settings at once on every toggle. SaveLoginPass writes it again after a
    ''' successful login.
    ''' </summary>
    Private Sub SetSaveLoginPass(mode As Boolean)
        _rememberLP = mode
        If mode Then
            SettingsInit.Set("saveloginpass", "1")
        Else
            SettingsInit.Set("saveloginpass", "0")
        End If
    End Sub
    Private Sub username_KeyDown(sender As Object, e As KeyEventArgs)
        If e.KeyData = Keys.Enter Then
            LogIn()
        End If
    End Sub
    Private Sub password_KeyDown(sender As Object, e As KeyEventArgs)
        If e.KeyData = Keys.Enter Then
            LogIn()
        End If
    End Sub
    Private Sub btnPlay_Click(sender As Object, e As EventArgs)
        Dim useGuard As Boolean = True
        ' With offline mode (index 2) both guard arguments are False. Any other index passes True
        ' to both.
        If offline.SelectedIndex = 2 Then
            useGuard = False
        End If
        Util.Launch("MineCraft", useGuard, useGuard)
    End Sub
    Private Sub mesShow(ByVal text As String, ByVal color As Color)
        mes.Show()
        mes.ForeColor = color
        mes.Text = text
    End Sub
    Private Sub StyleTheme(ByVal control As Control, ByVal controlName As String, Optional ByVal useFontBackColorAndText As Boolean = True)
        Util.StyleTheme("AuthPanel", control, controlName, useFontBackColorAndText)
    End Sub
    ''' <summary>
    ''' The username is always stored. With remember off, the stored password is overwritten with an
    ''' empty string, so a previously saved one is cleared.
    ''' </summary>
    Private Sub SaveLoginPass()
        SettingsInit.Set("username", username.Text)
        SettingsInit.Set("password", If(_rememberLP, password.Text, ""))
        SettingsInit.Set("saveloginpass", If(_rememberLP, "1", "0"))
    End Sub
    ''' <summary>
    ''' The login is checked before the password, so only one message shows and focus goes to the
    ''' first empty field. Each result code maps to a red message. An old version also opens the
    ''' site link.
    ''' </summary>
    Private Sub LogIn(ByVal login As String, ByVal pass As String)
        If login = "" Then
            mesShow("Заполните поле логина", Color.Red)
            username.Focus()
        ElseIf pass = "" Then
            mesShow("Заполните поле пароля", Color.Red)
            password.Focus()
        Else
            Select Case Util.CheckLogInPass(login, pass, False)
                Case PostResult.LGR_NOT_MATCH
                    mesShow("Неправильный логин или пароль!", Color.Red)
                Case PostResult.LGR_OLD_VERSION
                    mesShow("Старая версия лаунчера. Обновите его.", Color.Red)
                    Process.Start(Settings.siteLink)
                Case PostResult.LGR_NOT_RESPONSE
                    mesShow("Сервер авторизации не отвечает", Color.Red)
                Case PostResult.LGR_ERROR
                    mesShow("Получена ошибка. Настройте веб-часть.", Color.Red)
                Case PostResult.LGR_SUCCESS
                    SaveLoginPass()
                    ' Index 0 goes to the parent's logged-in view. Indexes 1 and 2 launch
                    ' immediately using the global guard setting.
                    If offline.SelectedIndex = 0 Then
                        Parent.LoggedIn()
                    Else
                        ' Any exception from launching sends the user to the parent's download
                        ' step instead.
                        Try
                            Util.Launch("MineCraft", Settings.useGuard, True)
                        Catch
                            Parent.Download()
                        End Try
                    End If
            End Select
        End If
    End Sub
    Private Sub LogIn()
        LogIn(username.Text, password.Text)
    End Sub
    Protected Overrides Sub SetStartParams()
        username.Text = SettingsInit.Get("username")
        password.Text = SettingsInit.Get("password")
        ' Any stored value other than empty or "0" checks the box; for example "1" gives True.
        ' Changing Checked raises CheckedChanged, which writes the flag back through
        ' SetSaveLoginPass.
        remember.Checked = Not (SettingsInit.Get("saveloginpass") = "" OrElse SettingsInit.Get("saveloginpass") = "0")
        ' Set directly because CheckedChanged fires only when the value actually changes, leaving
        ' the field stale otherwise.
        _rememberLP = remember.Checked
    End Sub
    Overrides Sub Show()
        MyBase.Show()
        ' Runs after the base Show, so every time the panel is shown the fields are reloaded from
        ' settings, replacing any unsaved typing.
        SetStartParams()
    End Sub
End Class
