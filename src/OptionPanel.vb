''' <summary>
''' Builds the launcher's settings screen and moves values between its controls and the settings
''' stored through SettingsInit. The base constructor calls InitChildrens to create every control,
''' then SetStartParams, which here runs read to load stored values. Show runs read again each time
''' the panel appears, so unsaved edits are dropped. A new server selection is stored at once, while
''' memory, Java path and theme are stored only by write when the save button is clicked. The back
''' and update buttons hand control to the PanelManager; the other buttons act directly on settings
''' or files.
''' </summary>
Class OptionPanel
    Inherits ThemePanel
    'Подкласс панели с настройками. В нём производятся все операции с сохранением и чтением настроек

    'Элементы интерфейса класса
    Private javaPath As TextBox
    ''' <summary>
    ''' Offers memory sizes in megabytes as text; write checks and stores whatever text the list
    ''' holds.
    ''' </summary>
    Private memory As ListBox
    Private update, javaBtn, clearAuth, saveBtn, backBtn, gamedir As Button
    Private serverList As ComboBox
    Private dlTheme As CheckBox
    Private memLabel, javaLabel As Label
    ''' <summary>
    ''' Shared by every Java path browse; its filter and options are set again on each click.
    ''' </summary>
    Private fileDialog As OpenFileDialog = New OpenFileDialog

    Sub New(ByVal parent As PanelManager)
        MyBase.New(parent, parent.Form.Size)   'Первоначальная геометрия панели (Совпадает с геометрией нашей формы)
    End Sub

    Protected Overrides Sub InitChildrens()
        'Вызов всех инитов класса
        backGroundInit()
        memoryInit()
        serverListInit()
        updateInit()
        clearAuthInit()
        backBtnInit()
        saveBtnInit()
        javaLabelInit()
        javaPathInit()
        javaBtnInit()
        ' dlThemeInit must stay after saveBtnInit, because it can move saveBtn onto the check
        ' box's place.
        dlThemeInit()
        gamedirInit()
        memLabelInit()
    End Sub

#Region "Иниты элементов"
    Private Sub javaLabelInit()
        javaLabel = New Label()
        StyleTheme(javaLabel, "javaLabel")
        javaLabel.AutoSize = True
        ' The Java label, text box and button are always created, since read and write use
        ' javaPath, but they are placed on the pane only when Settings.useJavaPath is set.
        If Settings.useJavaPath = True Then
            Pane.Controls.Add(javaLabel)
        End If
    End Sub

    Private Sub javaPathInit()
        javaPath = New TextBox()
        StyleTheme(javaPath, "javaPath")
        If Settings.useJavaPath = True Then
            Pane.Controls.Add(javaPath)
        End If
    End Sub

    Private Sub javaBtnInit()
        javaBtn = New Button()
        StyleTheme(javaBtn, "javaBtn")
        AddHandler javaBtn.Click, AddressOf javaBtnClick
        If Settings.useJavaPath = True Then
            Pane.Controls.Add(javaBtn)
        End If
    End Sub

    Private Sub backGroundInit()
        ' Replaces the transparent background that ThemePanel gives every pane with a fixed dark
        ' colour.
        Pane.BackColor = Color.FromArgb(28, 27, 27)
    End Sub

    Private Sub memoryInit()
        memory = New ListBox()
        StyleTheme(memory, "memory")
        memory.Items.AddRange(New Object() {"16384", "8192", "4096", "2048", "1024"})
        Pane.Controls.Add(memory)
    End Sub

    Private Sub backBtnInit()
        backBtn = New Button()
        StyleTheme(backBtn, "backBtn")
        backBtn.UseVisualStyleBackColor = True
        ' Returns to the cabinet panel through the manager, which hides this pane.
        AddHandler backBtn.Click, AddressOf Parent.FromOp
        Pane.Controls.Add(backBtn)
    End Sub

    Private Sub serverListInit()
        serverList = New ComboBox()
        serverList.Cursor = Cursors.Hand
        serverList.DropDownStyle = ComboBoxStyle.DropDownList
        serverList.FormattingEnabled = True
        StyleTheme(serverList, "serverList")
        AddHandler serverList.SelectedIndexChanged, AddressOf slistChange
        Pane.Controls.Add(serverList)
    End Sub

    Private Sub updateInit()
        update = New Button()
        StyleTheme(update, "update")
        update.UseVisualStyleBackColor = True
        ' Switches to the download panel; PanelManager.DownloadComp later shows this panel again,
        ' and Show reloads its values.
        AddHandler update.Click, AddressOf Parent.Download
        Pane.Controls.Add(update)
    End Sub

    Private Sub clearAuthInit()
        clearAuth = New Button()
        StyleTheme(clearAuth, "clearAuth")
        clearAuth.UseVisualStyleBackColor = True
        AddHandler clearAuth.Click, AddressOf clearAuthClick
        Pane.Controls.Add(clearAuth)
    End Sub

    Private Sub saveBtnInit()
        saveBtn = New Button()
        StyleTheme(saveBtn, "saveBtn")
        saveBtn.UseVisualStyleBackColor = True
        AddHandler saveBtn.Click, AddressOf write
        Pane.Controls.Add(saveBtn)
    End Sub

    Private Sub memLabelInit()
        memLabel = New Label()
        memLabel.AutoSize = True
        StyleTheme(memLabel, "memLabel")
        Pane.Controls.Add(memLabel)
    End Sub

    Private Sub dlThemeInit()
        dlTheme = New CheckBox()
        StyleTheme(dlTheme, "dlTheme")
        If Settings.useDlTheme = False Then
            dlTheme.Hide()
            ' The hidden check box leaves a gap, so the save button takes its position.
            saveBtn.Location = dlTheme.Location
        End If
        Pane.Controls.Add(dlTheme)
    End Sub

    Private Sub gamedirInit()
        gamedir = New Button
        StyleTheme(gamedir, "gamedir")
        AddHandler gamedir.Click, AddressOf gogamedir
        Pane.Controls.Add(gamedir)
    End Sub
#End Region

#Region "ButtonCalls"
    Private Sub javaBtnClick()
        ' Only files named javaw.exe are offered. FileName is cleared so an earlier pick is not
        ' prefilled, and RestoreDirectory puts the working directory back after the dialog closes.
        fileDialog.Filter = "Java (javaw.exe)|javaw.exe"
        fileDialog.FilterIndex = 1
        fileDialog.FileName = Nothing
        fileDialog.RestoreDirectory = True
        ' Cancelling leaves the text unchanged, and even a picked path is stored only by write.
        If fileDialog.ShowDialog = Windows.Forms.DialogResult.OK Then
            javaPath.Text = fileDialog.FileName
        End If
    End Sub

    ''' <summary>
    ''' Also fires when readerServerList sets SelectedIndex, so loading a stored index writes it
    ''' straight back.
    ''' </summary>
    Private Sub slistChange()
        'Изменение сервера При выборе в списке. Пишем новое значение в настройки
        SettingsInit.Set("server", serverList.SelectedIndex)
    End Sub

    Private Sub gogamedir()
        ' Starting a directory path through the shell opens that folder in a file window.
        System.Diagnostics.Process.Start(Settings.mcpath)
    End Sub
#End Region

    'FUNCS+++++++++++++++++++++++++++++++++++++++++++++++++++++++
    'Обертка функции StyleTheme из класса Util
    '-------------------------------------------------------------
    Private Sub StyleTheme(ByVal control As Control, ByVal controlName As String, Optional ByVal useFontBackColorAndText As Boolean = True)
        ' Fixes the first argument to "OptionPanel", so callers pass only the control, its name
        ' and the optional flag.
        Util.StyleTheme("OptionPanel", control, controlName, useFontBackColorAndText)
    End Sub

#Region "Reader/Writer"
    Private Sub read()
        ' Установщик значений в компоненты вкладки
        '=========================================
        memory.Text = SettingsInit.Get("memory")
        ' The theme check box is loaded only when theme download is enabled; otherwise it stays
        ' hidden and unchanged.
        If Settings.useDlTheme = True Then
            readerTheme()
        End If
        readerJavaPath()
        readerServerList()

    End Sub

    Private Sub readerTheme()
        ' An empty or "0" value unchecks the box; any other text, such as "1", checks it.
        dlTheme.Checked = If(SettingsInit.Get("dltheme") = "" OrElse SettingsInit.Get("dltheme") = "0", 0, 1)
    End Sub

    ''' <summary>
    ''' A stored path not ending in javaw.exe is replaced by a warning text. That text fails the
    ''' File.Exists test in write, so saving is refused until a real file is chosen.
    ''' </summary>
    Private Sub readerJavaPath()
        'Проверяем путь к Java
        javaPath.Text = If(SettingsInit.Get("javapath").EndsWith("javaw.exe"), SettingsInit.Get("javapath"), "Неверный путь к javaw.exe")
    End Sub

    Private Sub readerServerList()
        Settings.monitor(Settings.slist, serverList, False)
        ' A stored value that is not -1 or an index of the list filled just above (an edited file,
        ' or a list that has since shrunk) selects the first server. slistChange stores the choice
        ' at once, so the cabinet and Util.GetSelectedServer read a valid index after this.
        Dim saved As Integer
        ' With two servers, a stored "1" is kept, "5" or "abc" becomes 0, and "-1" clears the
        ' selection.
        serverList.SelectedIndex = If(Integer.TryParse(SettingsInit.Get("server"), saved) AndAlso saved >= -1 AndAlso saved < serverList.Items.Count, saved, 0)
    End Sub

    Private Sub write()
        'Cохраняем настройки лаунчера

        'Проверяем количество ОЗУ сколько можно выделить
        If Not (CDbl(memory.Text) * 1024 * 1024 > My.Computer.Info.TotalPhysicalMemory) Then
            ' Sizes are megabytes: 4096 becomes 4 294 967 296 bytes, which passes on a machine
            ' with 8 589 934 592 bytes, while 16384 would be refused there.
            SettingsInit.Set("memory", memory.Text)
        Else
            MsgBox("Вы указали слишком большое кол-во памяти ОЗУ")
            ' Leaving here stores nothing and skips the later checks.
            Exit Sub
        End If

        ' Memory and server are already stored when the Java path check runs, so they are kept
        ' even if the path is then rejected.
        SettingsInit.Set("server", serverList.SelectedIndex)

        'Проверяем путь к Java
        If IO.File.Exists(javaPath.Text) And javaPath.Text.Contains("javaw.exe") Then
            SettingsInit.Set("javapath", javaPath.Text)
        Else
            MessageBox.Show("Укажите верный путь к javaw.exe! Иначе приложение не запустится")
            ' When the path is rejected, the theme choice is not stored and no success message
            ' appears.
            Exit Sub
        End If

        If Settings.useDlTheme = True Then
            writeTheme()
        End If

        MessageBox.Show("Настройки успешно сохранены!", "Сообщение")
    End Sub

    Private Sub clearAuthClick()
        ' Clears the saved credentials and turns off the remember-login flag, leaving other
        ' settings untouched.
        SettingsInit.Set("username", Nothing)
        SettingsInit.Set("password", Nothing)
        SettingsInit.Set("saveloginpass", "0")
        MessageBox.Show("Данные авторизации пользователя очищены!", "Сообщение")
    End Sub

    Private Sub writeTheme()
        'Проверяем тему лаунчера
        Dim selectedtheme As Boolean = dlTheme.Checked
        ' The choice is stored before any file work, so it is kept even if the download or file
        ' write fails.
        SettingsInit.Set("dltheme", If(selectedtheme = True, "1", "0"))
        Dim web As New Net.WebClient
        ' Paths are built by plain concatenation, so Settings.mcpath and Settings.updateLink must
        ' end with a separator.
        If Not IO.File.Exists(Settings.mcpath + "theme.xml") And SettingsInit.Get("dlTheme") = "1" Then
            'Если файла темы не существует, но он выбран юзером, значит скачиваем его
            Try
                web.DownloadFile(Settings.updateLink + "theme.xml", Settings.mcpath + "theme.xml")
            Catch ex As Net.WebException
                ' The message appears only for a connection failure, but the built-in theme from
                ' the resources is written for every WebException status.
                If ex.Status = Net.WebExceptionStatus.ConnectFailure Then
                    MsgBox("Загрузка отвалилась :(")
                End If
                'Запись файла в случае падения сети/сервера
                IO.File.WriteAllText(Settings.mcpath + "theme.xml", My.Resources.theme)
            End Try

        ElseIf Not selectedtheme And IO.File.Exists(Settings.mcpath + "theme.xml") Then
            ' Unchecking removes an existing theme file; if the file is missing, nothing happens.
            IO.File.Delete(Settings.mcpath + "theme.xml")
        End If
    End Sub
#End Region


#Region "Interface"
    Protected Overrides Sub SetStartParams()
        'Переопределённый метод вызывается при показе данной панели
        '===========================================================
        read() 'Считываем конфиг
    End Sub

    Public Overrides Sub Show()
        'Переопределённый метод Show, при его вызове ставим нужные параметры
        '===================================================================
        MyBase.Show()
        ' Runs after the pane is visible, reloading stored values each time the panel is shown.
        SetStartParams()
    End Sub
#End Region

End Class
