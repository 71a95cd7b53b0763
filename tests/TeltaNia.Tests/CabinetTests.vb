''' <summary>
''' Exercises the launcher's cabinet page "cp". Most tests write a one-account users.txt into the
''' web part's data folder, open a Launcher with a settings string and log in. Because previews and
''' the monitor load asynchronously, they poll controls with WaitFor before checking them. Picture
''' finds a named control on a page and casts it. LauncherMonitor repoints the first server at a
''' chosen port and logs in a second time, then hands the monitor bar back for the caller to check.
''' The last two tests check the progress bar on its own and the skin and cloak upload path through
''' the private file dialog.
''' </summary>
Class CabinetTests
    ''' <summary>
    ''' CType throws InvalidCastException if the named control is not a PictureBox, and the harness
    ''' reports that as a failure; a Nothing control gives a NullReferenceException at the first
    ''' property read instead.
    ''' </summary>
    Private Shared Function Picture(app As Launcher, page As String, name As String) As PictureBox
        Return CType(app.Control(page, name), PictureBox)
    End Function

    Public Shared Sub CabinetShowsSkinPreviewsAndMonitorImage()
        File.WriteAllLines(Path.Combine(Data, "users.txt"), {"player1:secret1:150"})
        ' The overwrite flag lets this copy replace a player1.png left by an earlier test.
        File.Copy(Png(64, 32), Path.Combine(Data, "skins", "player1.png"), True)
        Settings.useMonitor = True
        Using app As New Launcher("server=1")
            app.LogIn("player1", "secret1")
            ' WaitFor pumps the message loop every 20 ms until both previews are set, and throws
            ' after 10 seconds.
            WaitFor(Function() Picture(app, "cp", "skinMode1").Image IsNot Nothing AndAlso Picture(app, "cp", "skinMode2").Image IsNot Nothing)
            CheckEqual(64, Picture(app, "cp", "skinMode1").Image.Width, "skin preview width")
            WaitFor(Function() Picture(app, "cp", "serverShow1").Image IsNot Nothing)
            ' Only the location string is compared, not the picture that was loaded from it.
            CheckEqual("http://ensemplix.ru/online/hitech.png?1359873482", Picture(app, "cp", "serverShow1").ImageLocation, "monitor image of the chosen server")
        End Using
    End Sub

    ''' <summary>
    ''' The launcher monitor pings the first server; its address is pointed at the game server
    ''' stand-in (online) or at a closed port (offline) before the cabinet shows it.
    ''' </summary>
    Private Shared Function LauncherMonitor(port As Integer) As UserProgressBar
        File.WriteAllLines(Path.Combine(Data, "users.txt"), {"player1:secret1:150"})
        Settings.useMonitor = True
        Settings.useLauncherMonitor = True
        Using app As New Launcher("server=-1")
            app.LogIn("player1", "secret1")
            Settings.slist("PD - Industrial") = "127.0.0.1:" & port
            ' Storing server=0 and then logging out and in again makes the second login show the
            ' monitor for the first server at the address just set.
            SettingsInit.Set("server", "0")
            app.Click("cp", "exitBtn")
            app.LogIn("player1", "secret1")
            ' The Using block disposes the launcher before the caller reads the bar's properties.
            Return app.Control("cp", "serverShow2")
        End Using
    End Function

    Public Shared Sub LauncherMonitorShowsOnlineOfMaxOrOffline()
        Dim online = LauncherMonitor(GamePort)
        CheckEqual(Web.OnlineCount & "/20", online.Text, "online/max")
        CheckEqual(20UI, online.Maximum, "bar maximum")
        CheckEqual(CUInt(Web.OnlineCount), online.CurrentValue, "bar value")
        CheckEqual(UserProgressBar.FillStyleEnum.Texture, online.FillStyle, "textured bar")
        ' With no listener, the bar is expected to show the offline text, solid and filled to 100.
        Dim offline = LauncherMonitor(ClosedPort)
        CheckEqual("Сервер оффлайн!", offline.Text, "offline text")
        CheckEqual(UserProgressBar.FillStyleEnum.Solid, offline.FillStyle, "solid bar")
        CheckEqual(100UI, offline.CurrentValue, "full bar")
    End Sub

    Public Shared Sub CabinetOpensOnTheFirstServerWhenTheSavedOneIsNotInTheList()
        File.WriteAllLines(Path.Combine(Data, "users.txt"), {"player1:secret1:150"})
        ' The settings value 9 names no server in the list; the test expects index 0 to be chosen
        ' and server=0 to be written back into settings.ini under Settings.mcpath.
        Using app As New Launcher("server=9")
            app.LogIn("player1", "secret1")
            Check(app.Visible("cp"), "cabinet shown")
            CheckEqual(0, CType(app.Control("cp", "serverList"), ComboBox).SelectedIndex, "first server chosen")
            Check(File.ReadAllText(Settings.mcpath & "settings.ini").Contains("server=0"), "first server stored")
        End Using
    End Sub

    Public Shared Sub ProgressBarFillsFromMinimumWritesPartOfOneAndTakesZeroSize()
        ' The filled share is (75-50)/(100-50), one half, so the fill edge of the 100-pixel bar
        ' sits at x 50: pixel 40 is expected green and pixel 60 transparent.
        Using bar As New UserProgressBar With {.Size = New Drawing.Size(100, 20), .WrittenText = UserProgressBar.WrittenTextEnum.None, .Maximum = 100, .Minimum = 50, .CurrentValue = 75}
            Dim image = CType(bar.BackgroundImage, Drawing.Bitmap)
            CheckEqual(Drawing.Color.Green.ToArgb(), image.GetPixel(40, 10).ToArgb(), "filled up to the value")
            CheckEqual(0, CInt(image.GetPixel(60, 10).A), "empty past the value")
            ' Resizing to zero width must not throw; an exception here fails the test.
            bar.Size = New Drawing.Size(0, 20)
        End Using
        ' PartOfOne with 1 of 4 must draw exactly what Text mode draws for CStr(0.25), compared
        ' pixel by pixel. CStr uses the current culture, so the decimal separator follows it.
        Using part As New UserProgressBar With {.Size = New Drawing.Size(100, 20), .WrittenText = UserProgressBar.WrittenTextEnum.PartOfOne, .Maximum = 4, .CurrentValue = 1},
              text As New UserProgressBar With {.Size = New Drawing.Size(100, 20), .Text = CStr(0.25), .WrittenText = UserProgressBar.WrittenTextEnum.Text, .Maximum = 4, .CurrentValue = 1}
            For x = 0 To 99
                For y = 0 To 19
                    CheckEqual(CType(text.BackgroundImage, Drawing.Bitmap).GetPixel(x, y).ToArgb(), CType(part.BackgroundImage, Drawing.Bitmap).GetPixel(x, y).ToArgb(), "1 of 4 written as " & text.Text)
                Next
            Next
        End Using
    End Sub

    Public Shared Sub SkinAndCloakUploadChecksSizeAndDimensionsThenDelete()
        File.WriteAllLines(Path.Combine(Data, "users.txt"), {"player1:secret1:150"})
        Dim skin As String = Path.Combine(Data, "skins", "player1.png"), cloak As String = Path.Combine(Data, "cloaks", "player1.png")
        ' Deleting first keeps files from earlier tests from satisfying the existence checks;
        ' File.Delete does nothing when the file is absent.
        File.Delete(skin)
        File.Delete(cloak)
        Using app As New Launcher()
            app.LogIn("player1", "secret1")
            Dim dialog As FileDialog = Harness.Field(Harness.Field(app.Manager, "cp"), "filedialog")
            Dim upload = Function(button As String, file As String) As String
                             ' Counting beforehand lets WaitFor see a new box even when its text
                             ' repeats an earlier one.
                             Dim count = Messages.Count
                             AnswerFile(dialog, file)
                             app.Click("cp", button)
                             WaitFor(Function() Messages.Count > count)
                             Return Messages.Last()
                         End Function
            CheckEqual("Ошибка ! Файл большого размера !", upload("upSkin", Png(64, 32, True)), "large skin")
            CheckEqual("Ошибка ! Файл не соответствует пропорциональным размерам !", upload("upSkin", Png(40, 20)), "skin of other dimensions")
            Check(Not File.Exists(skin), "refused skin not stored")
            CheckEqual("Файл успешно загружен !", upload("upSkin", Png(64, 32)), "skin upload")
            Check(File.ReadAllBytes(skin).SequenceEqual(File.ReadAllBytes(Png(64, 32))), "skin stored")
            WaitFor(Function() Picture(app, "cp", "skinMode1").Image IsNot Nothing)
            CheckEqual("Файл успешно загружен !", upload("upCloak", Png(22, 17)), "cloak upload")
            Check(File.Exists(cloak), "cloak stored")
            CheckEqual("Ошибка ! Файл не соответствует пропорциональным размерам !", upload("upCloak", Png(64, 32)), "skin as cloak")
            ' Both deletes run before one wait, and only the last message is checked.
            app.Click("cp", "delSkin")
            app.Click("cp", "delCloak")
            WaitFor(Function() Not File.Exists(skin) And Not File.Exists(cloak))
            CheckEqual("Файл успешно удален!", Messages.Last(), "delete message")
        End Using
    End Sub
End Class
