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
        server.Start()
        Try
            Assert.False(New TS3ClientQuery("WRONG").connect())
            Dim ts As New TS3ClientQuery("KEY")
            Assert.True(ts.connect())
            Assert.Equal({"Leitstelle", "Nick One", "Nick|Two"}, ts.getUsers())
            ts.PokeUser("Nick One", "Abfahrt: 1 Hauptbahnhof (06:00)")
            Assert.Equal("poke to Nick One: Abfahrt: 1 Hauptbahnhof (06:00)" & Environment.NewLine, pokes.ToString())
        Finally
            server.Stop()
        End Try
    End Sub
End Class
