' Signs the loaded EDD with a user name and password, then either saves it to a chosen file or
' uploads it to a server. Both buttons call one routine that checks the fields, works out the
' password hash, stores or clears remembered credentials per schema and then branches on the
' action. Saving runs on the form's thread. Submitting hands work to a BackgroundWorker, which
' authenticates, signs into memory, sends the bytes in 4096-byte chunks and ends with a final call
' carrying the name and a checksum. The worker's reports drive the status strip, and its
' completion handler decides whether the form closes.
Imports System.ComponentModel
Imports System.IO
Imports EarthSoft.Common
Imports EarthSoft.Common.Utilities
Imports EarthSoft.EDP

Public Class SignSubmit

    Private Enum SignSubmitType
        Save
        Submit
    End Enum

    Private Shared log As log4net.ILog = EarthSoft.Common.log4net.GetLogger(GetType(SignSubmit))

    Public m_EFD As EddFormatDefinition
    Private resource As System.Resources.ResourceManager = Resources.GetResourceManager("")
    ''' <summary>
    ''' UserName, Pwd and HashedPwd are filled by SignSubmitEdd before the worker starts, and DoWork
    ''' reads them from its own thread.
    ''' </summary>
    Private UserName As String = String.Empty
    Private Pwd As String = String.Empty
    Private HashedPwd As String = String.Empty
    ''' <summary>
    ''' Raised by FormClosing when a submit is still running, and read in RunWorkerCompleted.
    ''' </summary>
    Private IsCancelled As Boolean = False

    Public Sub New(ByVal efd As EddFormatDefinition)
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()
        AddHandler Me.HelpRequested, AddressOf EarthSoft.Common.Help.HelpRequested

        'Add any initialization after the InitializeComponent() call
        m_EFD = efd
    End Sub

    Private Sub btnSubmit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSubmit.Click
        SignSubmitEdd(SignSubmitType.Submit)
    End Sub

    Private Sub btnSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSave.Click
        SignSubmitEdd(SignSubmitType.Save)
    End Sub

    ''' <summary>
    ''' Shared by Save and Submit. Each validation failure shows a message, focuses the empty field
    ''' and returns before anything is stored. The Finally block still restores the cursor and
    ''' clears the status text.
    ''' </summary>
    Private Sub SignSubmitEdd(ByVal type As SignSubmitType)

        Dim sfd As SaveFileDialog = New SaveFileDialog
        Dim dlgResult As DialogResult
        Dim cu As CurrentUser = CurrentUser.GetCurrentUser
        Dim schemaId As String = m_EFD.Schema.Id

        Try
            Cursor.Current = Cursors.WaitCursor
            statusStrip.Panels.Item("progressBar").ProgressBarInfo.Value = 0

            UserName = txtUser.Text.Trim()
            Pwd = txtPassword.Text.Trim()
            If UserName.Length = 0 Then
                Message.Show("Invalid User name")
                txtUser.Focus()
                Return
            End If
            If Pwd.Length = 0 Then
                Message.Show("Invalid Password")
                txtPassword.Focus()
                Return
            End If
            If cmbFacility.Text.Length = 0 Then
                Message.Show(toolTip.GetToolTip(cmbFacility))
                cmbFacility.Focus()
                Return
            End If
            ' A non-Nothing Tag means the password text is used as the hash unchanged. Any
            ' keypress in the box clears the Tag, so a typed password is always hashed.
            If Me.txtPassword.Tag Is Nothing Then
                HashedPwd = Utilities.String.HashPassword(Pwd)
            Else
                HashedPwd = Pwd
            End If

            ' Settings are keyed by schema id, so each EDD format remembers its own credentials.
            ' Unchecking stores only the "False" flag and leaves any older user and password
            ' values in place.
            If chkSavePassword.Checked Then
                'Save username and encrypted password
                cu.SetValue(schemaId & "_SignedEDDUser", UserName)
                If chkSavePassword.Checked = True Then
                    cu.SetValue(schemaId & "_SignedEDDPassword", Encryption.EncryptStringBase64(Pwd))
                End If
                cu.SetValue(schemaId & "_SignedEDDSaveChecked", "True")
            Else
                cu.SetValue(schemaId & "_SignedEDDSaveChecked", "False")
            End If

            Select Case type
                Case SignSubmitType.Save
                    With sfd
                        .InitialDirectory = Settings.GetLocalWorkingFolder
                        .AddExtension = True
                        .Title = "Save Data File As"
                        .Filter = "Zipped EDD (*.zip)|*.zip|EDD (*.edd)|*.edd"
                        .DefaultExt = ".zip"
                        ' The default name is the current date (yyyyMMdd), a space, the time
                        ' (HHmm), then the facility text and the schema id, joined by dots.
                        .FileName = String.Format("{0:yyyyMMdd HHmm}.{1}.{2}", DateTime.Now, cmbFacility.Text, m_EFD.Schema.Id)
                        dlgResult = .ShowDialog
                        ' Clearing the name on Cancel makes the length check below skip signing.
                        If dlgResult = DialogResult.Cancel Then
                            .FileName = String.Empty
                        End If
                    End With
                    If sfd.FileName.Length > 0 Then
                        ' The form closes only when SignAndSave reports success. Otherwise it
                        ' stays open so the user can retry.
                        If m_EFD.SignAndSave(sfd.FileName, UserName, HashedPwd) Then
                            Message.Show("EDD Signed and Saved")
                            Me.Close()
                        End If
                    End If
                Case SignSubmitType.Submit
                    statusStrip.Panels.Item("progressBar").Visible = True
                    ' Submit returns right away. The Finally block below runs before the worker's
                    ' first report, so the worker sets its own status text. The EDD's name is made
                    ' here, on the form's thread, and handed to the worker.
                    BackgroundWorker1.RunWorkerAsync(String.Format("{0:yyyyMMdd HHmm}.{1}.{2}.zip", DateTime.Now, cmbFacility.Text, m_EFD.Schema.Id))
            End Select
        Catch ex As Exception
            Message.Show(ex)
        Finally
            Cursor.Current = Cursors.Default
            statusStrip.Panels.Item("statusText").Text = String.Empty
        End Try

    End Sub

    ''' <summary>
    ''' Runs off the form's thread. It authenticates with the plain password, signs with the hashed
    ''' one, then streams the result. Each failure path shows a message, clears the status text and
    ''' exits without setting e.Result.
    ''' </summary>
    Private Sub BackgroundWorker1_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles BackgroundWorker1.DoWork
        Dim bSuccess As Boolean
        Dim eddName As String = CStr(e.Argument)
        Dim edpSubmit As EarthSoft.enterprise.earthsoft.com.edpSubmit = m_EFD.CustomHandler.edpSubmit
        ' Cancellation is checked only before each stage and before each chunk, so a server call
        ' already in progress is never interrupted.
        If Not BackgroundWorker1.CancellationPending Then
            BackgroundWorker1.ReportProgress(0, "Authentication ...")
            Application.DoEvents()
            ' An empty or Nothing token means rejection. A valid token identifies the session in
            ' every later sendBytes call and in sendBytesFinal.
            Dim userToken As String = edpSubmit.authenticateUser(UserName, Pwd)
            If String.IsNullOrEmpty(userToken) Then
                Message.Show("Your Username and Password were not accepted by the server.  Please try again.")
                BackgroundWorker1.ReportProgress(0, String.Empty)
                Exit Sub
            Else
                If Not BackgroundWorker1.CancellationPending Then
                    BackgroundWorker1.ReportProgress(0, "Packaging EDD ...")
                    Application.DoEvents()
                    Dim ms As New MemoryStream
                    ' The signed package goes into memory, not to disk, so its bytes can be
                    ' chunked and checksummed below.
                    bSuccess = m_EFD.SignAndSave(ms, UserName, HashedPwd)
                    If Not bSuccess Then
                        Message.Show("Unable to zip EDD.  Please try again.")
                        BackgroundWorker1.ReportProgress(0, String.Empty)
                        Exit Sub
                    Else
                        If Not BackgroundWorker1.CancellationPending Then
                            Dim i As Integer
                            Dim iPctDone As Double
                            BackgroundWorker1.ReportProgress(0, "Sending EDD ...")
                            Application.DoEvents()
                            Dim msBuffer As Byte() = ms.ToArray
                            i = 0
                            iPctDone = 0.0#
                            ' Example: for 10000 bytes, two full chunks are sent (i reaches 8192),
                            ' then a 1808-byte tail followed by a 100% report. An empty buffer
                            ' skips the loop but still reaches sendBytesFinal.
                            Do While (i < msBuffer.Length)
                                If BackgroundWorker1.CancellationPending Then GoTo dontSend
                                If (msBuffer.Length - i) < 4096 Then
                                    Dim b(0 To (msBuffer.Length - i - 1)) As Byte
                                    Array.Copy(msBuffer, i, b, 0, (msBuffer.Length - i))
                                    edpSubmit.sendBytes(userToken, 0, b.Length, b)
                                    BackgroundWorker1.ReportProgress(100)
                                    Exit Do
                                Else
                                    Dim b(0 To 4095) As Byte
                                    Array.Copy(msBuffer, i, b, 0, 4096)
                                    edpSubmit.sendBytes(userToken, 0, b.Length, b)
                                    i = i + 4096
                                    ' Progress is reported only when it has moved by at least 1%.
                                    ' With 10000 bytes, the first chunk gives 0.4096, so 41 is
                                    ' reported and 0.4096 becomes the new baseline.
                                    If (i / msBuffer.Length - iPctDone) >= 0.01 Then
                                        BackgroundWorker1.ReportProgress(CInt((i / msBuffer.Length) * 100))
                                        iPctDone = i / msBuffer.Length
                                    End If
                                End If
                            Loop

                            ' The checksum covers the whole memory stream. It is sent along with
                            ' the EDD name so the server can match the chunks it received.
                            Dim checksum As Utilities.Checksum = New Utilities.Checksum(ms)
                            Try
                                edpSubmit.sendBytesFinal(userToken, eddName, checksum.ToString)
                            Catch ex As Exception
                                log.Error(ex.Message, ex)
                                Message.Show("A failure occurred while transmitting the EDD, please try again." + Environment.NewLine + ex.Message)
                                BackgroundWorker1.ReportProgress(0, String.Empty)
                                Exit Sub
                            End Try
                            edpSubmit = Nothing
                            BackgroundWorker1.ReportProgress(0, "Complete.")
                            Message.Show(String.Format("Your EDD ({0}) has been successfully submitted.  Please check your email for further information.", eddName))
                            ' Only this path sets a result. Every other exit leaves e.Result as
                            ' Nothing, which CBool reads as False in RunWorkerCompleted.
                            e.Result = True
                        End If
                    End If
                End If
            End If
        End If
' A cancel detected mid-send jumps here, skipping sendBytesFinal and leaving e.Result unset.
dontSend:
    End Sub

    Private Sub BackgroundWorker1_ProgressChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ProgressChangedEventArgs) Handles BackgroundWorker1.ProgressChanged
        ' Reports that carry text change only the status label, and reports that carry only a
        ' number move the bar. ReportProgress(0, String.Empty) therefore clears the label without
        ' resetting the bar.
        Dim str As String = CStr(e.UserState)
        If str Is Nothing Then
            statusStrip.Panels.Item("progressBar").ProgressBarInfo.Value = e.ProgressPercentage
        Else
            statusStrip.Panels.Item("statusText").Text = str
        End If
    End Sub

    Private Sub BackgroundWorker1_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles BackgroundWorker1.RunWorkerCompleted
        statusStrip.Panels.Item("progressBar").Visible = False
        If e.Error IsNot Nothing Then
            log.Error(e.Error.Message, e.Error)
            Message.Show(e.Error)
            statusStrip.Panels.Item("statusText").Text = String.Empty
        End If
        ' Only a submitted EDD closes the form, so after a failure the user can try again. If
        ' closing started the cancel, the form is already closing, so it is not closed again.
        ' The flag is reset for any later run.
        If Not Me.IsCancelled Then
            ' AndAlso keeps e.Result from being read when the worker threw, since BackgroundWorker
            ' raises an exception on reading Result in that case.
            If e.Error Is Nothing AndAlso CBool(e.Result) Then Me.Close()
        Else
            Me.IsCancelled = False
        End If

    End Sub

    Private Sub Sign_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        statusStrip.Panels.Item("statusText").Text = String.Empty

        Dim cu As CurrentUser = CurrentUser.GetCurrentUser
        Dim schemaId As String = m_EFD.Schema.Id
        Dim encrypted As String
        ' Saved credentials are restored only when the save flag is exactly "True". The user name
        ' is filled in only if the decrypted password is not empty.
        If cu.GetValue(schemaId & "_SignedEDDSaveChecked", String.Empty) = "True" Then
            encrypted = cu.GetValue(schemaId & "_SignedEDDPassword", String.Empty)
            txtPassword.Text = Encryption.DecryptStringBase64(encrypted)

            If txtPassword.Text.Length > 0 Then
                txtUser.Text = cu.GetValue(schemaId & "_SignedEDDUser", String.Empty)
                chkSavePassword.Checked = True
            Else
                chkSavePassword.Checked = False
            End If
        End If

        statusStrip.Panels.Item("progressBar").ProgressBarInfo.Value = 0
    End Sub

    Private Sub txtPassword_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtPassword.KeyPress
        ' Marks the text as typed by the user, so SignSubmitEdd hashes it instead of using it as
        ' stored.
        txtPassword.Tag = Nothing
    End Sub

    Private Sub SignSubmit_FormClosing(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' CancelAsync only requests a stop. The worker may finish its current server call before
        ' it sees the request, and the form closes without waiting for it.
        If Me.BackgroundWorker1.IsBusy Then
            BackgroundWorker1.CancelAsync()
            Me.IsCancelled = True
        End If
    End Sub
End Class
