' Stand-in for the host's submission service and its proxy EarthSoft.enterprise.earthsoft.com.edpSubmit
' (not to be had). The service runs in this process: users and passwords come from the settings
' file edpSubmit.users in the program's folder (a user and password a line, tab-separated), and
' received EDDs are stored in the folder "edpSubmit" of the user's working folder.
Imports System.Collections.Concurrent

Namespace EarthSoft.enterprise.earthsoft.com

    Public Class edpSubmit
        Private Shared ReadOnly Received As New ConcurrentDictionary(Of String, MemoryStream)

        Public Property Url As String

        ''' <summary>A token for a listed user and password; an empty string otherwise.</summary>
        Public Function authenticateUser(ByVal user As String, ByVal password As String) As String
            Dim users As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "edpSubmit.users")
            If Not File.ReadAllLines(users).Contains(user & ControlChars.Tab & password) Then Return String.Empty
            Dim token As String = Guid.NewGuid().ToString()
            Received(token) = New MemoryStream()
            Return token
        End Function

        Public Sub sendBytes(ByVal token As String, ByVal offset As Integer, ByVal count As Integer, ByVal bytes As Byte())
            Upload(token).Write(bytes, offset, count)
        End Sub

        ''' <summary>Checks the checksum over what was received, then stores it under the EDD's name.</summary>
        Public Sub sendBytesFinal(ByVal token As String, ByVal eddName As String, ByVal checksum As String)
            Dim data As MemoryStream = Upload(token)
            If New Global.EarthSoft.Common.Utilities.Checksum(data).ToString() <> checksum Then Throw New InvalidDataException("The checksum does not match the data received.")
            Dim folder As String = Directory.CreateDirectory(Path.Combine(Global.EarthSoft.Common.Settings.GetLocalWorkingFolder(), "edpSubmit")).FullName
            File.WriteAllBytes(Path.Combine(folder, eddName), data.ToArray())
            Received.TryRemove(token, data)
        End Sub

        Private Shared Function Upload(ByVal token As String) As MemoryStream
            Dim data As MemoryStream = Nothing
            If Not Received.TryGetValue(token, data) Then Throw New UnauthorizedAccessException("Unknown token.")
            Return data
        End Function
    End Class

End Namespace
