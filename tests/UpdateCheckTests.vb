Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Reflection.Emit
Imports System.Security.Cryptography
Imports Client.Updater
Imports Xunit

''' <summary>
''' Each check serves a chosen file list to Checking.UpdateAvailable over a local HTTP listener, and
''' then asserts its answer for a folder whose file contents the test wrote itself.
''' </summary>
Public Class UpdateCheckTests
    Shared Sub New()
        ' Client.dll carries WPF's RootNamespaceAttribute, from System.Xaml, which has no runtime
        ' here. DataContractJsonSerializer reads the assembly's attributes, so a blank System.Xaml
        ' holding only that attribute type stands in for it.
        AddHandler AppDomain.CurrentDomain.AssemblyResolve,
            Function(sender, e)
                ' Only a request for System.Xaml is answered; returning Nothing for any other name
                ' leaves the normal resolution result in place.
                If New AssemblyName(e.Name).Name <> "System.Xaml" Then Return Nothing
                Dim xaml = AssemblyBuilder.DefineDynamicAssembly(New AssemblyName("System.Xaml"), AssemblyBuilderAccess.Run)
                xaml.DefineDynamicModule("System.Xaml").DefineType("System.Windows.Markup.RootNamespaceAttribute", TypeAttributes.Public, GetType(Attribute)).CreateType()
                Return xaml
            End Function
    End Sub

    ''' <summary>
    ''' Serves data.php on 127.0.0.1 for one request while UpdateAvailable checks the folder.
    ''' </summary>
    Private Shared Function Check(folder As String, files As List(Of DownloadFile), Optional subPath As String = "") As Boolean
        ' Port 0 lets the system pick a free port, and the probe stops at once so that
        ' HttpListener can bind that port.
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim url = "http://127.0.0.1:" & CType(probe.LocalEndpoint, IPEndPoint).Port & "/"
        probe.Stop()
        ' Disposing the listener after UpdateAvailable returns also ends a GetContext that is
        ' still waiting.
        Using listener As New HttpListener
            listener.Prefixes.Add(url)
            listener.Start()
            Dim json = JSONSerializer(Of UpdateData).Serialize(New UpdateData With {.v_files = files})
            ' The background task answers exactly one request.
            Task.Run(Sub()
                         Dim context = listener.GetContext()
                         ' Any other path gets a 404, such as a request under the "missing/"
                         ' subPath.
                         If context.Request.Url.AbsolutePath = "/data.php" Then
                             context.Response.OutputStream.Write(Text.Encoding.UTF8.GetBytes(json))
                         Else
                             context.Response.StatusCode = 404
                         End If
                         context.Response.Close()
                     End Sub)
            Return Checking.UpdateAvailable(folder, url & subPath)
        End Using
    End Function

    ''' <summary>
    ''' The hash is the lowercase hex MD5 of the UTF-8 bytes, which matches what File.WriteAllText
    ''' stores, so Listed("Client.dll", "eins") matches the file written with "eins".
    ''' </summary>
    Private Shared Function Listed(name As String, content As String) As DownloadFile
        Return New DownloadFile With {.v_filename = name, .v_hash = Convert.ToHexStringLower(MD5.HashData(Text.Encoding.UTF8.GetBytes(content)))}
    End Function

    <Fact>
    Public Sub UpdateAvailableComparesEveryListedFile()
        ' A fresh temporary folder keeps files from earlier runs out of the comparison.
        Dim folder = Directory.CreateTempSubdirectory().FullName
        File.WriteAllText(Path.Combine(folder, "Client.dll"), "eins")
        File.WriteAllText(Path.Combine(folder, "NLog.dll"), "zwei")

        ' Both listed hashes match the files on disk, so no update is reported.
        Assert.False(Check(folder, New List(Of DownloadFile) From {Listed("Client.dll", "eins"), Listed("NLog.dll", "zwei")}))
        ' The listed content "neu" differs from the "zwei" on disk.
        Assert.True(Check(folder, New List(Of DownloadFile) From {Listed("Client.dll", "eins"), Listed("NLog.dll", "neu")}))
        ' Updater.exe is listed but absent from the folder, so an update is reported although
        ' Client.dll matches.
        Assert.True(Check(folder, New List(Of DownloadFile) From {Listed("Client.dll", "eins"), Listed("Updater.exe", "drei")}))
        ' A failed download reaches the caller as a WebException, which start-up reports.
        Assert.Throws(Of WebException)(Function() Check(folder, New List(Of DownloadFile), "missing/"))
    End Sub
End Class
