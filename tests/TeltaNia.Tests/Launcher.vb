Imports System.Reflection
''' <summary>
''' The launcher as a user starts it: the real Main form, whose Load builds the PanelManager and its
''' pages. Pages and controls are reached through the program's own fields.
''' </summary>
Class Launcher
    Implements IDisposable
    Public ReadOnly Form As Main
    Public ReadOnly Manager As PanelManager

    ''' <summary>Starts with the given settings.ini lines, or none.</summary>
    Sub New(ParamArray settingsLines As String())
        Settings.slist.Clear()
        Directory.CreateDirectory(Settings.mcpath)
        File.WriteAllLines(Settings.mcpath & "settings.ini", settingsLines)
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

    Sub Type(page As String, name As String, text As String)
        Control(page, name).Text = text
    End Sub

    Sub Dispose() Implements IDisposable.Dispose
        CType(Harness.Field(Manager, "timer"), Timer).Stop()
        Form.Dispose()
    End Sub
End Class
