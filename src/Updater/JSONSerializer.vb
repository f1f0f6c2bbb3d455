Imports System.IO
Imports System.Runtime.Serialization.Json
Imports System.Runtime.Serialization
Imports System.Text
Namespace Updater
Public Class JSONSerializer(Of TType As Class)
    Private Sub New()
    End Sub
    ''' <summary>
    ''' Takes the given object instance of type TType and returns 
    ''' a string containing the JSON representation
    ''' </summary>
    ''' <param name="instance">The object to serialize</param>
    ''' <returns>A string containing the JSON representation of the 
    ''' serialized object</returns>
    Public Shared Function Serialize(instance As TType) As String
        Dim serializer As New DataContractJsonSerializer(GetType(TType))
        Using stream As New MemoryStream()
            serializer.WriteObject(stream, instance)
            Return Encoding.UTF8.GetString(stream.ToArray())
        End Using
    End Function

    ''' <summary>
    ''' Takes the given JSON string and returns a new instance of
    ''' TType with its properties set to the corresponding values
    ''' from the JSON string
    ''' </summary>
    ''' <param name="json">The JSON string to deserialize</param>
    ''' <returns>A new instance of TType that is set to the values
    ''' from the JSON string</returns>
    Public Shared Function DeSerialize(json As String) As TType
        Using stream As New MemoryStream(Encoding.UTF8.GetBytes(json))
            Dim serializer As New DataContractJsonSerializer(GetType(TType))
            Return TryCast(serializer.ReadObject(stream), TType)
        End Using
    End Function
End Class

<DataContract>
Public Class UpdateData
    <DataMember()> Public v_name As String
    <DataMember()> Public v_version As String
    <DataMember()> Public v_internal As Integer
    <DataMember()> Public v_executable As String
    <DataMember()> Public v_files As List(Of DownloadFile)
    <DataMember()> Public v_validate As String

End Class
<DataContract>
Public Class DownloadFile
    <DataMember()> Public v_filename As String
    <DataMember()> Public v_hash As String
    <DataMember()> Public v_size As Integer


    ''' <summary>
    ''' Returns file name, hash and size separated by semicolons
    ''' </summary>
    ''' <returns></returns>
    Public Overrides Function ToString() As String
        Return $"{ v_filename};{ v_hash};{ v_size}"

    End Function
End Class
End Namespace
