Imports Microsoft.VisualBasic
Class Settings
    ''' <summary>
    ''' Launcher Name
    ''' </summary>
    Friend Shared launcherName As String = "GallaVel Launcher"
    ''' <summary>
    ''' Launcher Version
    ''' </summary>
    Friend Shared version As String = "0.8.1.2"
    ''' <summary>
    ''' Link, where lies WebPart
    ''' </summary>
    Friend Shared launchLink As String = "http://forum.gameportal.example/launcher/beta/web.php"
    ''' <summary>
    ''' Link, where lies all skins
    ''' </summary>
    Friend Shared skinLink As String = "http://forum.gameportal.example/launcher/beta/skin.php?user_name="
    ''' <summary>
    ''' Link, where lies all news
    ''' </summary>
    Friend Shared newsLink As String = "http://forum.gameportal.example/launcher/beta/news.php"
    ''' <summary>
    ''' SiteLink
    ''' </summary>
    Friend Shared siteLink As String = "http://forum.gameportal.example/"
    ''' <summary>
    ''' Update Link
    ''' </summary>
    Friend Shared updateLink As String = "http://forum.gameportal.example/launcher/beta/"
    Friend Shared uploadLink As String = "http://forum.gameportal.example/launcher/beta/upload.php"
    Friend Shared randomSkin As String = "http://forum.gameportal.example/launcher/beta/skins/"
    Friend Shared debug As Boolean = False 'Disable inject launcher
    Friend Shared slist As New Dictionary(Of String, String) 'Server List
    Friend Shared slist2 As New Dictionary(Of String, String) 'Server List
    'Path to minecraft
    Friend Shared mcpath As String = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "/.gallavel/"
    Friend Shared binary As String = mcpath & "bin/" 'Path to binary directory
    Friend Shared mcClass As String = "net.minecraft.client.Minecraft" 'Minecraft main class
    Friend Shared useDlTheme As Boolean = False 'Disable theme
    Friend Shared useReg As Boolean = True 'Disable register
    Friend Shared goRegLink As Boolean = True 'Disable RegLink
    Friend Shared useOffline As Boolean = True 'Disable Offline
    Friend Shared useNews As Boolean = True 'Disable News
    Friend Shared useMonitor As Boolean = False 'Disable minecraft server monitor
    Friend Shared useLauncherMonitor As Boolean = False 'Disable launcher server monitor
    Friend Shared useSkins As Boolean = True 'Disable Skins
    Friend Shared useCloak As Boolean = True 'Disable Cloaks
    Friend Shared useGallery As Boolean = True 'Disable Gallery
    Friend Shared useAddNewSkin As Boolean = True 'Disable add new skin to gallery.
    Friend Shared useBalance As Boolean = True 'Disable balance
    Friend Shared useJavaPath As Boolean = True 'Disable javaPath
    Friend Shared useGuard As Boolean = True 'Disable guard
    ''' <summary>
    ''' Show and init monitor
    ''' </summary>
    ''' <param name="list">Server list</param>
    ''' <param name="cmb">Combobox</param>
    Friend Shared Sub monitor(ByRef list As Dictionary(Of String, String), Optional ByRef cmb As ComboBox = Nothing, Optional ByVal useLinks As Boolean = True)
        If (list.Count = 0) Then
            Dim server1 As String = "PD - Industrial"
            Dim server2 As String = "Ensemplix.ru - HITECH"
            Dim server3 As String = "Ensemplix.ru - COGITO"
            Dim server4 As String = "Ensemplix.ru - CARNAGE"
            Dim server5 As String = "Ensemplix.ru - DAVIDS"
            Dim server6 As String = "Ensemplix.ru - AMBER"
            Dim server7 As String = "Ensemplix.ru - MAGNUS"
            Dim server8 As String = "Ensemplix.ru - THEOS"
            Dim server9 As String = "Ensemplix.ru - DEDAL"
            If (useLinks) Then
                list.Add(server1, "203.0.113.10:25566")
                list.Add(server2, "http://ensemplix.ru/online/hitech.png?1359873482")
                list.Add(server3, "http://ensemplix.ru/online/cogito.png?1352364183")
                list.Add(server4, "http://ensemplix.ru/online/carnage.png?1352364183")
                list.Add(server5, "http://ensemplix.ru/online/davids.png?1352364183")
                list.Add(server6, "http://ensemplix.ru/online/amber.png?1352364183")
                list.Add(server7, "http://ensemplix.ru/online/magnus.png?1352364183")
                list.Add(server8, "http://ensemplix.ru/online/theos.png?1359809882")
                list.Add(server9, "http://ensemplix.ru/online/dedal.png?1359873482")
            End If
            If Not IsNothing(cmb) Then
                cmb.Items.Add(server1)
                cmb.Items.Add(server2)
                cmb.Items.Add(server3)
                cmb.Items.Add(server4)
                cmb.Items.Add(server5)
                cmb.Items.Add(server6)
                cmb.Items.Add(server7)
                cmb.Items.Add(server8)
                cmb.Items.Add(server9)
            End If
        End If
    End Sub
End Class
