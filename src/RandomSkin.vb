Imports System.IO

''' <summary>
''' Gallery browser panel. It shows one numbered skin at a time from the shared gallery in two
''' picture boxes, and lets the user step or jump between numbers. It can also install the shown
''' skin for the current user or upload a new skin as the next number.
''' </summary>
Class RandomSkin
    Inherits ThemePanel
    Private skinShow1 As PictureBox
    Private skinShow2 As PictureBox
    Private back As Button
    Private fwd As Button
    Private backBtn As Button
    Private search As Button
    Private installSkin As Label
    Private addNewSkin As Label
    Private searchLabel As Label
    Private searchNum As TextBox
    Private filedialog As New OpenFileDialog
    Private Client As New System.Net.WebClient()
    ''' <summary>
    ''' Set once load has fetched the gallery count, so that download runs only on the first Show.
    ''' It is set even when the download fails.
    ''' </summary>
    Private countLoaded As Boolean = False
    Private rand As New Random
    ''' <summary>
    ''' skinCount is the gallery size and skinNumber the skin on screen. load leaves both at 0 when
    ''' the gallery is empty or Skins.dat cannot be read.
    ''' </summary>
    Dim skinCount As Integer
    Dim skinNumber As Integer
    Private Count As Integer

    Public Sub New(ByVal parent As PanelManager)
        MyBase.New(parent, parent.Form.Size, 0, 0)
    End Sub
    ''' <summary>
    ''' Controls go into Pane in this order, which is also their z-order. backgroundInit only sets
    ''' the pane colour, so its position here does not matter.
    ''' </summary>
    Protected Overrides Sub InitChildrens()
        skinShow1Init()
        skinShow2Init()
        backgroundInit()
        backInit()
        fwdInit()
        goBackInit()
        searchInit()
        searchNumInit()
        searchLabelInit()
        installSkinInit()
        addNewSkinInit()
    End Sub

    Private Sub searchLabelInit()
        searchLabel = New Label
        StyleTheme(searchLabel, "searchLabel")
        Pane.Controls.Add(searchLabel)
    End Sub
    Private Sub searchNumInit()
        searchNum = New TextBox
        StyleTheme(searchNum, "searchNum")
        AddHandler searchNum.KeyDown, AddressOf searchEnter
        Pane.Controls.Add(searchNum)
    End Sub
    Private Sub searchInit()
        search = New Button
        StyleTheme(search, "search")
        AddHandler search.Click, AddressOf searchSkin
        Pane.Controls.Add(search)
    End Sub
    Private Sub goBackInit()
        backBtn = New Button
        StyleTheme(backBtn, "backBtn")
        backBtn.UseVisualStyleBackColor = True
        AddHandler backBtn.Click, AddressOf backBtnClick
        Pane.Controls.Add(backBtn)
    End Sub

    Private Sub skinShow1Init()
        skinShow1 = New PictureBox
        skinShow1.Enabled = False
        StyleTheme(skinShow1, "skinShow1", False)
        Pane.Controls.Add(skinShow1)
    End Sub

    Private Sub skinShow2Init()
        skinShow2 = New PictureBox
        skinShow2.Enabled = False
        StyleTheme(skinShow2, "skinShow2", False)
        Pane.Controls.Add(skinShow2)
    End Sub

    Private Sub backInit()
        back = New Button
        StyleTheme(back, "back")
        back.Text = "<<"
        back.UseVisualStyleBackColor = True
        AddHandler back.Click, AddressOf backward
        Pane.Controls.Add(back)
    End Sub

    Private Sub fwdInit()
        fwd = New Button
        StyleTheme(fwd, "fwd")
        fwd.Text = ">>"
        fwd.UseVisualStyleBackColor = True
        AddHandler fwd.Click, AddressOf forward
        Pane.Controls.Add(fwd)
    End Sub

    Private Sub installSkinInit()
        installSkin = New Label
        installSkin.AutoSize = True
        installSkin.Cursor = Cursors.Hand
        StyleTheme(installSkin, "installSkin", True, Settings.useAddNewSkin)
        AddHandler installSkin.MouseMove, AddressOf installMouseMove
        AddHandler installSkin.MouseLeave, AddressOf installMouseLeave
        AddHandler installSkin.Click, AddressOf install
        Pane.Controls.Add(installSkin)
    End Sub

    Private Sub addNewSkinInit()
        addNewSkin = New Label
        addNewSkin.AutoSize = True
        addNewSkin.Cursor = Cursors.Hand
        StyleTheme(addNewSkin, "addNewSkin")
        AddHandler addNewSkin.MouseMove, AddressOf addNewMouseMove
        AddHandler addNewSkin.MouseLeave, AddressOf addNewMouseLeave
        AddHandler addNewSkin.Click, AddressOf LoadToLibrary
        ' The label is always created and wired, but it is placed on the pane only when uploads
        ' are enabled in Settings.
        If Settings.useAddNewSkin Then
            Pane.Controls.Add(addNewSkin)
        End If
    End Sub

    Private Sub backgroundInit()
        Me.Pane.BackColor = Color.FromArgb(28, 27, 27)
    End Sub

    Private Sub backBtnClick()
        Me.Parent.FromRand()
    End Sub

    Private Sub searchEnter(ByVal sender As Object, ByVal e As KeyEventArgs)
        If e.KeyCode = Keys.Enter Then
            Call Me.searchSkin()
        End If
    End Sub

    Private Sub addNewMouseLeave()
        Me.addNewSkin.ForeColor = Color.DeepSkyBlue
    End Sub
    Private Sub addNewMouseMove()
        Me.addNewSkin.ForeColor = Color.Red
    End Sub
    Private Sub installMouseLeave()
        Me.installSkin.ForeColor = Color.DeepSkyBlue
    End Sub
    Private Sub installMouseMove()
        Me.installSkin.ForeColor = Color.Red
    End Sub

    Private Sub StyleTheme(ByVal control As Control, ByVal controlName As String, Optional useFontBackColorAndText As Boolean = True, Optional upgal As Boolean = True)
        Util.StyleTheme("RandomSkin", control, controlName, useFontBackColorAndText)
    End Sub

    ''' <summary>
    ''' Steps to the next number and wraps from the last to 1. With skinCount 5, 5 goes to 1 and 3
    ''' goes to 4.
    ''' </summary>
    Private Sub forward()
        If skinNumber = skinCount Then
            skinNumber = 1
        Else
            skinNumber = skinNumber + 1
        End If
        Me.showSkin(skinNumber)
    End Sub
    ''' <summary>
    ''' Steps back and wraps from 1 to skinCount. With skinCount 5, 1 goes to 5.
    ''' </summary>
    Private Sub backward()
        If skinNumber = 1 Then
            skinNumber = skinCount
        Else
            skinNumber = skinNumber - 1
        End If
        Me.showSkin(skinNumber)
    End Sub
    ''' <summary>
    ''' The number becomes the value of skinLink's trailing query parameter, followed by a mode of 1
    ''' or 2. Number 7 gives URLs ending in 7&amp;mode=1 and 7&amp;mode=2.
    ''' </summary>
    Private Sub showSkin(number As String)
        Me.skinShow1.ImageLocation = Settings.skinLink & number & "&mode=1"
        Me.skinShow2.ImageLocation = Settings.skinLink & number & "&mode=2"
    End Sub
    ''' <summary>
    ''' Uploads a local PNG as the next gallery number. It reads the count from the server,
    ''' increments it and posts Skins.dat, then posts the image under the new number and shows it.
    ''' </summary>
    Private Sub LoadToLibrary()
        filedialog.Filter = "Изображение 64x32 (*.png)|*.png"
        filedialog.FilterIndex = 1
        filedialog.FileName = Nothing
        filedialog.RestoreDirectory = True
        If filedialog.ShowDialog() = DialogResult.OK Then
            Dim skinFile As New System.IO.FileInfo(filedialog.FileName)
            Dim fileLength = skinFile.Length
            Dim skinImage As New System.Drawing.Bitmap(filedialog.FileName)
            Dim width As Single = skinImage.PhysicalDimension.Width
            Dim height As Single = skinImage.PhysicalDimension.Height
            skinImage.Dispose()
            ' Only a 64 by 32 image under 4500 bytes is uploaded. The other branches report
            ' whether the size, the dimensions or both were rejected.
            If (fileLength < 4500 And width = 64 And height = 32) Then
                Try
                    ' The count is read anew from the gallery, since others may have added skins.
                    Client.DownloadFile(Settings.randomSkin & "Skins.dat", Settings.mcpath & "Skins.dat")
                    ' An empty Skins.dat is a gallery with no skins yet.
                    Dim countText = File.ReadAllText(Settings.mcpath & "Skins.dat")
                    Count = If(countText = "", "0", countText)
                Catch
                    MessageBox.Show("Ошибка чтения Skins.dat")
                    Exit Sub
                End Try
                ' A Skins.dat holding 7 gives Count 8, and the new skin is posted under the name
                ' 8.
                Count = Count + 1
                Try
                    ' The incremented count is written locally and posted before the image is
                    ' sent. If writing fails, nothing is posted.
                    File.WriteAllText(Settings.mcpath & "Skins.dat", Count)
                Catch
                    MessageBox.Show("Ошибка записи Skins.dat")
                    Exit Sub
                End Try
                Util.postFile("Skins", "data", Settings.mcpath & "Skins.dat", True, "file/text")
                ' A temporary copy named after the new number is made in the current directory and
                ' removed after the post. File.Copy does not overwrite, so any existing file of
                ' that name is deleted first.
                If File.Exists(Count & ".png") Then
                    File.Delete(Count & ".png")
                End If
                File.Copy(filedialog.FileName, Count & ".png")
                Util.postFile(Count.ToString, "skin", filedialog.FileName, True, "image/png")
                File.Delete(Count & ".png")
                ' The view jumps to the new skin, which is now the last number.
                skinCount = Count
                skinNumber = skinCount
                Me.showSkin(skinNumber)
                MessageBox.Show("Скин успешно загружен !", "Загрузка скина")
            ElseIf (fileLength > 4500 And width = 64 And height = 32) Then
                MessageBox.Show("Ошибка ! Файл большого размера !", "Загрузка скина")
            ElseIf (fileLength < 4500 And (width <> 64 Or height <> 32)) Then
                MessageBox.Show("Ошибка ! Файл не соответствует пропорциональным размерам !", "Загрузка скина")
            Else
                MessageBox.Show("Ошибка ! Файл не соответствует параметрам скина !", "Загрузка скина")
            End If
        End If
    End Sub
    ''' <summary>
    ''' Jumps to the number typed in searchNum. Empty or non-numeric text becomes 0, and the range
    ''' check rejects it with an error. The check also rejects any number above skinCount, such as
    ''' 12 when skinCount is 10.
    ''' </summary>
    Private Sub searchSkin()
        Dim wanted As String
        wanted = If(searchNum.Text = "" OrElse Not IsNumeric(searchNum.Text), "0", searchNum.Text)
        If (wanted > skinCount Or wanted <= 0) Then
            MessageBox.Show("Данного скина не существует!", "Ошибка")
            Return
        Else
            skinNumber = wanted
            showSkin(wanted)
        End If

    End Sub
    ''' <summary>
    ''' Fetches skinNumber.png from the randomSkin folder into the current directory, posts it as
    ''' the skin of the stored username, then deletes the local copy. If a file of that name already
    ''' exists, it is posted without downloading.
    ''' </summary>
    Private Sub install()
        Dim path As String = skinNumber & ".png"
        Try
            If Not File.Exists(path) Then
                Client.DownloadFile(Settings.randomSkin & path, path)
            End If
        Catch
            MessageBox.Show("Не удалось установить скин!", "Ошибка")
            Exit Sub
        End Try
        Util.postFile(SettingsInit.Get("username"), "skin", path, True, "image/png")
        File.Delete(path)
        MessageBox.Show("Скин успешно установлен!", "Установка скина")
    End Sub
    ''' <summary>
    ''' On the first call only, downloads Skins.dat, takes its text as the gallery count, copies it
    ''' into searchNum and picks a random start. Later calls just redisplay skinNumber.
    ''' </summary>
    Private Sub load()
        If countLoaded = False Then
            Try
                Client.DownloadFile(Settings.randomSkin & "Skins.dat", Settings.mcpath & "Skins.dat")
                skinCount = File.ReadAllText(Settings.mcpath & "Skins.dat")
                searchNum.Text = skinCount
            Catch ex As Exception
                MessageBox.Show("Skins.dat не существует в папке " & Settings.randomSkin & ". Создайте его там пустым.")
            End Try
            countLoaded = True
            ' Random.Next excludes its upper bound, so skinCount + 1 yields 1 to skinCount
            ' inclusive; with skinCount 3 the start is 1, 2 or 3. An empty gallery starts at 0.
            skinNumber = If(skinCount > 0, rand.Next(1, skinCount + 1), 0)
        End If
        Me.showSkin(skinNumber)
    End Sub
    ''' <summary>
    ''' The count is fetched when the panel is first shown rather than at construction, after the
    ''' base class has made it visible.
    ''' </summary>
    Public Overrides Sub Show()
        MyBase.Show()
        Me.load()
    End Sub
End Class
