' Stand-in for the UC server (see Server.vb): the console program. "UCServer.exe [port]" listens
' on 127.0.0.1 (port 21050 by default) with the data in UCServer.dat beside it. Lines typed on the
' console stand for the world outside:
'   call <from> <to>       an outside number calls a device
'   answer <number>        the outside number called answers
'   hangup <number>        the outside number hangs up
'   state <ShortName> <STATE>   a device's State (ONLINE, OFFLINE, NOMONITOR, NOCALLS, NOLICENSE)

Module Program
    Sub Main(args() As String)
        Dim server As New Server(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "UCServer.dat"))
        server.Start(If(args.Length > 0, CInt(args(0)), 21050))
        Console.WriteLine("UC server stand-in listening on 127.0.0.1:" & server.Port)
        Do
            Dim sLine As String = Console.ReadLine()
            ' Without a console to read, it serves until it is stopped.
            If sLine Is Nothing Then Thread.Sleep(Timeout.Infinite)
            Dim words() As String = sLine.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
            If words.Length = 0 Then Continue Do
            Select Case LCase(words(0))
                Case "call" : If words.Length = 3 Then server.ExternalCall(words(1), words(2))
                Case "answer" : If words.Length = 2 Then server.ExternalAnswer(words(1))
                Case "hangup" : If words.Length = 2 Then server.ExternalHangup(words(1))
                Case "state" : If words.Length = 3 Then server.SetDeviceState(words(1), words(2))
                Case Else : Console.WriteLine("call <from> <to> | answer <number> | hangup <number> | state <ShortName> <STATE>")
            End Select
        Loop
    End Sub
End Module
