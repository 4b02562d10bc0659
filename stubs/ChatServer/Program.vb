' Stand-in for the chat server, which can't be had here: the command-line start (PORT [DATAFILE]) and the administrator's console commands.
Imports System.Threading

Module Program
    Function Main(ByVal Args() As String) As Integer
        Dim Port As Integer
        If Args.Length < 1 OrElse Not Integer.TryParse(Args(0), Port) Then
            Console.Error.WriteLine("Usage: mono ChatServer.exe PORT [DATAFILE]")
            Return 2
        End If
        Dim Server As New clsChatServer(If(Args.Length > 1, Args(1), Nothing))
        Server.Start(Port)
        AddHandler Server.VisitorNotice, AddressOf Console.WriteLine
        Console.WriteLine("Chat-server stand-in on 127.0.0.1:" & Server.Port.ToString & "; console commands: close USERNAME, site SITEKEY SETTING VALUE, visitor ... (see the README).")
        ' The console stands for the server's administrator; with no console input it just serves.
        Do
            Dim Line As String = Console.ReadLine
            If Line Is Nothing Then
                Thread.Sleep(Timeout.Infinite)
                Return 0
            End If
            Dim Words() As String = Line.Split(New Char() {" "c}, 4, StringSplitOptions.RemoveEmptyEntries)
            If Words.Length = 2 AndAlso Words(0) = "close" Then
                Server.CloseSession(Words(1))
            ElseIf Words.Length = 4 AndAlso Words(0) = "site" Then
                Server.SetSiteSetting(Words(1), Words(2), Words(3))
            ElseIf Words.Length > 0 AndAlso Words(0) = "visitor" Then
                Console.WriteLine(Server.VisitorCommand(Line))
            ElseIf Words.Length > 0 Then
                Console.WriteLine("Unknown command.")
            End If
        Loop
    End Function
End Module
