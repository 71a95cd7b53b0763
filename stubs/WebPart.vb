' Serves the launcher's requests over HTTP from one data folder: the constructor makes the skins
' and cloaks folders and starts a listener on every host at the given port, and a background
' thread hands each request to the thread pool. Handle reads the whole body and picks an answer by
' the request's file name or by a folder in its path, giving 404 when nothing is produced and 500
' when an exception is thrown. Form posts to web.php go through Action, where a successful auth or
' debug login records a fresh session per user name in the sessions dictionary, whose count is
' OnlineCount. The lock on that dictionary also orders registrations, so two of them cannot append
' the same name to users.txt. Stored files are read through ReadStored, which returns nothing for
' a path that resolves outside the data folder.
Imports System.Security.Cryptography
Imports System.Text.RegularExpressions
''' <summary>
''' Stand-in for the launcher's web part. Answers every path the launcher's links name, whatever the
''' host of the request, so the launcher reaches it through http_proxy. Its data lives in one folder:
''' users.txt (login:password:balance), skins/ and cloaks/ (NAME.png, gallery Skins.dat),
''' clients/&lt;client&gt;/ (the client files that updates and the guard use), theme.xml, and
''' update_&lt;client&gt;.upd where an owner writes the update list by hand (else it is built).
''' </summary>
Public Class WebPart
    Private ReadOnly data As String
    Private ReadOnly version As String
    Private ReadOnly listener As New HttpListener
    Private ReadOnly sessions As New Dictionary(Of String, String)

    Public Sub New(dataFolder As String, port As Integer, launcherVersion As String)
        data = Path.GetFullPath(dataFolder)
        version = launcherVersion
        Directory.CreateDirectory(Path.Combine(data, "skins"))
        Directory.CreateDirectory(Path.Combine(data, "cloaks"))
        listener.Prefixes.Add("http://*:" & port & "/")
        listener.Start()
        Dim t As New Threading.Thread(AddressOf Serve) With {.IsBackground = True}
        t.Start()
    End Sub

    ''' <summary>Users that have logged in since the start.</summary>
    Public ReadOnly Property OnlineCount As Integer
        Get
            SyncLock sessions
                Return sessions.Count
            End SyncLock
        End Get
    End Property

    Public Sub [Stop]()
        listener.Stop()
    End Sub

    Private Sub Serve()
        Do
            Try
                Dim context As HttpListenerContext = listener.GetContext()
                Threading.ThreadPool.QueueUserWorkItem(Sub() Handle(context))
            Catch ex As Exception
                Exit Do
            End Try
        Loop
    End Sub

    Private Sub Handle(context As HttpListenerContext)
        Dim request = context.Request
        Dim body As Byte()
        Using reader As New MemoryStream
            request.InputStream.CopyTo(reader)
            body = reader.ToArray()
        End Using
        Dim status As Integer = 200
        Dim answer As Byte() = Nothing
        Dim type As String = "text/plain; charset=utf-8"
        Try
            Dim name As String = Path.GetFileName(Uri.UnescapeDataString(request.Url.AbsolutePath))
            If name = "web.php" Then
                answer = Text(Action(Web.HttpUtility.ParseQueryString(Encoding.UTF8.GetString(body))))
            ElseIf name = "upload.php" Then
                answer = Text(Upload(request.Headers("TYPE"), request.Headers("NAME"), request.ContentType, body))
            ElseIf name = "skin.php" Then
                answer = ReadStored("skins", request.QueryString("user_name") & ".png")
                type = "image/png"
            ElseIf name = "news.php" Then
                answer = Text("<html><body><h3>Новости</h3><p>Сервер работает. Время сервера: " & Date.Now.ToString("dd.MM.yyyy HH:mm") & "</p></body></html>")
                type = "text/html; charset=utf-8"
            ElseIf request.Url.AbsolutePath.Contains("/skins/") Then
                answer = ReadStored("skins", name)
            ElseIf request.Url.AbsolutePath.Contains("/online/") Then
                answer = BlankImage()
                type = "image/png"
            ElseIf name = "theme.xml" Then
                answer = ReadStored("", name)
            ElseIf name.StartsWith("update_") AndAlso name.EndsWith(".upd") Then
                answer = If(ReadStored("", name), Text(UpdateList(request.Url, name.Substring(7, name.Length - 11))))
            ElseIf request.Url.AbsolutePath.Contains("/clients/") Then
                Dim rel As String = Uri.UnescapeDataString(request.Url.AbsolutePath)
                type = "application/octet-stream"
                answer = ReadStored("", rel.Substring(rel.IndexOf("/clients/") + 1))
            End If
            If answer Is Nothing Then status = 404
        Catch ex As Exception
            Console.WriteLine(ex)
            status = 500
        End Try
        Console.WriteLine(status & " " & request.HttpMethod & " " & request.Url.ToString())
        Try
            context.Response.StatusCode = status
            context.Response.ContentType = type
            context.Response.ContentLength64 = If(answer Is Nothing, 0, answer.Length)
            If answer IsNot Nothing Then context.Response.OutputStream.Write(answer, 0, answer.Length)
            context.Response.Close()
        Catch ex As Exception
        End Try
    End Sub

    Private Function Action(form As Specialized.NameValueCollection) As String
        Select Case form("action")
            Case "reg"
                Return Register(form("user"), form("password"), form("repass"))
            Case "auth", "debug"
                Dim user As String() = FindUser(form("user"))
                If user Is Nothing OrElse user(1) <> form("password") Then Return Base64("Bad login")
                Dim session As String = Guid.NewGuid().ToString("N")
                SyncLock sessions
                    sessions(user(0)) = session
                End SyncLock
                Return Base64(version & ":" & session & ":" & user(2))
            Case "guard"
                Dim bin As String = Path.Combine(data, "clients", form("client"), "bin")
                Dim hashes As New List(Of String)
                For Each jar In {"jinput.jar", "lwjgl_util.jar", "lwjgl.jar", "minecraft.jar"}
                    hashes.Add(If(File.Exists(Path.Combine(bin, jar)), TextMd5(File.ReadAllText(Path.Combine(bin, jar), Encoding.Default)), ""))
                Next
                Return Base64(String.Join(":", hashes))
        End Select
        Return "Error"
    End Function

    Private Function Register(user As String, password As String, repass As String) As String
        If user Is Nothing OrElse Not Regex.IsMatch(user, "^[A-Za-z0-9_]{4,15}$") Then Return "Bad logn"
        If password Is Nothing OrElse Not Regex.IsMatch(password, "^[\x21-\x7E]{4,15}$") Then Return "Bad passwd"
        If repass <> password Then Return "Bad repasswd"
        SyncLock sessions
            Try
                If FindUser(user) IsNot Nothing Then Return "Account exists"
                File.AppendAllLines(Path.Combine(data, "users.txt"), {user & ":" & password & ":0"})
            Catch ex As Exception
                Return "Error"
            End Try
        End SyncLock
        Return "Registered"
    End Function

    Private Function FindUser(user As String) As String()
        Dim users As String = Path.Combine(data, "users.txt")
        If user Is Nothing OrElse Not File.Exists(users) Then Return Nothing
        For Each line In File.ReadAllLines(users)
            Dim fields As String() = line.Split(":"c)
            If fields.Length = 3 AndAlso fields(0).Equals(user, StringComparison.OrdinalIgnoreCase) Then Return fields
        Next
        Return Nothing
    End Function

    ''' <summary>Stores or deletes a skin or cloak, or stores the gallery count (TYPE data).</summary>
    Private Function Upload(type As String, name As String, contentType As String, body As Byte()) As String
        If name Is Nothing OrElse Not Regex.IsMatch(name, "^[A-Za-z0-9_]+$") Then Return "Error"
        Select Case type
            Case "skin", "cloak"
                File.WriteAllBytes(Path.Combine(data, type & "s", name & ".png"), FilePart(contentType, body))
            Case "data"
                File.WriteAllBytes(Path.Combine(data, "skins", name & ".dat"), FilePart(contentType, body))
            Case "delskin", "delcloak"
                File.Delete(Path.Combine(data, type.Substring(3) & "s", name & ".png"))
            Case Else
                Return "Error"
        End Select
        Return "OK"
    End Function

    ''' <summary>The file inside a multipart/form-data body, as WebClient.UploadFile sends it.</summary>
    Private Shared Function FilePart(contentType As String, body As Byte()) As Byte()
        Dim boundary As Byte() = Encoding.ASCII.GetBytes(vbCrLf & "--" & contentType.Substring(contentType.IndexOf("boundary=") + 9).Trim(""""c))
        Dim start As Integer = IndexOf(body, Encoding.ASCII.GetBytes(vbCrLf & vbCrLf), 0) + 4
        Dim finish As Integer = IndexOf(body, boundary, start)
        Dim part(finish - start - 1) As Byte
        Array.Copy(body, start, part, 0, part.Length)
        Return part
    End Function

    Private Shared Function IndexOf(haystack As Byte(), needle As Byte(), from As Integer) As Integer
        For i = from To haystack.Length - needle.Length
            Dim j As Integer = 0
            While j < needle.Length AndAlso haystack(i + j) = needle(j)
                j += 1
            End While
            If j = needle.Length Then Return i
        Next
        Throw New InvalidDataException("multipart body without its boundary")
    End Function

    ''' <summary>Lines url[cell]md5[cell]/path for every file of the client's folder.</summary>
    Private Function UpdateList(url As Uri, client As String) As String
        Dim folder As String = Path.Combine(data, "clients", client)
        If Not Directory.Exists(folder) Then Return Nothing
        Dim list As New StringBuilder
        For Each file In Directory.GetFiles(folder, "*", SearchOption.AllDirectories)
            Dim rel As String = file.Substring(folder.Length).Replace("\", "/")
            Dim link As String = url.GetLeftPart(UriPartial.Authority) & "/clients/" & Uri.EscapeDataString(client) & String.Join("/", Array.ConvertAll(rel.Split("/"c), AddressOf Uri.EscapeDataString))
            Using md5 As MD5 = MD5.Create(), stream As FileStream = IO.File.OpenRead(file)
                list.Append(link & "[cell]" & Hex(md5.ComputeHash(stream)) & "[cell]" & rel & vbCrLf)
            End Using
        Next
        Return list.ToString()
    End Function

    Private Function ReadStored(folder As String, name As String) As Byte()
        Dim full As String = Path.GetFullPath(Path.Combine(data, folder, name))
        If Not full.StartsWith(data & Path.DirectorySeparatorChar) OrElse Not File.Exists(full) Then Return Nothing
        Return File.ReadAllBytes(full)
    End Function

    Private Shared Function BlankImage() As Byte()
        Using image As New Drawing.Bitmap(88, 31), stream As New MemoryStream
            image.Save(stream, Drawing.Imaging.ImageFormat.Png)
            Return stream.ToArray()
        End Using
    End Function

    ''' <summary>The md5 the launcher's guard computes: of the file's text in the default encoding.</summary>
    Private Shared Function TextMd5(content As String) As String
        Using md5 As MD5 = MD5.Create()
            Return Hex(md5.ComputeHash(Encoding.Default.GetBytes(content)))
        End Using
    End Function

    Private Shared Function Hex(hash As Byte()) As String
        Return String.Concat(Array.ConvertAll(hash, Function(b) b.ToString("x2")))
    End Function

    Private Shared Function Base64(content As String) As String
        Return Convert.ToBase64String(Encoding.ASCII.GetBytes(content))
    End Function

    Private Shared Function Text(content As String) As Byte()
        Return If(content Is Nothing, Nothing, Encoding.UTF8.GetBytes(content))
    End Function
End Class
