''' <summary>
''' Creates a PanelManager for this form when it loads and starts it.
''' </summary>
Public Class Main

    Private pm As PanelManager

    Private Sub Main_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        pm = New PanelManager(Me)
        pm.Begin()
    End Sub
End Class
