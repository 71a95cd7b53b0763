' Stand-in starter: runs the web part and the game server of the launcher monitor until killed.
' Usage: mono Stubs.exe <data folder> <web port> <game port> <launcher version>
Module Program
    Sub Main(args As String())
        Dim web As New WebPart(args(0), CInt(args(1)), args(3))
        Dim game As New GameServer(CInt(args(2)), web)
        Console.WriteLine("web part on port " & args(1) & ", game server on port " & args(2))
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub
End Module
