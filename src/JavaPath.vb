Imports Microsoft.Win32
''' <summary>
''' Finds the installed Java for Util.StartJava when Settings.useJavaPath is off.
''' </summary>
Class JavaPath
    ''' <summary>
    ''' Home folder of the current Java Runtime Environment from the registry, else JAVA_HOME.
    ''' </summary>
    Shared Function GetJavaHome() As String
        Using jre As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\JavaSoft\Java Runtime Environment")
            If jre IsNot Nothing Then
                Dim current As String = jre.GetValue("CurrentVersion")
                If current IsNot Nothing Then
                    Using home As RegistryKey = jre.OpenSubKey(current)
                        If home IsNot Nothing AndAlso home.GetValue("JavaHome") IsNot Nothing Then Return home.GetValue("JavaHome")
                    End Using
                End If
            End If
        End Using
        Return Environment.GetEnvironmentVariable("JAVA_HOME")
    End Function
End Class
