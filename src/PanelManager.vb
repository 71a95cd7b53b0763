''' <summary>
''' Creates every page and switches between them. Each switch hides one page and shows another, so
''' at most one page is visible.
''' </summary>
Class PanelManager
    'Класс, управляющий панелями. Здесь объявлены все объекты страниц заново

    'Подкласс авторизации
    Private ap As AuthPanel

    'Подкласс панели личного кабинета
    Private cp As CabinetPanel

    'Подкласс панели регистрации
    Private rp As RegPanel

    'Подкласс загрузки файлов
    Private dp As DownloadPanel

    'Класс настроек
    Private op As OptionPanel

    'Класс рандомного скина
    Private rs As RandomSkin

    Private privateForm As Main
    Public Property Form As Main
        Get
            Return privateForm
        End Get
        Private Set(ByVal value As Main)
            privateForm = value
        End Set
    End Property
    Private timer As New Timer
    Sub New(ByVal form As Main)
        'Инициализатор панели классов
        '================================================
        IO.Directory.CreateDirectory(Settings.mcpath)
        SettingsInit.LoadSettings(Nothing) ' Инициализируем настройки
        ' Settings are loaded first because the page constructors read them; OptionPanel calls
        ' read while it is being built.
        Me.Form = form
        ap = New AuthPanel(Me)

        rp = New RegPanel(Me)

        cp = New CabinetPanel(Me)

        op = New OptionPanel(Me)

        dp = New DownloadPanel(Me)

        rs = New RandomSkin(Me)
    End Sub

#Region "Вызовы методов страниц (Авторизация, регистрация, кабинет, настройки, скачка)"
    Public Sub LoggedIn()
        'Стр.авторизации -> Лк
        ap.Hide()
        cp.Show()
    End Sub

    Public Sub LoggedOut()
        'лк -> Ст.авторизации
        cp.Hide()
        ap.Show()
    End Sub

    Public Sub FromOp()
        'Настройки -> ЛК
        op.Hide()
        cp.Show()
    End Sub

    Public Sub BackReg()
        'Стр.регистрации -> стр.авторизации
        rp.Hide()
        ap.Show()
    End Sub

    Public Sub GoReg()
        'стр.авторизации -> стр.регистрации
        ap.Hide()
        rp.Show()
    End Sub

    Public Sub Options()
        'лк -> настройки
        cp.Hide()
        op.Show()
    End Sub

    Public Sub GoRand()
        'лк -> рандомный скин
        cp.Hide()
        rs.Show()
    End Sub

    Public Sub FromRand()
        'рандомный скин -> лк
        rs.Hide()
        cp.Show()
    End Sub

    Public Sub Download()
        'Настройки -> Стр.скачки
        op.Hide()
        dp.Show()
    End Sub

    Public Sub Begin()
        ' При инициализации начинаем делать проверочки
        '=============================================
        Frame()
    End Sub

    Public Sub DownloadComp()
        'Стр.скачки -> настройки
        dp.Hide()
        op.Show()
    End Sub
#End Region

    Private Sub Frame()
        'Проверка безопасности + кастомизация окна
        '=========================================
        If Settings.debug Then
            Dim result = MessageBox.Show("Вы включили режим Debug. Не используйте этот режим для игроков. Продолжить?", "Внимание!", MessageBoxButtons.YesNo, MessageBoxIcon.Information)
            If result = DialogResult.Yes Then
                Funcs()
            Else
                MsgBox("Установите Debug = False")
                ' Funcs is not called on this path, so no page is shown before exit.
                Application.Exit()
            End If
        Else
            Funcs()
        End If
    End Sub

    Private Sub Funcs()
        ' Произведение полезных проверок
        '===============================
        Form.Text = Settings.launcherName + " by NightOwl"
        Form.Icon = My.Resources.favicon
        Network()
    End Sub

    ''' <summary>
    ''' The auth page is shown only if a network is available at start. Otherwise NetCheck(False)
    ''' exits.
    ''' </summary>
    Private Sub Network()
        'Проверка лаунчера на наличие интернет-соединения
        '================================================
        If GetStatus = True Then
            ' Rechecks the network every 5 seconds.
            timerStart(5000)
            ap.Show()
        Else
            NetCheck(GetStatus)
        End If
    End Sub

    Private Property GetStatus As Boolean
        Get
            ' GetIsNetworkAvailable reports any connected interface other than loopback or tunnel.
            ' It does not test whether a server can be reached.
            Return Net.NetworkInformation.NetworkInterface.GetIsNetworkAvailable
        End Get
        Set(value As Boolean)
            value = Net.NetworkInformation.NetworkInterface.GetIsNetworkAvailable
        End Set
    End Property

    Private Sub timerStart(ByVal time As Integer)
        'Запускает таймер каждые X мс для проверки соединения
        '=====================================================

        timer.Interval = time
        AddHandler timer.Tick, AddressOf timer_Tick
        timer.Start()
    End Sub

    Private Sub timer_Tick()
        NetCheck(GetStatus())
    End Sub

    Private Sub NetCheck(ByVal check As Boolean)
        'Если лаунчер не смог получить нормальное состояние, закрываем его с ошибкой
        If check = False Or Not Form.Text.Contains("by NightOwl") Then
            ' Stopped first because a Forms timer keeps ticking while the modal box is open, which
            ' would stack further dialogs.
            timer.Stop()
            MessageBox.Show("Не удалось запустить " + Settings.launcherName + "." + vbLf + "Попробуйте перезапустить его сейчас.", "Ошибка", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Application.Exit()
        End If
    End Sub
End Class
