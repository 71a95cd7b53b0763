' Builds and drives the logged-in cabinet screen: it creates the skin previews, upload and delete
' links, news browser, server selector, monitor display and balance labels, and it adds each one
' to Pane only when its Settings flag allows. InitChildrens builds the controls once. Show calls
' InitFunc each time, which fills the server list, restores the saved server, shows the balance
' and greeting, and reloads the skin images. Choosing a server runs monImageInit, which refreshes
' the monitor and saves the new index. Upload and delete actions post through Util.postFile and
' then reload the skin previews.
Imports System.IO
Imports System.Security.Cryptography
Friend Class CabinetPanel
Inherits ThemePanel

    Private skinMode1 As PictureBox
    Private skinMode2 As PictureBox
    Private serverShow1 As PictureBox
    Private upSkin As Label
    Private upCloak As Label
    Private delSkin As Label
    Private delCloak As Label
    Private btnPlay As Label
    Private goButton As Label
    Private gallery As Label
    Private options As Label
    Private exitBtn As Label
    Private noSkin As Label
    Private noNews As Label
    Private serversLabel As Label
    Private helloLabel As Label
    Private balanceLabel As Label
    Private money As Label
    Private serverList As ComboBox
    Private browser As WebBrowser

    Private serverShow2 As UserProgressBar
    Private filedialog As New OpenFileDialog

    ''' <summary>
    ''' Passes the owning form's size so the panel covers the whole form.
    ''' </summary>
    Public Sub New(parent As PanelManager)
        MyBase.New(parent, parent.Form.Size)
    End Sub

    ''' <summary>
    ''' In WinForms, controls added earlier sit in front of controls added later where they overlap,
    ''' so this call order also sets the stacking order of the panel.
    ''' </summary>
    Protected Overrides Sub InitChildrens()
        backGroundInit()
        skinMode1Init()
        skinMode2Init()
        upSkinInit()
        upCloakInit()
        delSkinInit()
        delCloakInit()
        serversLabelInit()
        noSkinInit()
        noNewsInit()
        btnPlayInit()
        goButtonInit()
        galleryInit()
        optionsLabelInit()
        exitBtnInit()
        helloLabelInit()
        newsInit()
        serverListInit()
        serverShowInit()
        moneyInit()
        balanceLabelInit()
    End Sub

    Private Sub backGroundInit()
        Pane.BackgroundImage = My.Resources.cabinet
    End Sub

    Private Sub newsInit()
        ' The browser is always created, but it only gets a Url and is only added when news is
        ' enabled. A Settings.newsLink that is not an absolute URI makes the Uri constructor
        ' throw.
        browser = New WebBrowser
        StyleTheme(browser, "browser", False)
        browser.ScrollBarsEnabled = False
        If Settings.useNews Then
            browser.Url = New Uri(Settings.newsLink, UriKind.Absolute)
            Pane.Controls.Add(browser)
        End If
    End Sub

    Private Sub skinMode1Init()
        skinMode1 = New PictureBox
        ' Disabled so the preview does not take focus or mouse input. The control is always
        ' created, so ShowSkin can set ImageLocation even when skins are hidden.
        skinMode1.Enabled = False
        StyleTheme(skinMode1, "skinMode1", False)
        If Settings.useSkins Then
            Pane.Controls.Add(skinMode1)
        End If
    End Sub

    Private Sub skinMode2Init()
        skinMode2 = New PictureBox
        skinMode2.Enabled = False
        StyleTheme(skinMode2, "skinMode2", False)
        If Settings.useSkins Then
            Pane.Controls.Add(skinMode2)
        End If
    End Sub

    Private Sub upSkinInit()
        upSkin = New Label
        StyleTheme(upSkin, "upSkin")
        upSkin.Cursor = Cursors.Hand
        ' These handlers take no parameters. Visual Basic relaxed delegates allow AddressOf to
        ' bind them to events that pass sender and EventArgs.
        AddHandler upSkin.Click, AddressOf upSkinClick
        AddHandler upSkin.MouseMove, AddressOf upSkinColorMove
        AddHandler upSkin.MouseLeave, AddressOf upSkinColorLeave
        If Settings.useSkins Then
            Pane.Controls.Add(upSkin)
        End If
    End Sub

    Private Sub upCloakInit()
        upCloak = New Label
        StyleTheme(upCloak, "upCloak")
        upCloak.Cursor = Cursors.Hand
        AddHandler upCloak.Click, AddressOf upCloakClick
        AddHandler upCloak.MouseMove, AddressOf upCloakColorMove
        AddHandler upCloak.MouseLeave, AddressOf upCloakColorLeave
        ' The cloak links depend on useCloak, while the skin links and previews depend on
        ' useSkins.
        If Settings.useCloak Then
            Pane.Controls.Add(upCloak)
        End If
    End Sub

    Private Sub delSkinInit()
        delSkin = New Label
        StyleTheme(delSkin, "delSkin")
        delSkin.Cursor = Cursors.Hand
        AddHandler delSkin.Click, AddressOf delSkinClick
        AddHandler delSkin.MouseMove, AddressOf delSkinColorMove
        AddHandler delSkin.MouseLeave, AddressOf delSkinColorLeave
        If Settings.useSkins Then
            Pane.Controls.Add(delSkin)
        End If
    End Sub

    Private Sub delCloakInit()
        delCloak = New Label
        StyleTheme(delCloak, "delCloak")
        delCloak.Cursor = Cursors.Hand
        AddHandler delCloak.Click, AddressOf delCloakClick
        AddHandler delCloak.MouseMove, AddressOf delCloakColorMove
        AddHandler delCloak.MouseLeave, AddressOf delCloakColorLeave
        If Settings.useCloak Then
            Pane.Controls.Add(delCloak)
        End If
    End Sub

    Private Sub noSkinInit()
        noSkin = New Label
        noSkin.AutoSize = True
        StyleTheme(noSkin, "noSkin")

        ' Set after StyleTheme, so the launcher name replaces any text the theme applied. The
        ' label is shown only when skins are off, filling the space the previews would use.
        noSkin.Text = Settings.launcherName
        If Not Settings.useSkins Then
            Pane.Controls.Add(noSkin)
        End If
    End Sub

    Private Sub noNewsInit()
        noNews = New Label
        noNews.AutoSize = True
        StyleTheme(noNews, "noNews")
        If Not Settings.useNews Then
            Pane.Controls.Add(noNews)
        End If
    End Sub

    Private Sub btnPlayInit()
        btnPlay = New Label
        btnPlay.AutoSize = True
        StyleTheme(btnPlay, "btnPlay")
        btnPlay.Cursor = Cursors.Hand
        AddHandler btnPlay.MouseLeave, AddressOf playColorLeave
        AddHandler btnPlay.MouseMove, AddressOf playColorMove
        AddHandler btnPlay.Click, AddressOf BtnPlayClick
        Pane.Controls.Add(btnPlay)
    End Sub

    Private Sub goButtonInit()
        goButton = New Label
        goButton.AutoSize = True
        goButton.Cursor = Cursors.Hand
        StyleTheme(goButton, "goSite")
        AddHandler goButton.Click, AddressOf buttonGo
        AddHandler goButton.MouseLeave, AddressOf siteColorLeave
        AddHandler goButton.MouseMove, AddressOf siteColorMove
        Pane.Controls.Add(goButton)
    End Sub

    Private Sub galleryInit()
        gallery = New Label
        gallery.AutoSize = True
        StyleTheme(gallery, "gallery")
        gallery.Cursor = Cursors.Hand
        AddHandler gallery.Click, AddressOf galleryGo
        AddHandler gallery.MouseLeave, AddressOf gallColorLeave
        AddHandler gallery.MouseMove, AddressOf gallColorMove
        If Settings.useGallery Then
            Pane.Controls.Add(gallery)
        End If
    End Sub

    Private Sub optionsLabelInit()
        options = New Label
        options.AutoSize = True
        StyleTheme(options, "options")
        options.Cursor = Cursors.Hand
        AddHandler options.Click, AddressOf optionsClick
        AddHandler options.MouseLeave, AddressOf optionColorLeave
        AddHandler options.MouseMove, AddressOf optionColorMove
        Pane.Controls.Add(options)
    End Sub

    Private Sub exitBtnInit()
        exitBtn = New Label
        exitBtn.AutoSize = True
        StyleTheme(exitBtn, "exitBtn")
        exitBtn.Cursor = Cursors.Hand
        AddHandler exitBtn.Click, AddressOf exitBtnClick
        AddHandler exitBtn.MouseLeave, AddressOf exitColorLeave
        AddHandler exitBtn.MouseMove, AddressOf exitColorMove
        Pane.Controls.Add(exitBtn)
    End Sub


    Private Sub serverListInit()
        serverList = New ComboBox
        serverList.Cursor = Cursors.Hand
        serverList.DropDownStyle = ComboBoxStyle.DropDownList
        serverList.FormattingEnabled = True
        StyleTheme(serverList, "serverList", False)
        ' Any change of selection, including the one made in code by InitFunc, runs monImageInit.
        AddHandler serverList.SelectedIndexChanged, AddressOf monImageInit
        If Settings.useMonitor Then
            Pane.Controls.Add(serverList)
        End If
    End Sub

    Private Sub serverShowInit()
        ' Only one of serverShow1 and serverShow2 is ever created, depending on
        ' useLauncherMonitor. monImageInit checks the same flag, so it only touches the control
        ' that exists.
        If Settings.useLauncherMonitor Then
            'Create UserProgressBar
            Me.serverShow2 = New UserProgressBar
            ' A texture fill with written text lets the bar show player counts. monImageInit
            ' switches it to a solid red fill when the server cannot be reached.
            serverShow2.FillStyle = UserProgressBar.FillStyleEnum.Texture
            serverShow2.WrittenText = UserProgressBar.WrittenTextEnum.Text
            StyleTheme(serverShow2, "serverShow")

            If Settings.useMonitor Then
                Pane.Controls.Add(serverShow2)
            End If
        Else
            serverShow1 = New PictureBox
            serverShow1.Enabled = False
            StyleTheme(serverShow1, "serverShow", False)

            If Settings.useMonitor Then
                Pane.Controls.Add(serverShow1)
            End If
        End If

    End Sub

    Private Sub serversLabelInit()
        serversLabel = New Label
        serversLabel.AutoSize = True
        StyleTheme(serversLabel, "serversLabel")

        If Settings.useMonitor Then
            Pane.Controls.Add(serversLabel)
        End If
    End Sub

    Private Sub helloLabelInit()
        helloLabel = New Label
        helloLabel.AutoSize = True
        StyleTheme(helloLabel, "helloLabel")
        Pane.Controls.Add(helloLabel)
    End Sub

    Private Sub moneyInit()
        money = New Label
        money.AutoSize = True
        StyleTheme(money, "money")

        If Settings.useBalance Then
            Pane.Controls.Add(money)
        End If
    End Sub

    Private Sub balanceLabelInit()
        balanceLabel = New Label
        balanceLabel.AutoSize = True
        StyleTheme(balanceLabel, "balanceLabel")

        If Settings.useBalance Then
            Pane.Controls.Add(balanceLabel)
        End If
    End Sub
    ' END INIT BUTTONS

    ' -----------------------------------------
    ' ------------ ACTIONS PRESS --------------
    ' -----------------------------------------


    Private Sub upSkinClick()
        ' Accepts only a PNG of exactly 64 by 32 that is smaller than 6500 bytes. The type string
        ' tells the server what is being uploaded.
        upload("skin", 64, 32, 6500)
    End Sub

    Private Sub upCloakClick()
        ' Cloaks use the same size limit but must measure exactly 22 by 17.
        upload("cloak", 22, 17, 6500)
    End Sub

    Private Sub delSkinClick()
        ' The delete requests reuse the upload call with the type delskin or delcloak, as shown in
        ' delete.
        delete("delskin")
    End Sub

    Private Sub delCloakClick()
        delete("delcloak")
    End Sub

    Private Sub exitBtnClick(sender As Object, e As EventArgs)
        Parent.LoggedOut()
    End Sub

    Private Sub optionsClick()
        Parent.Options()
    End Sub

    Private Sub galleryGo(sender As Object, e As EventArgs)
        Parent.GoRand()
    End Sub

    Private Sub buttonGo(sender As Object, e As EventArgs)
        Process.Start(Settings.siteLink)
    End Sub

    'Init Func
    Private Sub InitFunc()
        ' Fills serverList from Settings.slist before the saved index is applied, so the index has
        ' items to point into. CInt throws if the stored server value is not numeric.
        Settings.monitor(Settings.slist, serverList, True)
        ' Setting the index raises SelectedIndexChanged when the value changes, which refreshes
        ' the monitor and writes the same index back.
        serverList.SelectedIndex = CInt(SettingsInit.Get("server"))
        If Settings.useBalance Then
            ' Reads the balance on every Show, so the amount shown is current each time the panel
            ' is displayed.
            money.Text = "$" + Util.GetBalance(Settings.launchLink, SettingsInit.Get("username"))
        End If
        helloLabel.Text = "Привет, " & SettingsInit.Get("username")
        ShowSkin()
    End Sub

    Private Sub ShowSkin()
        ' The username is placed directly after skinLink, so skinLink must end where a username
        ' query value belongs. mode=1 and mode=2 fetch the two preview images. Reassigning
        ' ImageLocation makes the PictureBox load the image again, which is how uploads and
        ' deletes become visible.
        skinMode1.ImageLocation = Settings.skinLink & SettingsInit.Get("username") & "&mode=1"
        skinMode2.ImageLocation = Settings.skinLink & SettingsInit.Get("username") & "&mode=2"
    End Sub

    Private Sub monImageInit()
        If Settings.useLauncherMonitor Then
            ' With the launcher monitor on, each slist entry holds host and port joined by a
            ' colon. For example, a value of host:25565 splits into host and 25565, and the port
            ' is then converted with CInt.
            Dim mon = Split(Settings.slist(CStr(serverList.SelectedItem)), ":")
            Dim monResponse = Util.GetServerProp(mon(0), CInt(mon(1)))
            ' The first element is compared with the fixed connection-error text. Any other value
            ' is taken to mean elements 1 and 2 are the online and maximum counts.
            If monResponse(0) <> "Ошибка подключения!" Then
                serverShow2.FillStyle = UserProgressBar.FillStyleEnum.Texture
                ' For example, a response with 12 and 50 shows the text 12/50, sets Maximum to 50
                ' and CurrentValue to 12.
                serverShow2.Text = (monResponse(1) & "/" & monResponse(2))
                ' Maximum is set before CurrentValue, so the new value is compared against the new
                ' limit and not the old one.
                serverShow2.Maximum = CUInt(monResponse(2))
                serverShow2.CurrentValue = CUInt(monResponse(1))
            Else
                serverShow2.FillStyle = UserProgressBar.FillStyleEnum.Solid
                serverShow2.BackColor = Color.White
                serverShow2.FillColor = Color.Red
                serverShow2.Text = "Сервер оффлайн!"
                ' Setting 100 of 100 fills the whole bar red, so the offline state stands out.
                serverShow2.Maximum = 100
                serverShow2.CurrentValue = 100
            End If
        Else
            ' Without the launcher monitor, the slist value is used directly as an image location
            ' for the status picture.
            serverShow1.ImageLocation = Settings.slist(CStr(serverList.SelectedItem))
        End If
        ' Saves the index so the next InitFunc selects the same server again.
        SettingsInit.Set("server", CStr(serverList.SelectedIndex))
    End Sub

    Private Sub BtnPlayClick()
        Try
            ' Any exception from the launch attempt sends the user to the download panel instead.
            Util.Launch("MineCraft", Settings.useGuard, True)
        Catch
            Parent.Download()
        End Try
    End Sub

    Private Sub upSkinColorMove()
        ' Each hover handler turns its own label red. The matching Leave handler sets it back to
        ' DeepSkyBlue.
        upSkin.ForeColor = Color.Red
    End Sub

    Private Sub upCloakColorMove()
        upCloak.ForeColor = Color.Red
    End Sub

    Private Sub delSkinColorMove()
        delSkin.ForeColor = Color.Red
    End Sub

    Private Sub delCloakColorMove()
        delCloak.ForeColor = Color.Red
    End Sub

    Private Sub playColorMove()
        btnPlay.ForeColor = Color.Red
    End Sub

    Private Sub gallColorMove()
        gallery.ForeColor = Color.Red
    End Sub

    Private Sub siteColorMove()
        goButton.ForeColor = Color.Red
    End Sub

    Private Sub optionColorMove()
        options.ForeColor = Color.Red
    End Sub

    Private Sub exitColorMove()
        exitBtn.ForeColor = Color.Red
    End Sub

    Private Sub upSkinColorLeave()
        upSkin.ForeColor = Color.DeepSkyBlue
    End Sub

    Private Sub upCloakColorLeave()
        upCloak.ForeColor = Color.DeepSkyBlue
    End Sub

    Private Sub delSkinColorLeave()
        delSkin.ForeColor = Color.DeepSkyBlue
    End Sub

    Private Sub delCloakColorLeave()
        delCloak.ForeColor = Color.DeepSkyBlue
    End Sub

    Private Sub playColorLeave()
        btnPlay.ForeColor = Color.DeepSkyBlue
    End Sub

    Private Sub gallColorLeave()
        gallery.ForeColor = Color.DeepSkyBlue
    End Sub

    Private Sub siteColorLeave()
        goButton.ForeColor = Color.DeepSkyBlue
    End Sub

    Private Sub optionColorLeave()
        options.ForeColor = Color.DeepSkyBlue
    End Sub

    Private Sub exitColorLeave()
        exitBtn.ForeColor = Color.DeepSkyBlue
    End Sub

    ''' <summary>
    ''' Wraps Util.StyleTheme with this panel's section name. Picture boxes, the browser and the
    ''' combo box pass False, which keeps font, back color and text unstyled.
    ''' </summary>
    Private Sub StyleTheme(ByVal control As Control, ByVal ControlName As String, Optional ByVal useFontBackColorAndText As Boolean = True)
        Util.StyleTheme("CabinetPanel", control, ControlName, useFontBackColorAndText)
    End Sub

    Private Sub upload(ByVal type As String, Optional ByVal wi As Single = 64, Optional ByVal hi As Single = 32, Optional ByVal size As Long = 6500)
        Try
            ' The filter text shows the required size, for example 64x32, and allows only .png
            ' files.
            filedialog.Filter = "Изображение " & wi.ToString & "x" & hi.ToString & " (*.png)|*.png"
            filedialog.FilterIndex = 1
            ' Clears the name chosen last time so the dialog opens without a preselected file.
            filedialog.FileName = Nothing
            filedialog.RestoreDirectory = True

            If filedialog.ShowDialog() = DialogResult.OK Then
                Dim objFileInfo As System.IO.FileInfo
                objFileInfo = New System.IO.FileInfo(filedialog.FileName)
                Dim fileLength As Long = objFileInfo.Length
                Dim Skin As New Bitmap(filedialog.FileName)
                Dim Width As Single = Skin.PhysicalDimension.Width
                Dim Height As Single = Skin.PhysicalDimension.Height
                ' The bitmap is disposed right after its size is read. This releases the file lock
                ' GDI+ holds on an open image file, before postFile reads the same file.
                Skin.Dispose()
                ' The upload goes ahead only when the file is strictly smaller than the limit and
                ' both sides match exactly.
                If fileLength < size And Width = wi And Height = hi Then
                    Util.postFile(SettingsInit.Get("username"), type, filedialog.FileName, True, "image/png")
                    MessageBox.Show("Файл успешно загружен !", "Загрузка файла")
                    ShowSkin()
                ElseIf size < fileLength And wi = Width And hi = Height Then
                    MessageBox.Show("Ошибка ! Файл большого размера !", "Загрузка файла")
                ElseIf size > fileLength And (wi <> Width Or hi <> Height) Then
                    MessageBox.Show("Ошибка ! Файл не соответствует пропорциональным размерам !", "Загрузка файла")
                Else
                    MessageBox.Show("Ошибка ! Файл не соответствует параметрам !", "Загрузка файла")
                End If
            End If
        Catch ex As Exception
            MessageBox.Show("Не удалось загрузить файл", "Ошибка")
            Console.WriteLine(ex.ToString)
        End Try
    End Sub

    Private Sub delete(ByVal type As String)
        Try
            ' An empty path with False asks postFile to send no file, so the type alone carries
            ' the delete request.
            Util.postFile(SettingsInit.Get("username"), type, "", False, "image/png")
            MessageBox.Show("Файл успешно удален!", "Удаление файла")
            ' Reloads both previews so the removed skin or cloak disappears from view.
            ShowSkin()
        Catch ex As Exception
            MessageBox.Show("Не удалось удалить файл!", "Ошибка")
            Console.WriteLine(ex.ToString)
        End Try
    End Sub

    Public Overrides Sub Show()
        ' Base Show runs first so the panel is visible before InitFunc makes its network calls.
        MyBase.Show()
        InitFunc()
    End Sub

End Class
