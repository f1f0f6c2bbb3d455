Imports System.IO
Imports System.Net
Imports System.Security.Cryptography

Namespace Updater
Public Class Checking


    Private Shared ReadOnly Log As NLog.Logger = NLog.LogManager.GetCurrentClassLogger()
    ''' <summary>
    ''' Downloads data.php as JSON, then MD5-hashes each listed local file and returns True at the
    ''' first mismatch. An exception such as a missing or unreadable file is logged and also counts
    ''' as an update. Forward slashes in listed names become backslashes for the local path.
    ''' </summary>
    Public Shared Function UpdateAvailable(path As String, parentURL As String) As Boolean
        Dim wC As New WebClient
        Dim data As UpdateData = JSONSerializer(Of UpdateData).DeSerialize(wC.DownloadString(parentURL + "data.php"))

        For Each df In data.v_files

            Try

                If Hash_generator("md5", IO.Path.Combine(path, df.v_filename.Replace("/", "\"))) <> df.v_hash Then Return True
            Catch ex As Exception
                Log.Error(ex, "Error in Updater")
                Return True
            End Try
        Next
        Return False
    End Function

    ''' <summary>
    ''' Only md5, sha1 and sha256 are recognised, in any letter case; any other name shows an error
    ''' box and returns an empty string.
    ''' </summary>
    Private Shared Function Hash_generator(hash_type As String, file_name As String) As String
        Dim x As HashAlgorithm
        If hash_type.ToLower = "md5" Then x = MD5.Create()
        If hash_type.ToLower = "sha1" Then x = SHA1.Create()
        If hash_type.ToLower = "sha256" Then x = SHA256.Create()
        If x Is Nothing Then
            MsgBox("Unknown type of hash : " & hash_type, MsgBoxStyle.Critical)
            Return ""
        End If
        Dim strm As FileStream = File.OpenRead(file_name)
        Try
            strm.Position = 0
            Dim hashBytes As Byte() = x.ComputeHash(strm)
            Return ToHexString(hashBytes)
        Finally
            strm.Close()
            x.Dispose()
        End Try
    End Function

    Private Shared Function ToHexString(array As Byte()) As String
        Dim y As String = ""

        For i = 0 To array.Length - 1
            ' Each byte becomes two uppercase hex digits, and the whole string is lowered at the
            ' end, so bytes 10 and 255 give "0aff".
            y += array(i).ToString("X2")
        Next
        Return y.ToLower
    End Function
End Class
End Namespace
