Class GalleryTests
    Public Shared Sub GalleryBrowsesSearchesInstallsAndAddsSkins()
        File.WriteAllLines(Path.Combine(Data, "users.txt"), {"player1:secret1:150"})
        File.WriteAllText(Path.Combine(Data, "skins", "Skins.dat"), "3")
        For i = 1 To 3
            ' Heights 31, 30 and 29 give each skin distinct bytes, so the install check can tell
            ' which one was copied.
            File.Copy(Png(64, 32 - i), Path.Combine(Data, "skins", i & ".png"), True)
        Next
        Using app As New Launcher()
            app.LogIn("player1", "secret1")
            app.Click("cp", "gallery")
            Check(app.Visible("rs") And Not app.Visible("cp"), "gallery shown")
            CheckEqual("3", app.Control("rs", "searchNum").Text, "count from Skins.dat")
            ' Waiting for both previews means ImageLocation is read after the page has settled on
            ' one skin.
            Dim shown = Function() As String
                            app.WaitForPicture("rs", "skinShow1")
                            app.WaitForPicture("rs", "skinShow2")
                            Return CType(app.Control("rs", "skinShow1"), PictureBox).ImageLocation
                        End Function
            ' The first skin shown is random, so the pattern accepts numbers 1 to 3.
            Check(shown() Like Settings.skinLink & "[123]&mode=1", "a random gallery skin: " & shown())
            app.Type("rs", "searchNum", "3")
            app.Click("rs", "search")
            CheckEqual(Settings.skinLink & "3&mode=1", shown(), "found skin")
            ' Forward from skin 3 of 3 wraps to 1, and back from 1 wraps to 3.
            app.Click("rs", "fwd")
            CheckEqual(Settings.skinLink & "1&mode=1", shown(), "forward wraps to the first")
            app.Click("rs", "back")
            CheckEqual(Settings.skinLink & "3&mode=1", shown(), "back wraps to the last")
            ' Number 7 exceeds the count of 3 read from Skins.dat.
            app.Type("rs", "searchNum", "7")
            app.Click("rs", "search")
            CheckEqual("Данного скина не существует!", Messages.Last(), "unknown number")
            ' Install copies the skin still shown (number 3, since the failed search left it) over
            ' player1.png.
            app.Click("rs", "installSkin")
            CheckEqual("Скин успешно установлен!", Messages.Last(), "install message")
            Check(File.ReadAllBytes(Path.Combine(Data, "skins", "player1.png")).SequenceEqual(File.ReadAllBytes(Path.Combine(Data, "skins", "3.png"))), "shown skin installed")
            WithWebPartDown(Sub() app.Click("rs", "installSkin"))
            CheckEqual("Не удалось установить скин!", Messages.Last(), "install without the web part")
            Dim dialog As FileDialog = Harness.Field(Harness.Field(app.Manager, "rs"), "filedialog")
            AnswerFile(dialog, Png(64, 32, True))
            app.Click("rs", "addNewSkin")
            CheckEqual("Ошибка ! Файл большого размера !", Messages.Last(), "large skin refused")
            ' Another player adds skin 4 after the gallery has read the count.
            File.Copy(Png(64, 28), Path.Combine(Data, "skins", "4.png"), True)
            File.WriteAllText(Path.Combine(Data, "skins", "Skins.dat"), "4")
            AnswerFile(dialog, Png(64, 32))
            app.Click("rs", "addNewSkin")
            CheckEqual("Скин успешно загружен !", Messages.Last(), "add message")
            ' The count is expected to be 5, not 4: adding must reread the 4 now stored and
            ' increment it, and must not overwrite 4.png.
            CheckEqual("5", File.ReadAllText(Path.Combine(Data, "skins", "Skins.dat")), "gallery count")
            Check(File.ReadAllBytes(Path.Combine(Data, "skins", "4.png")).SequenceEqual(File.ReadAllBytes(Png(64, 28))), "the other player's skin kept")
            Check(File.ReadAllBytes(Path.Combine(Data, "skins", "5.png")).SequenceEqual(File.ReadAllBytes(Png(64, 32))), "new skin stored")
            CheckEqual(Settings.skinLink & "5&mode=1", shown(), "new skin shown")
            app.Click("rs", "backBtn")
            Check(app.Visible("cp") And Not app.Visible("rs"), "back to the cabinet")
        End Using
    End Sub

    Public Shared Sub GalleryTakesItsFirstSkinFromAnEmptySkinsDat()
        File.WriteAllLines(Path.Combine(Data, "users.txt"), {"player1:secret1:150"})
        ' Starting from an empty count, the first add must write 1 and store 1.png, the second 2
        ' and 2.png. A non-numeric count must give the read error and leave the file unchanged.
        File.WriteAllText(Path.Combine(Data, "skins", "Skins.dat"), "")
        Using app As New Launcher()
            app.LogIn("player1", "secret1")
            app.Click("cp", "gallery")
            Dim dialog As FileDialog = Harness.Field(Harness.Field(app.Manager, "rs"), "filedialog")
            For Each number In {"1", "2"}
                AnswerFile(dialog, Png(64, 32))
                app.Click("rs", "addNewSkin")
                CheckEqual("Скин успешно загружен !", Messages.Last(), "add message")
                CheckEqual(number, File.ReadAllText(Path.Combine(Data, "skins", "Skins.dat")), "gallery count")
                Check(File.ReadAllBytes(Path.Combine(Data, "skins", number & ".png")).SequenceEqual(File.ReadAllBytes(Png(64, 32))), "skin stored")
            Next
            File.WriteAllText(Path.Combine(Data, "skins", "Skins.dat"), "two")
            AnswerFile(dialog, Png(64, 32))
            app.Click("rs", "addNewSkin")
            CheckEqual("Ошибка чтения Skins.dat", Messages.Last(), "a count that isn't a number")
            CheckEqual("two", File.ReadAllText(Path.Combine(Data, "skins", "Skins.dat")), "count left as it was")
        End Using
    End Sub
End Class
