Imports System.Net
Imports System.IO
Imports System.Security.Cryptography

Class DownloadPanel
    Inherits OptionPanel

    Dim progrBar As ProgressBar
    Dim loadLabel As Label
    Dim prLabel As Label

    ''' <summary>
    ''' Serves both the list download and every file download, and its completion events drive the
    ''' whole update, so each new request starts from the previous one's completion handler.
    ''' </summary>
    Private WithEvents DownloadClient As New WebClient

    ''' <summary>
    ''' One row of the update list: the file's URL, its expected MD5 as hex, the local target under
    ''' RootFolder, and the hash found on disk.
    ''' </summary>
    Private Structure UpdateFile
        Dim ServerPath As String
        Dim ServerHash_MD5 As String
        Dim LocalPath As String
        Dim LocalHash_MD5 As String
    End Structure

    ''' <summary>
    ''' Holds every listed entry whose path stays inside RootFolder; ChangedFiles holds those whose
    ''' local hash differs, downloaded in order.
    ''' </summary>
    Dim ListedFiles As New List(Of UpdateFile)
    Dim ChangedFiles As New List(Of UpdateFile)

    ''' <summary>
    ''' Index into ChangedFiles of the file in flight; the completion handler reads it to name a
    ''' failed file before advancing.
    ''' </summary>
    Dim CurrentNum As Integer = 0

    Dim RootFolder As String = Settings.mcpath & Util.GetSelectedServer()
    Dim NetFolder As String = Settings.updateLink

    Dim IsFileLoading = False

    ''' <summary>
    ''' Gathers messages across one run, each followed by a dashed separator; Downloader clears it.
    ''' </summary>
    Dim Errorlog As String = String.Empty
    Dim InfoFile As String = "update_" & Util.GetSelectedServer() & ".upd"

    ''' <summary>
    ''' vbNewLine becomes the CR and LF characters, so Split breaks on either and RemoveEmptyEntries
    ''' drops the empty piece between them in CRLF text.
    ''' </summary>
    Dim seprow() As Char = vbNewLine
    Dim sepcell() As String = {"[cell]"}

    Sub New(ByVal parent As PanelManager)
        MyBase.New(parent)
    End Sub

    Protected Overloads Overrides Sub InitChildrens()
        MyBase.InitChildrens()
        Call loadLabelInit()
        Call prLabelInit()
        Call progrBarInit()
    End Sub

    Private Sub progrBarInit()
        progrBar = New ProgressBar
        Call StyleTheme(progrBar, "progrBar", False)
        Pane.Controls.Add(progrBar)
    End Sub

    Private Sub loadLabelInit()
        Me.loadLabel = New Label
        Me.loadLabel.AutoSize = True
        StyleTheme(Me.loadLabel, "loadLabel")
        Me.Pane.Controls.Add(Me.loadLabel)
    End Sub

    Private Sub prLabelInit()
        Me.prLabel = New Label
        Me.prLabel.AutoSize = True
        StyleTheme(Me.prLabel, "prLabel")
        Me.Pane.Controls.Add(Me.prLabel)
    End Sub

    Private Sub StyleTheme(control As Control, controlName As String, Optional useFontBackColorAndText As Boolean = True)
        Util.StyleTheme("DownloadPanel", control, controlName, useFontBackColorAndText)
    End Sub

    ''' <summary>
    ''' After each file, a failure is logged with its local path, then either the next file starts
    ''' or, after the last, state is reset, the log is shown, both lists are cleared and control
    ''' returns to the parent.
    ''' </summary>
    Private Sub DownloadClient_DownloadFileCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs) Handles DownloadClient.DownloadFileCompleted
        If e.Error IsNot Nothing Then
            Errorlog &= ChangedFiles.Item(CurrentNum).LocalPath & ": " & e.Error.Message & vbNewLine & "----------" & vbNewLine
        End If

        CurrentNum += 1

        If CurrentNum < ChangedFiles.Count Then
            BeginDownload(CurrentNum)
        Else
            IsFileLoading = False
            CurrentNum = 0

            MessageBox.Show(If(Errorlog = String.Empty, "Обновление клиента завершено.", "Обновление клиента завершено с ошибками:" & vbNewLine & Errorlog))

            ListedFiles.Clear()
            ChangedFiles.Clear()

            Me.Parent.DownloadComp()
        End If
    End Sub

    Private Sub DownloadClient_DownloadProgressChanged(ByVal sender As Object, ByVal e As System.Net.DownloadProgressChangedEventArgs) Handles DownloadClient.DownloadProgressChanged
        ' The value is clamped to the old maximum before the maximum is taken from this event; a
        ' total of -1 for an unknown size becomes 0.
        progrBar.Value = Math.Min(e.BytesReceived, progrBar.Maximum)
        prLabel.Text = e.ProgressPercentage & "%"
        progrBar.Maximum = Math.Max(e.TotalBytesToReceive, 0)
    End Sub

    ''' <summary>
    ''' Each nonblank line of the list is split on [cell] into URL, expected hash and a path
    ''' appended to RootFolder, e.g. a third cell \mods\a.jar gives RootFolder &amp; "\mods\a.jar".
    ''' </summary>
    Private Sub DownloadClient_DownloadStringCompleted(ByVal sender As Object, ByVal e As System.Net.DownloadStringCompletedEventArgs) Handles DownloadClient.DownloadStringCompleted
        If e.Error IsNot Nothing Then
            Errorlog &= e.Error.Message & vbNewLine & "----------" & vbNewLine
            MessageBox.Show("Не удалось загрузить список обновлений:" & vbNewLine & Errorlog)
            Me.Parent.DownloadComp()
            Exit Sub
        End If

        Dim rows() As String = e.Result.Split(seprow, StringSplitOptions.RemoveEmptyEntries)

        Dim line As String, cells() As String
        Dim entry As UpdateFile

        For Each line In rows
            cells = line.Split(sepcell, StringSplitOptions.RemoveEmptyEntries)

            entry = New UpdateFile

            entry.ServerPath = cells(0)
            entry.ServerHash_MD5 = cells(1)
            entry.LocalPath = RootFolder & cells(2)

            If IsInsideRoot(entry.LocalPath) Then
                ListedFiles.Add(entry)
            Else
                Errorlog &= entry.LocalPath & vbNewLine & "----------" & vbNewLine
            End If
        Next

        Add_LocalHashes_makeDirs()

        ' With no differing files the run ends here, with the same reset and hand-back as after
        ' the last download.
        If ChangedFiles.Count = 0 Then
            IsFileLoading = False
            CurrentNum = 0

            MessageBox.Show("Нечего загружать!!!")

            ListedFiles.Clear()
            ChangedFiles.Clear()

            Me.Parent.DownloadComp()
        Else
            BeginDownload(CurrentNum)
        End If

    End Sub

    ''' <summary>
    ''' The root gets a trailing separator before the prefix test, so C:\mc\srv2\x does not count as
    ''' inside C:\mc\srv; an empty root means the current directory, and a path GetFullPath rejects
    ''' is logged and refused.
    ''' </summary>
    Private Function IsInsideRoot(filepath As String) As Boolean
        Try
            Dim root As String = RootFolder
            If String.IsNullOrEmpty(root) Then root = "."
            Dim rootFull As String = Path.GetFullPath(root).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) & Path.DirectorySeparatorChar
            Return Path.GetFullPath(filepath).StartsWith(rootFull, StringComparison.OrdinalIgnoreCase)
        Catch ex As Exception
            Errorlog &= ex.Message & vbNewLine & "----------" & vbNewLine
        End Try
        Return False
    End Function

    ''' <summary>
    ''' The label counts from one, e.g. index 0 of 3 files shows 1/3.
    ''' </summary>
    Private Sub BeginDownload(index As Integer)
        IsFileLoading = True
        loadLabel.Text = "Загрузка пакетов: " & CurrentNum + 1 & "/" & ChangedFiles.Count
        DownloadClient.DownloadFileAsync(New Uri(ChangedFiles.Item(index).ServerPath), ChangedFiles.Item(index).LocalPath)
    End Sub

    ''' <summary>
    ''' Returns the MD5 as two lowercase hex digits per byte, or -1 when the file is missing or
    ''' reading fails, which cannot equal a 32-character hex digest, so that file is downloaded.
    ''' </summary>
    Private Function GetHash(filepath As String) As String
        Try
            Dim MD5obj As New MD5CryptoServiceProvider
            Dim InputFileStream As System.IO.Stream
            Dim InputFileData() As Byte
            Dim MD5HashData As String

            MD5HashData = String.Empty

            If File.Exists(filepath) Then
                InputFileStream = New FileStream(filepath, FileMode.Open, FileAccess.Read)
            Else
                Return "-1"
            End If

            InputFileData = MD5obj.ComputeHash(InputFileStream)
            InputFileStream.Close()

            Dim LoopVar As Integer

            For LoopVar = 0 To InputFileData.Length - 1
                MD5HashData &= String.Format("{0:x2}", InputFileData(LoopVar))
            Next

            Return MD5HashData
        Catch ex As Exception
            Errorlog &= ex.Message & vbNewLine & "----------" & vbNewLine
        End Try
        Return "-1"
    End Function

    ''' <summary>
    ''' For Each yields copies of the structure, so the hash is stored on the copy and that copy
    ''' goes into ChangedFiles; ListedFiles entries keep no local hash.
    ''' </summary>
    Private Sub Add_LocalHashes_makeDirs()
        Dim item As UpdateFile
        For Each item In ListedFiles
            item.LocalHash_MD5 = GetHash(item.LocalPath)
            ' The comparison is case-sensitive, so list hashes must be lowercase hex to match
            ' GetHash.
            If Not item.ServerHash_MD5.Equals(item.LocalHash_MD5) Then
                ChangedFiles.Add(item)
                ' A folder that cannot be created is only logged; the entry stays in ChangedFiles.
                If Not Directory.Exists(Path.GetDirectoryName(item.LocalPath)) Then
                    Try
                        Directory.CreateDirectory(Path.GetDirectoryName(item.LocalPath))
                    Catch ex As Exception
                        Errorlog &= ex.Message & vbNewLine & "----------" & vbNewLine
                    End Try
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Root and list name are recomputed from the server selected now, since the field initializers
    ''' ran once at construction; the list URL is updateLink followed by update_&lt;server&gt;.upd.
    ''' </summary>
    Sub Downloader()
        Dim server As String = Util.GetSelectedServer()
        RootFolder = Settings.mcpath & server
        InfoFile = "update_" & server & ".upd"
        Errorlog = String.Empty
        DownloadClient.DownloadStringAsync(New Uri(NetFolder & InfoFile))
    End Sub

    Public Overrides Sub Show()
        MyBase.Show()
        Call Downloader()
    End Sub
End Class
