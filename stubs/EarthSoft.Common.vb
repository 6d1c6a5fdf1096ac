' Stand-in for the host's common library EarthSoft.Common (not to be had): logging through log4net,
' message boxes, help, resources, the user's folder and settings, encryption, password hashing and
' checksums.
Imports System.Resources
Imports System.Security.Cryptography
Imports System.Text

Namespace EarthSoft.Common

    Public NotInheritable Class log4net
        Public Shared Function GetLogger(ByVal type As Type) As Global.log4net.ILog
            Return Global.log4net.LogManager.GetLogger(type)
        End Function
    End Class

    ''' <summary>The host's message box: a small dialog with the text and an OK button.</summary>
    Public NotInheritable Class Message
        Public Shared Sub Show(ByVal text As String)
            Dim owner As Form = Application.OpenForms.Cast(Of Form).LastOrDefault()
            If owner IsNot Nothing AndAlso owner.InvokeRequired Then
                owner.Invoke(New Action(Of String)(AddressOf Show), text)
                Return
            End If
            Using box As New Form With {.Name = "Message", .Text = "Message", .FormBorderStyle = FormBorderStyle.FixedDialog, .StartPosition = FormStartPosition.CenterScreen, .ClientSize = New Drawing.Size(400, 130)}
                Dim ok As New Button With {.Text = "OK", .DialogResult = DialogResult.OK, .Dock = DockStyle.Bottom}
                box.Controls.Add(New Label With {.Name = "text", .Text = text, .Dock = DockStyle.Fill, .Padding = New Padding(12)})
                box.Controls.Add(ok)
                box.AcceptButton = ok
                box.ShowDialog(owner)
            End Using
        End Sub

        Public Shared Sub Show(ByVal ex As Exception)
            Show(ex.Message)
        End Sub
    End Class

    Public NotInheritable Class Help
        ''' <summary>The host's F1 help: this stand-in has no help pages, so it only takes the request.</summary>
        Public Shared Sub HelpRequested(ByVal sender As Object, ByVal hlpevent As HelpEventArgs)
            hlpevent.Handled = True
        End Sub
    End Class

    Public NotInheritable Class Resources
        Public Shared Function GetResourceManager(ByVal name As String) As ResourceManager
            Return New ResourceManager(name, Reflection.Assembly.GetCallingAssembly())
        End Function
    End Class

    Public NotInheritable Class Settings
        ''' <summary>The folder for the user's files.</summary>
        Public Shared Function GetLocalWorkingFolder() As String
            Return Directory.CreateDirectory(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "EDP")).FullName
        End Function
    End Class

    ''' <summary>The user's settings, kept in a tab-separated file in the working folder.</summary>
    Public Class CurrentUser
        Private ReadOnly fileName As String

        Private Sub New(ByVal userName As String)
            fileName = Path.Combine(Settings.GetLocalWorkingFolder(), userName & ".settings")
        End Sub

        Public Shared Function GetCurrentUser() As CurrentUser
            Return New CurrentUser(Environment.UserName)
        End Function

        Public Function GetValue(ByVal key As String, ByVal defaultValue As String) As String
            Dim values As Dictionary(Of String, String) = ReadValues()
            Return If(values.ContainsKey(key), values(key), defaultValue)
        End Function

        Public Sub SetValue(ByVal key As String, ByVal value As String)
            Dim values As Dictionary(Of String, String) = ReadValues()
            values(key) = value
            File.WriteAllLines(fileName, values.Select(Function(pair) pair.Key & ControlChars.Tab & pair.Value))
        End Sub

        Private Function ReadValues() As Dictionary(Of String, String)
            If Not File.Exists(fileName) Then Return New Dictionary(Of String, String)
            Return File.ReadAllLines(fileName).Select(Function(line) line.Split({ControlChars.Tab}, 2)).ToDictionary(Function(pair) pair(0), Function(pair) pair(1))
        End Function
    End Class

    ''' <summary>Reversible encryption of short texts with AES, as Base64.</summary>
    Public NotInheritable Class Encryption
        Private Shared ReadOnly Key As Byte() = SHA256.Create().ComputeHash(Encoding.UTF8.GetBytes("EarthSoft.Common.Encryption"))

        Public Shared Function EncryptStringBase64(ByVal text As String) As String
            If String.IsNullOrEmpty(text) Then Return String.Empty
            Using aes As Aes = Aes.Create()
                aes.Key = Key
                Dim plain As Byte() = Encoding.UTF8.GetBytes(text)
                Dim cipher As Byte() = aes.CreateEncryptor().TransformFinalBlock(plain, 0, plain.Length)
                Return Convert.ToBase64String(aes.IV.Concat(cipher).ToArray())
            End Using
        End Function

        Public Shared Function DecryptStringBase64(ByVal text As String) As String
            If String.IsNullOrEmpty(text) Then Return String.Empty
            Dim data As Byte() = Convert.FromBase64String(text)
            Using aes As Aes = Aes.Create()
                aes.Key = Key
                aes.IV = data.Take(16).ToArray()
                Return Encoding.UTF8.GetString(aes.CreateDecryptor().TransformFinalBlock(data, 16, data.Length - 16))
            End Using
        End Function
    End Class

    Namespace Utilities

        Public NotInheritable Class [String]
            ''' <summary>A one-way hash of the password: SHA-256, as Base64.</summary>
            Public Shared Function HashPassword(ByVal password As System.String) As System.String
                Using sha As SHA256 = SHA256.Create()
                    Return Convert.ToBase64String(sha.ComputeHash(Encoding.UTF8.GetBytes(password)))
                End Using
            End Function
        End Class

        ''' <summary>The MD5 digest of a whole stream, from its start, in hexadecimal.</summary>
        Public Class Checksum
            Private ReadOnly digest As Byte()

            Public Sub New(ByVal stream As Stream)
                stream.Position = 0
                Using md5 As MD5 = MD5.Create()
                    digest = md5.ComputeHash(stream)
                End Using
            End Sub

            Public Overrides Function ToString() As System.String
                Return BitConverter.ToString(digest).Replace("-", System.String.Empty)
            End Function
        End Class

    End Namespace

    Namespace Data
        ''' <summary>The host's data set helper; the handler only makes one.</summary>
        Public Class DataSetHelper
        End Class
    End Namespace

End Namespace
