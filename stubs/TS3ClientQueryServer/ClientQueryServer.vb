' Stand-in for the TeamSpeak 3 client's ClientQuery, a host program that these machines lack. It
' serves on localhost:25639 the commands that TS3ClientQuery sends (auth, whoami,
' channelclientlist, clientpoke) for the clients named on its command line, and writes each poke
' to its output:
'   dotnet run --project stubs/TS3ClientQueryServer -- APIKEY "Nick One" "Nick Two" ...
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Public Class ClientQueryServer
    Private Const Ok As String = "error id=0 msg=ok"
    Private ReadOnly apiKey As String
    Private ReadOnly nicknames As List(Of String)
    Private ReadOnly output As TextWriter
    Private ReadOnly listener As New TcpListener(IPAddress.Loopback, 25639)
    Private ReadOnly clients As New List(Of TcpClient)

    ''' <summary>
    ''' The clients get clid 1, 2, ... in the order given and all sit in channel 1; the first is
    ''' one's own.
    ''' </summary>
    Sub New(apiKey As String, nicknames As IEnumerable(Of String), output As TextWriter)
        Me.apiKey = apiKey
        Me.nicknames = nicknames.ToList
        Me.output = output
    End Sub

    Public Sub Start()
        listener.Start()
        Task.Run(Sub()
                     Try
                         While True
                             Dim client = listener.AcceptTcpClient()
                             SyncLock clients
                                 clients.Add(client)
                             End SyncLock
                             Task.Run(Sub() Serve(client))
                         End While
                     Catch ex As SocketException
                         ' Stop ends the loop.
                     End Try
                 End Sub)
    End Sub

    ''' <summary>
    ''' Stops listening and drops every connection, as when TeamSpeak quits.
    ''' </summary>
    Public Sub [Stop]()
        listener.Stop()
        SyncLock clients
            clients.ForEach(Sub(c) c.Close())
        End SyncLock
    End Sub

    Private Sub Serve(client As TcpClient)
        Using client
            Dim reader As New StreamReader(client.GetStream)
            Dim writer As New StreamWriter(client.GetStream) With {.AutoFlush = True}
            Dim authenticated As Boolean = False
            writer.WriteLine("TS3 Client stand-in")
            writer.WriteLine("selected schandlerid=1")
            Dim line = reader.ReadLine()
            While line IsNot Nothing
                Dim words = line.Trim.Split(" "c)
                Dim args = words.Skip(1).Select(Function(w) w.Split("="c, 2)).Where(Function(p) p.Length = 2).ToDictionary(Function(p) p(0), Function(p) p(1))
                Dim clid As Integer = 0
                If args.ContainsKey("clid") Then Integer.TryParse(args("clid"), clid)
                If Not authenticated AndAlso words(0) <> "auth" Then
                    writer.WriteLine("error id=1 msg=not\sauthenticated")
                ElseIf words(0) = "auth" Then
                    authenticated = args.GetValueOrDefault("apikey") = apiKey
                    writer.WriteLine(If(authenticated, Ok, "error id=1 msg=invalid\sapikey"))
                ElseIf words(0) = "whoami" Then
                    writer.WriteLine("clid=1 cid=1")
                    writer.WriteLine(Ok)
                ElseIf words(0) = "channelclientlist" Then
                    If args.GetValueOrDefault("cid") = "1" Then
                        writer.WriteLine(String.Join("|", nicknames.Select(Function(n, i) "clid=" & (i + 1) & " cid=1 client_nickname=" & n.Replace(" ", "\s").Replace("|", "\p"))))
                    End If
                    writer.WriteLine(Ok)
                ElseIf words(0) = "clientpoke" AndAlso clid >= 1 AndAlso clid <= nicknames.Count Then
                    SyncLock output
                        output.WriteLine("poke to " & nicknames(clid - 1) & ": " & args.GetValueOrDefault("msg", "").Replace("\s", " ").Replace("\p", "|"))
                    End SyncLock
                    writer.WriteLine(Ok)
                Else
                    writer.WriteLine("error id=1 msg=invalid\scommand")
                End If
                line = reader.ReadLine()
            End While
        End Using
    End Sub
End Class

Module Program
    Sub Main(args As String())
        Dim server As New ClientQueryServer(args(0), args.Skip(1), Console.Out)
        server.Start()
        Console.WriteLine("ClientQuery stand-in on localhost:25639")
        Thread.Sleep(Timeout.Infinite)
    End Sub
End Module
