Imports System.Net.Sockets
''' <summary>
''' Stand-in for the game server that the launcher monitor pings (Util.GetServerProp): listens on
''' loopback and answers the one-byte 0xFE ping with 0xFF and "motd§online§max", where online is
''' the number of users that have logged in through the web part stand-in.
''' </summary>
Public Class GameServer
    Public Const MaxPlayers As Integer = 20
    Private ReadOnly listener As TcpListener
    Private ReadOnly web As WebPart

    Public Sub New(port As Integer, web As WebPart)
        Me.web = web
        listener = New TcpListener(IPAddress.IPv6Any, port)
        listener.Server.DualMode = True
        listener.Start()
        Dim t As New Threading.Thread(AddressOf Serve) With {.IsBackground = True}
        t.Start()
    End Sub

    Public Sub [Stop]()
        listener.Stop()
    End Sub

    Private Sub Serve()
        Do
            Try
                Using client As TcpClient = listener.AcceptTcpClient()
                    Dim stream = client.GetStream()
                    If stream.ReadByte() = &HFE Then
                        Dim text As String = "Stub server§" & web.OnlineCount & "§" & MaxPlayers
                        Dim packet As New List(Of Byte) From {&HFF, CByte(text.Length >> 8), CByte(text.Length And &HFF)}
                        packet.AddRange(Encoding.BigEndianUnicode.GetBytes(text))
                        stream.Write(packet.ToArray(), 0, packet.Count)
                    End If
                End Using
            Catch ex As Exception
                Exit Do
            End Try
        Loop
    End Sub
End Class
