Imports System.Threading

''' <summary>
''' Answers the dialogs that the code under test opens on this thread, as a user would: each new
''' form is handed to the next answer, except message boxes, whose text is kept and which are
''' closed.
''' </summary>
Public Class Dialogs
    Implements IDisposable

    Private ReadOnly answers As Queue(Of Action(Of Form))
    Private ReadOnly seen As New HashSet(Of Form)
    Private WithEvents ticker As New System.Windows.Forms.Timer With {.Interval = 50}
    Public ReadOnly Messages As New List(Of String)

    Public Sub New(ParamArray answers As Action(Of Form)())
        SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext())
        Me.answers = New Queue(Of Action(Of Form))(answers)
        ticker.Start()
    End Sub

    Private Sub ticker_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles ticker.Tick
        For Each form As Form In Application.OpenForms.Cast(Of Form).ToList()
            If Not form.Visible OrElse Not seen.Add(form) Then Continue For
            If form.Name = "Message" Then
                Messages.Add(form.Controls("text").Text)
                form.BeginInvoke(New Action(AddressOf form.Close))
            ElseIf answers.Count > 0 Then
                Dim answer As Action(Of Form) = answers.Dequeue()
                form.BeginInvoke(New Action(Sub() answer(form)))
            End If
        Next
    End Sub

    ''' <summary>Types the path into a file dialog and accepts it.</summary>
    Public Shared Sub ChooseFile(ByVal dialog As Form, ByVal fileName As String)
        dialog.Controls.OfType(Of ComboBox).First(Function(box) box.DropDownStyle = ComboBoxStyle.DropDown).Text = fileName
        dialog.Controls.OfType(Of Button).First(Function(button) button.Text = "Open" OrElse button.Text = "Save").PerformClick()
    End Sub

    ''' <summary>Fills the sign dialog's user, password and organization.</summary>
    Public Shared Sub SignAs(ByVal dialog As Form, ByVal user As String, ByVal password As String)
        dialog.Controls("txtUser").Text = user
        dialog.Controls("txtPassword").Text = password
        DirectCast(dialog.Controls("cmbFacility"), ComboBox).SelectedIndex = 0
    End Sub

    Public Shared Sub Click(ByVal dialog As Form, ByVal button As String)
        DirectCast(dialog.Controls(button), Button).PerformClick()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ticker.Dispose()
    End Sub
End Class
