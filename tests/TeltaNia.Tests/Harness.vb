Imports System.Reflection
''' <summary>
''' Runs every public shared Sub of the classes named *Tests in this assembly, against the stand-ins
''' of stubs/ (web part through http_proxy, game server on loopback), and prints "N passed, N failed".
''' Modal message boxes are answered and recorded by a timer, as a user would close them.
''' </summary>
Module Harness
    Public Const WebPort As Integer = 18431, GamePort As Integer = 18432, ClosedPort As Integer = 18433
    ''' <summary>
    ''' The process id keeps separate runs apart, so the theme.xml copy, which has no overwrite
    ''' flag, finds no earlier file.
    ''' </summary>
    Public Root As String = Path.Combine(Path.GetTempPath(), "teltania-tests-" & Process.GetCurrentProcess().Id)
    Public Data As String = Path.Combine(Root, "web")
    ''' <summary>
    ''' The bin folder of the client "PD - Industrial", whose four jars the web part's guard action
    ''' hashes.
    ''' </summary>
    Public Client As String = Path.Combine(Data, "clients", "PD - Industrial", "bin")
    Public Web As Stubs.WebPart
    Public Game As Stubs.GameServer
    ''' <summary>
    ''' Messages gets the text of each message box the timer closes, in order. Answers gives the
    ''' result for the next boxes, and OK once it is empty.
    ''' </summary>
    Public Messages As New List(Of String)
    Public Answers As New Queue(Of DialogResult)
    ''' <summary>
    ''' A Key of Nothing means no file pick is pending.
    ''' </summary>
    Private fileAnswer As KeyValuePair(Of FileDialog, String)

    Function Main() As Integer
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", Path.Combine(Root, "config"))
        Environment.SetEnvironmentVariable("http_proxy", "http://127.0.0.1:" & WebPort)
        Environment.SetEnvironmentVariable("JAVAW_LOG", Path.Combine(Root, "javaw.log"))
        Directory.CreateDirectory(Client)
        ' Each jar gets distinct text, so each guard hash differs.
        For Each jar In {"jinput", "lwjgl_util", "lwjgl", "minecraft"}
            File.WriteAllText(Path.Combine(Client, jar & ".jar"), jar & " of the test client")
        Next
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "theme.xml"), Path.Combine(Data, "theme.xml"))
        StartStubs()
        ' The WinForms timer also ticks inside the message loop of a modal box, so boxes opened
        ' during a click are answered.
        Dim closer As New Timer With {.Interval = 50}
        AddHandler closer.Tick, AddressOf AnswerDialogs
        closer.Start()
        ' Snapshots the non-public static Boolean fields of Settings once; before each test they
        ' are put back, so no test inherits another's flags. Public fields are not included.
        Dim flags = GetType(Settings).GetFields(BindingFlags.NonPublic Or BindingFlags.Static).Where(Function(f) f.FieldType Is GetType(Boolean)).ToDictionary(Function(f) f, Function(f) f.GetValue(Nothing))
        Dim passed As Integer = 0, failed As Integer = 0
        For Each type In GetType(Harness).Assembly.GetTypes()
            If Not type.Name.EndsWith("Tests") Then Continue For
            ' Public, Static and DeclaredOnly select only the public shared methods of the class
            ' itself, so private helpers such as Picture and LauncherMonitor are not run.
            ' Reflection gives no guaranteed order, so tests must not depend on each other's
            ' state.
            For Each test In type.GetMethods(BindingFlags.Public Or BindingFlags.Static Or BindingFlags.DeclaredOnly)
                Messages.Clear()
                Answers.Clear()
                For Each flag In flags
                    flag.Key.SetValue(Nothing, flag.Value)
                Next
                Try
                    test.Invoke(Nothing, Nothing)
                    passed += 1
                    Console.WriteLine("PASS " & type.Name & "." & test.Name)
                Catch ex As TargetInvocationException
                    failed += 1
                    Console.WriteLine("FAIL " & type.Name & "." & test.Name & ": " & ex.InnerException.ToString())
                End Try
            Next
        Next
        Console.WriteLine(passed & " passed, " & failed & " failed")
        Return If(failed = 0, 0, 1)
    End Function

    Private Sub StartStubs()
        ' The web part returns this version in its auth answer.
        Web = New Stubs.WebPart(Data, WebPort, Settings.version)
        Game = New Stubs.GameServer(GamePort, Web)
    End Sub

    ''' <summary>Runs the action while the web part is down, then starts the stand-ins anew.</summary>
    Sub WithWebPartDown(action As Action)
        ' Stopping both listeners ends their accept loops; StartStubs in Finally binds the same
        ' ports again with new objects.
        Web.Stop()
        Game.Stop()
        Try
            action()
        Finally
            StartStubs()
        End Try
    End Sub

    ''' <summary>The next file dialog that opens picks this file.</summary>
    Sub AnswerFile(dialog As FileDialog, file As String)
        fileAnswer = New KeyValuePair(Of FileDialog, String)(dialog, file)
    End Sub

    Private Sub AnswerDialogs(sender As Object, e As EventArgs)
        ' The list is copied first, because closing a form changes OpenForms while the loop runs.
        For Each form As Form In New List(Of Form)(Application.OpenForms.Cast(Of Form)())
            ' Forms are recognised by type name and read through private fields, so this depends
            ' on the WinForms implementation having these form types and fields.
            If form.GetType().Name = "MessageBoxForm" Then
                Messages.Add(CStr(Field(form, "msgbox_text")))
                ' Setting DialogResult closes the modal box, and ShowDialog returns this value to
                ' its caller.
                form.DialogResult = If(Answers.Count > 0, Answers.Dequeue(), DialogResult.OK)
            ElseIf form.GetType().Name = "DialogForm" AndAlso fileAnswer.Key IsNot Nothing Then
                ' Fields are read from the recorded FileDialog. Typing the path and clicking the
                ' open button accepts it, and clearing the answer afterwards makes one answer
                ' serve one dialog.
                CType(Field(fileAnswer.Key, "fileNameComboBox"), ComboBox).Text = fileAnswer.Value
                CType(Field(fileAnswer.Key, "openSaveButton"), Button).PerformClick()
                fileAnswer = Nothing
            End If
        Next
    End Sub

    ''' <summary>A private field of the object or of one of its base classes.</summary>
    Function Field(target As Object, name As String) As Object
        ' GetField with NonPublic does not return private fields declared on a base type, so the
        ' loop climbs the hierarchy until one matches.
        Dim type As Type = target.GetType()
        Do
            Dim info = type.GetField(name, BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public)
            If info IsNot Nothing Then Return info.GetValue(target)
            type = type.BaseType
        Loop While type IsNot Nothing
        Throw New MissingFieldException(target.GetType().Name, name)
    End Function

    ''' <summary>Lets the message loop run until the condition holds; fails after the timeout.</summary>
    Sub WaitFor(condition As Func(Of Boolean), Optional seconds As Integer = 10)
        ' The condition is tested before each pause, so it passes at once if already true.
        ' DoEvents lets asynchronous loads and the dialog timer run while waiting.
        Dim deadline = Date.Now.AddSeconds(seconds)
        Do Until condition()
            If Date.Now > deadline Then Throw New TimeoutException("condition not reached")
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        Loop
    End Sub

    ''' <summary>The javaw.exe stand-in of stubs/.</summary>
    Function Java() As String
        ' Goes five levels up from the output folder to the repository's stubs folder, so it holds
        ' only for that layout.
        Return Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../../stubs/javaw.exe"))
    End Function

    ''' <summary>A PNG of that size, of noise where it must be large, written under the test folder.</summary>
    Function Png(width As Integer, height As Integer, Optional noisy As Boolean = False) As String
        ' The name comes from the size and the noise flag, and the generator is seeded with the
        ' width. So the same call always rewrites identical bytes, which lets tests compare stored
        ' files with a second Png call.
        Dim file As String = Path.Combine(Root, width & "x" & height & If(noisy, "noise", "") & ".png")
        Dim random As New Random(width)
        Using image As New Drawing.Bitmap(width, height)
            For x = 0 To width - 1
                For y = 0 To height - 1
                    ' Plain pixels form a gradient that compresses well. Noisy ones are random
                    ' 32-bit ARGB values, alpha included, which barely compress and so make the
                    ' large file.
                    image.SetPixel(x, y, If(noisy, Drawing.Color.FromArgb(random.Next()), Drawing.Color.FromArgb(255, x * 3 Mod 256, y * 5 Mod 256, 90)))
                Next
            Next
            image.Save(file, Drawing.Imaging.ImageFormat.Png)
        End Using
        Return file
    End Function

    Sub Check(condition As Boolean, what As String)
        If Not condition Then Throw New Exception("expected: " & what)
    End Sub

    Sub CheckEqual(expected As Object, actual As Object, what As String)
        ' Object.Equals also compares the boxed types, so 20UI and 20 differ; callers pass
        ' matching types such as 20UI for Maximum.
        If Not Object.Equals(expected, actual) Then Throw New Exception(what & ": expected <" & CStr(expected) & "> but was <" & CStr(actual) & ">")
    End Sub
End Module
