Imports ELROREX.Leitstelle.API.ServerCommunication

Class MainWindow
    ''' <summary>
    ''' The open main window, through which the cards and boards reach the connections.
    ''' </summary>
    Public Shared Instance As MainWindow
    Public conn As New Connection
    ''' <summary>
    ''' The TeamSpeak ClientQuery, with the API key from the environment variable TS3_APIKEY.
    ''' Without TeamSpeak it stays unconnected.
    ''' </summary>
    Public TS As New TS3ClientQuery(Environment.GetEnvironmentVariable("TS3_APIKEY"))

    Sub New()
        InitializeComponent()
        Instance = Me
        TS.connect()
        CC_main.Content = New MainView(Me)
    End Sub
End Class
