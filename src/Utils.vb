Imports System.Text
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Security.Cryptography

Class Util
    ''' <summary>
    ''' Holds the last decoded login reply, shared by every caller of the class. It stays Nothing
    ''' until CheckLogInPass gets an answer, and that answer overwrites it even when the login
    ''' fails. GetBalance and LaunchMineCraft split it on ":" and read field 1 as the session and
    ''' field 2 as the balance, so they depend on a login having run first.
    ''' </summary>
    Shared sess As String
    ''' <param name="login">Логин пользователя</param>
    ''' <param name="password">Пароль пользователя</param>
    ''' <param name="test">Режим тестирования. По умолчанию выключен</param>
    ''' <returns>
    ''' SUCCESS -> Авторизация прошла успешно
    ''' NOT_MATCH -> Неверный пароль или логин
    ''' NOT_RESPONSE -> Сервер не отвечает
    ''' OLD_VERSION -> Устаревшая версия клиента, необходимо обновить
    ''' ERROR -> Внутрення ошибка сервера
    ''' </returns>
    Public Shared Function CheckLogInPass(login As String, password As String, Optional test As Boolean = False) As PostResult
        Try
            ' Test mode returns success without any request and leaves sess unchanged, so later
            ' launch steps see whatever sess held before.
            If test = True Then
                Return PostResult.LGR_SUCCESS
            Else
                ' Login and password are URL-encoded so that characters such as "&" or "=" cannot
                ' split the form body. The action is "debug" instead of "auth" when the debug
                ' setting is on, and the selected server name is sent as the client.
                Dim response As String = post(Settings.launchLink, "action=" + If(Settings.debug, "debug", "auth") + "&user=" + WebUtility.UrlEncode(login) + "&password=" + WebUtility.UrlEncode(password) + "&client=" + GetSelectedServer)
                ' The reply is expected in base64. A reply that is not base64 raises
                ' FormatException, which is handled below as a server error.
                sess = Encoding.ASCII.GetString(FromBase64(response))
                Debug("Получен раскодированный ответ... " & MaskSession(sess))
                ' Order matters here: a login failure is recognised before a generic "Error", and
                ' only a reply with neither is checked for the version. The version test is a
                ' substring match, so the decoded reply must contain the text of Settings.version
                ' somewhere.
                If sess.Contains("Bad login") Then
                    Return PostResult.LGR_NOT_MATCH
                ElseIf sess.Contains("Error") Then
                    Return PostResult.LGR_ERROR
                ElseIf Not sess.Contains(Settings.version) Then
                    Return PostResult.LGR_OLD_VERSION
                Else
                    Return PostResult.LGR_SUCCESS
                End If
            End If
        Catch ex As WebException
            ' Only a connection failure is handled here. Any other WebException status leaves the
            ' Try and still reaches the final return, so it is also reported as no response.
            If ex.Status = WebExceptionStatus.ConnectFailure Then
                Return PostResult.LGR_NOT_RESPONSE
            End If
        Catch ex As FormatException
            ' The answer is not base64, such as an error page of the web part.
            Return PostResult.LGR_ERROR
        End Try
        Return PostResult.LGR_NOT_RESPONSE
    End Function

    Shared Function RegNewUser(login As String, pass As String, repass As String) As RegResult
        Try
            Dim st As String = post(Settings.launchLink, "action=reg&user=" & WebUtility.UrlEncode(login) & "&password=" & WebUtility.UrlEncode(pass) & "&repass=" &
                                  WebUtility.UrlEncode(repass))
            MsgBox(st)

            ' The reply text is matched by substring in this order. A reply that matches none of
            ' these words ends at the final return as REG_NOT_RESPONSE.
            If st.Contains("Bad logn") Or st.Contains("Bad passwd") Or st.Contains("Bad repasswd") Then
                Return RegResult.REG_ERR_SPACES
            ElseIf st.Contains("Account exists") Then
                Return RegResult.REG_EXISTS
            ElseIf st.Contains("Error") Then
                Return RegResult.REG_ERROR
            ElseIf st.Contains("Registered") Then
                Return RegResult.REG_OK
            End If
        Catch ex As WebException
            If ex.Status = WebExceptionStatus.ConnectFailure Then
                Return RegResult.REG_NOT_RESPONSE
            End If
        End Try
        Return RegResult.REG_NOT_RESPONSE
    End Function

    Shared Function GetBalance(address As String, name As String) As String
        Try
            ' Field 2 of the colon-separated login reply is the balance, so "name:token:150" gives
            ' "150". A reply with fewer than three fields makes data(2) throw, and the Catch turns
            ' that into a message and 0.
            Dim data As String() = Split(Util.sess, ":")
            If data(2) = "" Then
                Return 0
            Else
                Return data(2)
            End If
        Catch
            MessageBox.Show("Ошибка загрузки баланса игрока!")
            Return 0
        End Try

    End Function

    ''' <summary>
    ''' Sends param as a form-encoded POST body and returns the response body as text. Network and
    ''' HTTP errors reach the callers as WebException, and the callers choose the result code.
    ''' </summary>
    Private Shared Function post(address As String, param As String, Optional ByVal fullmode As Boolean = True) As String
        Dim wClient As New WebClient()
        wClient.Headers(HttpRequestHeader.ContentType) = "application/x-www-form-urlencoded"
        Return wClient.UploadString(address, "POST", param)
    End Function

    Shared Sub StyleTheme(panel As String, control As Control, controlName As String, Optional useFontBackColorAndText As Boolean = True)
        ' The theme file is compared by MD5 with the copy built into the resources. When
        ' downloaded themes are off and the two differ, or the file is missing, the built-in theme
        ' overwrites the local one on every call.
        Dim checkTheme As String = If(File.Exists(Settings.mcpath + "theme.xml"), md5(File.ReadAllText(Settings.mcpath + "theme.xml")), "")
        Dim Actualtheme As String = md5(My.Resources.theme)
        If Not Settings.useDlTheme And Not checkTheme = Actualtheme Then
            File.WriteAllText(Settings.mcpath + "theme.xml", My.Resources.theme)
        End If
        Try
            ' The local file is read when it exists or when the "dltheme" setting is "1".
            ' Otherwise the theme is loaded from the update link over the network.
            Dim m_xmld As Xml.XPath.XPathDocument = New Xml.XPath.XPathDocument(
                If(File.Exists(Settings.mcpath + "theme.xml") OrElse SettingsInit.Get("dltheme") = "1",
                   Settings.mcpath + "theme.xml", Settings.updateLink + "theme.xml"))
            Dim control_text = "", loc = "", backcolor = "", forecolor = "", textFont = "", controlSize = "", fsize As Single
            ' Each attribute is looked up under /panel/{panel}/Controls/{controlName}. A missing
            ' node makes SelectSingleNode return Nothing and .Value throw, which ends in the Catch
            ' and closes the application.
            controlSize =
                (m_xmld.CreateNavigator().SelectSingleNode("/panel/" + panel + "/Controls/" + controlName + "/@size")) _
                .Value
            loc =
                (m_xmld.CreateNavigator().SelectSingleNode("/panel/" + panel + "/Controls/" + controlName + "/@loc")) _
                .Value
            Dim colors As String() = New String() {""}
            Dim forecolors As String() = New String() {""}
            If useFontBackColorAndText Then
                backcolor = m_xmld.CreateNavigator().SelectSingleNode("/panel/" + panel + "/Controls/" + controlName + "/@backcolor").Value
                forecolor = m_xmld.CreateNavigator().SelectSingleNode("/panel/" + panel + "/Controls/" + controlName + "/@forecolor").Value
                ' The font name is an attribute of the Controls element itself, so every control
                ' of one panel shares it, while the font size is set per control.
                textFont = m_xmld.CreateNavigator().SelectSingleNode("/panel/" + panel + "/Controls/@font").Value
                fsize = (m_xmld.CreateNavigator().SelectSingleNode("/panel/" + panel + "/Controls/" + controlName + "/@fontsize").ValueAsDouble)
                control_text = (m_xmld.CreateNavigator().SelectSingleNode("/panel/" + panel + "/Controls/" + controlName + "/@contname")).Value
                colors = Split(backcolor, ",")
                forecolors = Split(forecolor, ",")
            End If
            ' Location and size are "x,y" and "width,height" strings, so loc "10,20" becomes
            ' Point(10, 20).
            Dim locs As String() = Split(loc, ",")
            Dim sizes As String() = Split(controlSize, ",")
            With control
                .Location = New Point(CInt(locs(0)), CInt(locs(1)))
                .Size = New Size(CInt(sizes(0)), CInt(sizes(1)))
                If useFontBackColorAndText Then
                    ' Colors are four comma-separated numbers in alpha, red, green, blue order, as
                    ' Color.FromArgb takes them, so "255,30,30,30" is an opaque dark gray. Fewer
                    ' than four parts, or a value outside 0 to 255, throws into the Catch.
                    .BackColor = Color.FromArgb(CInt(colors(0)), CInt(colors(1)), CInt(colors(2)), CInt(colors(3)))
                    .ForeColor = Color.FromArgb(CInt(forecolors(0)), CInt(forecolors(1)), CInt(forecolors(2)),
                                        CInt(forecolors(3)))
                    .Font = New Font(textFont, fsize)
                    .Text = control_text
                End If
            End With
        Catch ex As Exception
            MessageBox.Show("Невозможно инциализировать элементы управления!" & vbLf & vbLf & ex.ToString, "Критическая ошибка")
            Application.Exit()
        End Try


    End Sub

    Shared Sub Launch(Optional ByVal game As String = "", Optional useGuard As Boolean = True, Optional useSession As Boolean = True)

        Util.Debug("Время записи: " & Date.Now)
        Util.Debug("Вход в Debug => Инициализация запуска... Запуск " & game)
        ' Dispatch is by exact, case-sensitive game name. Anything else, including the default
        ' empty string, is reported as unsupported.
        If game = "MineCraft" Then
            LaunchMineCraft(useGuard, useSession)
        ElseIf game = "QuateLin" Then
            System.Diagnostics.Process.Start("http://game-portal.example")
        Else
            Util.Debug(game & " не поддерживается!")
            MessageBox.Show("Данная игра не поддерживается в QuateLin Launcher", "Ошибка")
        End If
    End Sub

    Private Shared Sub StartJava(login As String, Optional memory As String = "1024", Optional session As String = "123456")
        Try

            ' A configured Java path wins over the one found from the Java home, where javaw.exe
            ' is used. Any failure from here to Process.Start lands in the Catch and is reported
            ' as Java not found.
            Dim java As String = If(Settings.useJavaPath, SettingsInit.Get("javapath"),
                                    JavaPath.GetJavaHome() & "\bin\javaw.exe")
            Util.Debug("Поиск путей Java... Путь " & java)
            Dim run As String
            Dim mcFld As String = Settings.mcpath & GetSelectedServer() & "/bin/"
            Util.Debug("Установка путей к MineCraft")
            ' Quotes around the class path and the native library folder keep paths with spaces
            ' whole, and entries are joined with ";". Memory is in megabytes and sets both the
            ' initial and maximum heap, so "1024" gives -Xmx1024M -Xms1024M. The main class is
            ' followed by the login and session as program arguments.
            run = "-cp " & Chr(34) & mcFld & "minecraft.jar;" & mcFld & "lwjgl.jar;" & mcFld &
                  "lwjgl_util.jar;" & mcFld & "jinput.jar" &
                  Chr(34) & " -Djava.library.path=" & Chr(34) & mcFld & "natives" & Chr(34) & " -Xmx" & memory & _
                  "M -Xms" & memory & "M " & Settings.mcClass & " " & login & " " & session
            ' The session is masked before logging because it appears in plain text inside the
            ' argument string.
            Util.Debug("Установка параметров " & MaskSession(run, session))
            Util.Debug("Запуск с параметрами " & java & ":" & MaskSession(run, session))
            Process.Start(java, run)
            Util.Debug("==========================Разделитель(Удалите этот файл!)==========================")
            If Settings.debug = True Then
                Util.Debug("getLog")
            End If
            ' The launcher closes once the process has been started and does not wait for the
            ' game.
            Application.Exit()
        Catch
            Util.Debug("Java не найдена.")
            MessageBox.Show("Не удалось найти Java. Попробуйте установить Java 7 x86 или переустановите текущую." & vbLf &
                            If(Settings.useJavaPath, "Настройте значение в 'Настройках'", Nothing))
        End Try
    End Sub

    Private Shared Sub LaunchMineCraft(useGuard As Boolean, Optional useSession As Boolean = True, Optional session As String = "123456")
        Try
            ' Field 1 of the login reply is the session. When sess is Nothing or useSession is
            ' off, the session keeps the parameter's default.
            Dim data As String() = Split(sess, ":")
            If useSession = True Then
                Util.Debug("Получения ответа ауентификации... Ответ:" & MaskSession(sess))
                Util.Debug("Разделение ответа на части...")
            End If
            If useSession = True And Not IsNothing(sess) Then
                session = If(data Is Nothing, "12345", data(1))
                Util.Debug("Получена сессия... " & MaskSession(session, session) & " => (Не говорите ее никому!!!)")
            End If
            If useGuard Then
                Dim mcFld As String = Settings.mcpath & GetSelectedServer() & "/bin/"
                Util.Debug("Установка путей к MineCraft " & mcFld)
                Dim jars(3) As String, guardResponse As String
                ' The server answers with base64 of colon-separated MD5 hashes. Their order must
                ' match the jars array below index by index, not the class path order in
                ' StartJava.
                guardResponse = post(Settings.launchLink, "action=guard&client=" + GetSelectedServer)
                Dim hashes As String() = Split(Encoding.ASCII.GetString(FromBase64(guardResponse)), ":")

                jars(0) = mcFld & "jinput.jar"
                jars(1) = mcFld & "lwjgl_util.jar"
                jars(2) = mcFld & "lwjgl.jar"
                jars(3) = mcFld & "minecraft.jar"
                For i = 0 To jars.Length - 1
                    ' Each file is read as text with the default encoding and hashed by md5, which
                    ' encodes it again with the same encoding, so expected hashes must be produced
                    ' the same way to match. A missing file or a short hash list also throws.
                    Dim hash As String = Util.md5(File.ReadAllText(jars(i), Encoding.Default))
                    Util.Debug("Проверка md5 файлов... Файл " + hash + " : " + hashes(i))
                    If hash <> hashes(i) Then
                        Util.Debug("Проверка не прошла успешно. md5: " + hash + "!=" + hashes(i))
                        ' Throwing here stops the launch before StartJava is called, and the Catch
                        ' shows the advice message instead.
                        Throw New Exception
                    End If
                Next
                Util.Debug("StartJava, проверка успешна =>")
                StartJava(SettingsInit.Get("username"), SettingsInit.Get("memory"), session)

            Else
                Util.Debug("StartJava, без проверки =>")
                StartJava(SettingsInit.Get("username"), SettingsInit.Get("memory"), session)
            End If
        Catch ex As Exception
            Util.Debug("Ошибка выполнения операции: " & ex.ToString())
            MessageBox.Show("Невозможно запустить клиент на сервере " & GetSelectedServer() & ". Попробуйте:" & vbLf & "-Перестать ломать защиту!" &
                            vbLf & "-Перезапустить клиент" &
                            vbLf & "-Обновить/Скачать клиент в вкладке 'Настройки'" &
                            vbLf &
                            "-Получить доступ к Интернету" & vbLf & "-Обратиться к Администрации сервера", "Сообщение")

        End Try
    End Sub

    Shared Function GetSelectedServer() As String
        ' A temporary ComboBox is filled by Settings.monitor from Settings.slist2 and used only to
        ' map the stored "server" index to its name. An index past the end of the list throws.
        Dim cbs As New ComboBox()
        Settings.monitor(Settings.slist2, cbs, False)
        cbs.SelectedIndex = SettingsInit.Get("server")
        Return cbs.SelectedItem

    End Function

    Public Shared Sub Debug(text As String, Optional type As String = "log")
        ' Text goes to the console and is appended to log.txt in the game folder only when debug
        ' is on and the type is "log". "getLog" opens the log only when that first condition
        ' fails, and type "error" throws only then as well.
        If Settings.debug = True And type = "log" Then
            Console.WriteLine(text)
            Dim path As String = Settings.mcpath & "log.txt"
            IO.File.AppendAllLines(path, {text})
        ElseIf text = "getLog" Then
            Process.Start(Settings.mcpath & "log.txt")
        ElseIf type = "error" Then
            Throw New Exception
        End If
    End Sub

    ''' <summary>
    ''' Replaces field 1 of a colon-separated reply, so "name:token:150" becomes "name:***:150". A
    ''' text without ":" is returned as it is.
    ''' </summary>
    Private Shared Function MaskSession(response As String) As String
        If response Is Nothing Then Return response
        Dim parts As String() = Split(response, ":")
        If parts.Length > 1 Then parts(1) = "***"
        Return Join(parts, ":")
    End Function

    Private Shared Function MaskSession(text As String, session As String) As String
        ' An empty session returns the text unchanged because String.Replace rejects an empty
        ' search string. Every occurrence of a non-empty session is replaced.
        If String.IsNullOrEmpty(text) OrElse String.IsNullOrEmpty(session) Then Return text
        Return text.Replace(session, "***")
    End Function

    ''' <summary>
    ''' Returns the digest as 32 lowercase hex characters, two per byte, after encoding the text
    ''' with the system's default code page.
    ''' </summary>
    Private Shared Function md5(strings As String) As String
        Dim MD5Obj As New MD5CryptoServiceProvider
        Dim bytesToHash() As Byte
        bytesToHash = System.Text.Encoding.Default.GetBytes(strings)
        bytesToHash = MD5Obj.ComputeHash(bytesToHash)
        Dim result As String = ""
        For Each b As Byte In bytesToHash
            result += b.ToString("x2")
        Next
        Return result
    End Function

    Shared Function GetServerProp(ip As String, port As Integer) As String()
        Try
            Dim result(2) As String
            result(0) = ""
            Dim reply As String = ""
            ' Only the first resolved address is tried.
            Dim hostEntry As IPHostEntry = Dns.GetHostEntry(ip)
            Dim address As IPAddress = hostEntry.AddressList(0)
            Dim ipe As IPEndPoint = New IPEndPoint(address, port)
            Dim socket As TcpClient = New TcpClient
            ' The request is a single byte 254. The reply is read into a fixed 256-byte buffer, so
            ' longer replies are cut off.
            Dim sendB As Byte() = New Byte(0) {254}
            Dim re As Byte() = New Byte(255) {}
            Try
                socket.Connect(ipe)
                socket.Client.Send(sendB, 0, sendB.Length, SocketFlags.None)
                socket.Client.Receive(re, re.Length, SocketFlags.None)
            Catch
                result(0) = "Ошибка подключения!"
            End Try
            socket.Close()

            ' A reply must begin with byte 255. After a failed connect the buffer is still all
            ' zeros, so this check also flags that case.
            If Not re(0) = 255 Then
                result(0) = "Ошибка подключения!"
            End If
            ' Each remaining byte becomes one character, skipping 255 and values up to 25. Zero
            ' bytes between characters are dropped, so bytes 65, 0, 66 give "AB".
            For Each b As Byte In re
                If Not b = 255 AndAlso b > 25 Then
                    reply = reply + ChrW(b)
                End If
            Next
            If result(0) = "" Then
                ' On success the text is split on "§" into its fields. On failure the result keeps
                ' the error text at index 0 with the other two entries Nothing, so callers should
                ' check index 0 first.
                result = reply.Split(New String() {"§"}, StringSplitOptions.None)
            End If
            Return result
        Catch
            Return New String() {"Ошибка подключения!"}
        End Try
    End Function

    Shared Sub postFile(name As String, type As String, data As String, Optional modeUpload As Boolean = True, Optional ByVal cont_type As String = "image/png")
        Try
            Dim client As WebClient = New WebClient()
            ' The content type, TYPE and NAME headers go with the upload to the upload link, and
            ' the content type defaults to PNG.
            client.Headers.Add("Content-Type", cont_type)
            client.Headers.Add("TYPE", type)
            client.Headers.Add("NAME", name)
            Dim attributes As String
            ' In upload mode, data is a local file path whose content is sent. Otherwise data
            ' itself is the POST body.
            If modeUpload Then
                Dim responseArray As Byte() = client.UploadFile(Settings.uploadLink, "POST", data)
                attributes = Encoding.UTF8.GetString(responseArray, 0, responseArray.Length)
            Else
                attributes = client.UploadString(Settings.uploadLink, "POST", data)
            End If

            client.Headers.Clear()
        Catch
            MessageBox.Show("Ошибка подключения")
            Exit Sub
        End Try
    End Sub

    Private Shared Function FromBase64(base64 As String) As Byte()
        ' A null reply is rejected explicitly with ArgumentNullException instead of being passed
        ' to Convert.
        If base64 Is Nothing Then
            Throw New ArgumentNullException("base64")
        End If
        Return Convert.FromBase64String(base64)
    End Function
End Class
''' <summary>
''' SUCCESS -> Авторизация прошла успешно
''' NOT_MATCH -> Неверный пароль или логин
''' NOT_RESPONSE -> Сервер не отвечает
''' OLD_VERSION -> Устаревшая версия клиента, необходимо обновить
''' ERROR -> Внутрення ошибка сервера
''' </summary>
Enum PostResult
    ''' <summary>
    ''' Members take the implicit values 0 to 4 in this order, so LGR_SUCCESS is also the enum's
    ''' default value.
    ''' </summary>
    LGR_SUCCESS
    LGR_NOT_MATCH
    LGR_NOT_RESPONSE
    LGR_OLD_VERSION
    LGR_ERROR
End Enum

''' <summary>
''' OK -> Принят, пользователь зарегестрирован
''' NOT_RESPONSE -> Не отвечает
''' ERR_SPACES -> Ошибка лишние пробелы или пустая строка
''' EXISTS -> Уже существует такой пользователь
''' </summary>
Enum RegResult
    ''' <summary>
    ''' REG_OK is 0, the value of any RegResult that is never set.
    ''' </summary>
    REG_OK
    REG_NOT_RESPONSE
    REG_ERR_SPACES
    REG_EXISTS
    REG_ERROR
End Enum
