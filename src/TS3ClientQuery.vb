Imports System.Net.Sockets
Imports System.IO

''' <summary>
''' Wraps a line-based text query connection: connect must succeed before the user methods return
''' data, and every request goes through getAnswer.
''' </summary>
Public Class TS3ClientQuery

    Private cl As New TcpClient
    Private sw As StreamWriter
    Private sr As StreamReader
    Private apikey As String
    Private isReady As Boolean = False
    ''' <summary>
    ''' getAnswer locks on this object, so only one request-and-reply exchange uses the shared
    ''' streams at a time.
    ''' </summary>
    Private slock As String = ""

    Public Sub New(apikey As String)
        Me.apikey = apikey
    End Sub

    Public Function connect() As Boolean
        Try
            ' A failed connect is swallowed here; the Connected check below decides the result.
            cl.Connect("localhost", 25639)
        Catch
        End Try
        If (cl.Connected) Then
            sw = New StreamWriter(cl.GetStream)
            sr = New StreamReader(cl.GetStream)
            Dim s As String
            ' Greeting lines are discarded until one containing schandler arrives, and only then
            ' is the auth command sent.
            Do
                s = sr.ReadLine
            Loop Until s.Contains("schandler")
            Dim ans = getAnswer("auth apikey=" + apikey)
            If ans.Item1 Then
                isReady = True
                Return True
            Else
                cl.Close()
                Return False
            End If

        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Sends one command and collects every non-blank reply line until a line containing msg=,
    ''' which is not itself added; success means that line contains msg=ok. On any exception it
    ''' reconnects and recursively retries the same command. It returns False with the lines
    ''' gathered so far only when reconnecting fails.
    ''' </summary>
    Public Function getAnswer(order As String) As Tuple(Of Boolean, List(Of String))
        Dim data As New List(Of String)
        Dim s As String
        SyncLock slock
            Try
                sw.WriteLine(order)
                sw.Flush()
                Do
                    s = sr.ReadLine
                    If s.Trim <> "" AndAlso Not s.Contains("msg=") Then data.Add(s)
                Loop Until s.Contains("msg=")

            Catch ex As Exception

                cl.Close()
                cl = New TcpClient
                If Not connect() Then Return New Tuple(Of Boolean, List(Of String))(False, data)
                Return getAnswer(order)
            End Try
        End SyncLock


        Return New Tuple(Of Boolean, List(Of String))(s.Contains("msg=ok"), data)
    End Function

    Public Function getUsers() As List(Of String)
        Dim data = getUserNameAndID()

        Return (From x In data Select x.Item1).ToList
    End Function

    Public Function getUserNameAndID() As List(Of Tuple(Of String, Integer))
        Dim data As New List(Of Tuple(Of String, Integer))
        If isReady Then

            Dim ans = getAnswer("whoami")
            If ans.Item1 Then
                ' Takes the second space-separated token of the first whoami line, e.g. "clid=5
                ' cid=12" gives "cid=12", which is passed as-is to channelclientlist.
                Dim channelid = ans.Item2.First().Split(" ")(1)
                ans = getAnswer("channelclientlist " + channelid)
                If ans.Item1 Then
                    ' Clients are separated by | and fields by spaces. Nicknames turn \s back into
                    ' a space and \p into |. A client entry without clid keeps Id -1.
                    For Each x As String In ans.Item2.First.Split("|")
                        Dim Nick = ""
                        Dim Id = -1
                        For Each z As String In x.Split(" ")
                            If z.StartsWith("client_nickname=") Then Nick = z.Split("=")(1).Split(" ")(0).Replace("\s", " ").Replace("\p", "|")
                            If z.StartsWith("clid=") Then Id = CInt(z.Split("=")(1).Split(" ")(0))
                        Next

                        data.Add(New Tuple(Of String, Integer)(Nick, Id))
                    Next
                End If
            End If
        End If
        Return data
    End Function

    Public Sub PokeUser(username As String, message As String)
        Dim Userlist = getUserNameAndID()
        For Each x In Userlist
            If x.Item1 = username Then
                ' Spaces in the message are escaped as \s. Every client whose nickname matches
                ' exactly is poked, and the reply is ignored.
                getAnswer("clientpoke clid=" + x.Item2.ToString + " msg=" + message.Replace(" ", "\s"))
            End If
        Next
    End Sub
End Class
