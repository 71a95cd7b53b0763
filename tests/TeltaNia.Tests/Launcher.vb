Imports System.Reflection
''' <summary>
''' The launcher as a user starts it: the real Main form, whose Load builds the PanelManager and its
''' pages. Pages and controls are reached through the program's own fields.
''' </summary>
Class Launcher
    Implements IDisposable
    Public ReadOnly Form As Main
    Public ReadOnly Manager As PanelManager

    ''' <summary>
    ''' Starts as a new process would, with settings.ini holding the given lines, or as it is left
    ''' when keepSettings.
    ''' </summary>
    Sub New(ParamArray settingsLines As String())
        Me.New(False, settingsLines)
    End Sub

    Sub New(keepSettings As Boolean, ParamArray settingsLines As String())
        Settings.slist.Clear()
        CType(GetType(SettingsInit).GetField("options", BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing), IDictionary(Of String, String)).Clear()
        Directory.CreateDirectory(Settings.mcpath)
        If Not keepSettings Then File.WriteAllLines(Settings.mcpath & "settings.ini", settingsLines)
        Form = New Main()
        Form.Show()
        Manager = Harness.Field(Form, "pm")
        Application.DoEvents()
    End Sub

    ''' <summary>A control of a page: ap, rp, cp, op, dp or rs.</summary>
    Function Control(page As String, name As String) As Control
        Return Harness.Field(Harness.Field(Manager, page), name)
    End Function

    Function Visible(page As String) As Boolean
        Return CType(Harness.Field(Harness.Field(Manager, page), "privatePane"), Panel).Visible
    End Function

    ''' <summary>Clicks a button or a label.</summary>
    Sub Click(page As String, name As String)
        Dim target = Control(page, name)
        GetType(Control).GetMethod("OnClick", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(target, {EventArgs.Empty})
        Application.DoEvents()
    End Sub

    ''' <summary>Logs in from the login page with the chosen mode (0 cabinet, 1 play at once).</summary>
    Sub LogIn(user As String, password As String, Optional mode As Integer = 0)
        Type("ap", "username", user)
        Type("ap", "password", password)
        CType(Control("ap", "offline"), ComboBox).SelectedIndex = mode
        Click("ap", "btnLogin")
    End Sub

    ''' <summary>Waits, as a user does, until the picture has loaded (Mono's PictureBox loads one at a time).</summary>
    Sub WaitForPicture(page As String, name As String)
        Dim download = GetType(PictureBox).GetProperty("ImageDownload", BindingFlags.Instance Or BindingFlags.NonPublic)
        Harness.WaitFor(Function() Not CType(download.GetValue(Control(page, name)), Net.WebClient).IsBusy)
    End Sub

    Sub Type(page As String, name As String, text As String)
        Control(page, name).Text = text
    End Sub

    Sub Dispose() Implements IDisposable.Dispose
        CType(Harness.Field(Manager, "timer"), Timer).Stop()
        Form.Dispose()
    End Sub
End Class
