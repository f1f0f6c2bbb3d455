Imports System.IO
Imports Xunit

Public Class TS3ClientQueryTests
    <Fact>
    Public Sub ConnectListsAndPokesThroughTheClientQuery()
        ' Without TeamSpeak the query stays unconnected and knows no one.
        Dim offline As New TS3ClientQuery("KEY")
        Assert.False(offline.connect())
        Assert.Empty(offline.getUsers())

        Dim pokes As New StringWriter
        Dim server As New ClientQueryServer("KEY", {"Leitstelle", "Nick One", "Nick|Two"}, pokes)
        Dim ts As New TS3ClientQuery("KEY")
        server.Start()
        Try
            Assert.False(New TS3ClientQuery("WRONG").connect())
            Assert.True(ts.connect())
            Assert.Equal({"Leitstelle", "Nick One", "Nick|Two"}, ts.getUsers())
            ts.PokeUser("Nick One", "Abfahrt: 1 Hauptbahnhof (06:00)")
            ' An empty driver box names no one.
            ts.PokeUser("", "Niemand")
            Assert.Equal("poke to Nick One: Abfahrt: 1 Hauptbahnhof (06:00)" & Environment.NewLine, pokes.ToString())
        Finally
            server.Stop()
        End Try
        ' Once TeamSpeak is gone for good, a command fails instead of retrying without end.
        Assert.Empty(ts.getUsers())
    End Sub
End Class
