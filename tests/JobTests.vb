Imports System.IO.Compression

''' <summary>One test for each job of the plug-in, through the example host.</summary>
Public Class JobTests
    <Fact>
    Public Sub CheckAnEdd()
        ' The console is redirected because the printed error list is only checked as text. The
        ' Finally restores the old writer even when opening or printing throws, so later tests do
        ' not write into this StringWriter.
        Dim printed As New StringWriter()
        Dim standardOut As TextWriter = Console.Out
        Console.SetOut(printed)
        Try
            Program.PrintErrors(Program.Open(Edd.ExampleFolder))
        Finally
            Console.SetOut(standardOut)
        End Try
        ' Each line is expected as table, row, column, then the bracketed code and the severity.
        ' The example's Project row 2 must be listed, while row 1 must print nothing, so a rule
        ' that flags every row fails this test.
        Assert.Contains("Project row 2 Project_Plan_Approval_Agency: [RuleConditionallyRequired] Error: A value is required", printed.ToString())
        Assert.Contains("Result row 2 Result_Value: [ERR26] Warning: Warning: If Characteristic_ID='PH'", printed.ToString())
        Assert.DoesNotContain("Project row 1 ", printed.ToString())
    End Sub

    <Fact>
    Public Sub FillCharacteristicNameOrCasNumber()
        ' The first row gives only a CAS number and the second only a name, so the lookup must
        ' fill whichever of the two columns is empty, in both directions.
        Dim efd As EddFormatDefinition = Edd.Load("Result: Activity_ID|Characteristic_ID|Characteristic_Name; A1|7440-38-2|; A2||Nitrate")
        Dim results As DataTable = efd.Tables("Result")
        Assert.Equal("Arsenic", results.Rows(0)("Characteristic_Name"))
        Assert.Equal("14797-55-8", results.Rows(1)("Characteristic_ID"))

        ' The ID is changed after loading, so the name must follow an edit and not only the load.
        ' Note that "PH" maps to "pH", a different case.
        results.Rows(0)("Characteristic_ID") = "PH"
        Assert.Equal("pH", results.Rows(0)("Characteristic_Name"))
    End Sub

    <Fact>
    Public Sub ErrorTextsAndThePhWarning()
        Dim efd As EddFormatDefinition = Edd.Load("Result: Activity_ID|Characteristic_ID|Result_Value|Result_Value_Unit|Analytical_Method_ID; A1|PH|10.2|SU|FIELD")
        ' ERR01 has text of its own, while RuleForeignLookup must fall back to the text of the
        ' base EddCustomHandler.
        Assert.Equal("Assemblage is required if Medium='Biological'.", Handler(efd).ErrorMessage(EddErrors.ERR01))
        Assert.Equal(New EddCustomHandler().ErrorMessage(EddErrors.RuleForeignLookup), Handler(efd).ErrorMessage(EddErrors.RuleForeignLookup))

        Dim row As DataRow = efd.Tables("Result").Rows(0)
        ' A pH of 10.2 SU draws a warning, and the next assert shows that a warning alone still
        ' lets the EDD be signed and saved.
        Assert.Contains("Warning: If Characteristic_ID='PH'", row.GetColumnError("Result_Value"))
        Assert.True(efd.SignAndSave(New MemoryStream(), "submitter", "hash"))

        ' Emptying the unit of that value must give an error that makes SignAndSave return False.
        row("Result_Value_Unit") = DBNull.Value
        Assert.False(efd.SignAndSave(New MemoryStream(), "submitter", "hash"))
    End Sub

    <Fact>
    Public Sub GridEditRechecksDependentCells()
        Dim efd As EddFormatDefinition = Edd.Load("Activity: Activity_ID|Station_ID|Activity_Type; A1|STA-9|F-MSR")
        Dim row As DataRow = efd.Tables("Activity").Rows(0)
        ' STA-9 is not in any loaded Stations table, so Station_ID starts out flagged.
        Assert.Contains(Handler(efd).ErrorMessage(EddErrors.RuleForeignLookup), row.GetColumnError("Station_ID"))

        ' After the station is added and Activity_Type is changed, the grid's after-update event
        ' for Activity_Type is raised by hand. The test expects that handler to recheck Station_ID
        ' on the same row, which clears the lookup flag.
        efd.Tables("Stations").Rows.Add("STA-9")
        row("Activity_Type") = "S-R"
        Using host As New HostWindow(efd)
            efd.CustomHandler.Grid_AfterCellUpdate(host, New GridCellEventArgs(efd.Tables("Activity").DefaultView(0), "Activity_Type"), host)
        End Using
        Assert.Equal(String.Empty, row.GetColumnError("Station_ID"))
    End Sub

    <Fact>
    Public Sub CellButtonAttachesAFile()
        ' The file holds "abc", whose Base64 form "YWJj" is what both content columns must hold.
        Dim fileName As String = Path.Combine(Edd.NewFolder(), "notes.txt")
        File.WriteAllText(fileName, "abc")
        Dim efd As EddFormatDefinition = Edd.Load("AttachedDocuments: File_Name|File_Type; old.pdf|Station_ID", "Result: Activity_ID|Result_File_Name; A1|old.pdf")
        ' Each of the two cell-button clicks opens one file dialog, so two answers are queued and
        ' both choose the same file.
        Using host As New HostWindow(efd), dialogs As New Dialogs(Sub(dialog) Dialogs.ChooseFile(dialog, fileName), Sub(dialog) Dialogs.ChooseFile(dialog, fileName))
            efd.CustomHandler.Grid_ClickCellButton(host, New GridCellEventArgs(efd.Tables("AttachedDocuments").DefaultView(0), "File_Name"), host)
            efd.CustomHandler.Grid_ClickCellButton(host, New GridCellEventArgs(efd.Tables("Result").DefaultView(0), "Result_File_Name"), host)
        End Using

        Dim document As DataRow = efd.Tables("AttachedDocuments").Rows(0)
        Assert.Equal("notes.txt", document("File_Name"))
        ' The extension keeps its leading dot. File_Date is compared only by day against the
        ' file's creation time.
        Assert.Equal(".txt", document("File_Extension"))
        Assert.Equal(File.GetCreationTime(fileName).Date, CDate(document("File_Date")))
        Assert.Equal("YWJj", document("File_Content"))
        Dim result As DataRow = efd.Tables("Result").Rows(0)
        Assert.Equal("notes.txt", result("Result_File_Name"))
        Assert.Equal("YWJj", result("Result_File_Content"))
    End Sub

    <Fact>
    Public Sub SignAndSaveTheEdd()
        Dim efd As EddFormatDefinition = Edd.Load("Project: Project_ID; P1")
        Dim zipName As String = Path.Combine(Edd.NewFolder(), "signed.zip")
        ' The sign dialog is answered first. Saving with an empty user must raise "Invalid User
        ' name" and leave the dialog open. Filling in the user and password with chkSavePassword
        ' checked then saves. The second answer picks the zip path in the save dialog that
        ' follows.
        Using dialogs As New Dialogs(
            Sub(sign)
                sign.Controls("txtUser").Text = String.Empty
                Dialogs.Click(sign, "btnSave")
                Dialogs.SignAs(sign, "submitter", "secret")
                DirectCast(sign.Controls("chkSavePassword"), CheckBox).Checked = True
                Dialogs.Click(sign, "btnSave")
            End Sub,
            Sub(save) Dialogs.ChooseFile(save, zipName))
            Using sign As New SignSubmit(efd)
                sign.ShowDialog()
            End Using
            Assert.Equal({"Invalid User name", "EDD Signed and Saved"}, dialogs.Messages)
        End Using
        Using zip As ZipArchive = ZipFile.OpenRead(zipName)
            Assert.NotNull(zip.GetEntry("Project.txt"))
            ' The signature holds the user and the hash of the password, not the password itself.
            Dim signature As String = New StreamReader(zip.GetEntry("signature.txt").Open()).ReadToEnd()
            Assert.Contains("submitter", signature)
            Assert.Contains(EarthSoft.Common.Utilities.String.HashPassword("secret"), signature)
        End Using

        Dim saved As String() = Nothing
        ' A second, new sign dialog only reads its fields and closes. Because the password was
        ' saved last time, the user, password and check box must come back filled.
        Using dialogs As New Dialogs(
            Sub(sign)
                saved = {sign.Controls("txtUser").Text, sign.Controls("txtPassword").Text, DirectCast(sign.Controls("chkSavePassword"), CheckBox).Checked.ToString()}
                sign.Close()
            End Sub)
            Using sign As New SignSubmit(efd)
                sign.ShowDialog()
            End Using
        End Using
        Assert.Equal({"submitter", "secret", "True"}, saved)
    End Sub

    <Fact>
    Public Sub SignAndSubmitTheEdd()
        Dim efd As EddFormatDefinition = Edd.Load("Project: Project_ID|Project_Plan_Approved_Indicator; P1|Y")
        Dim users As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "edpSubmit.users")
        Dim started As DateTime = DateTime.Now
        Dim messages As List(Of String)
        Dim openAfter As New List(Of Boolean)
        Using dialogs As New Dialogs(
            Sub(sign)
                ' The progress panel is visible while a submission runs. It is found by key in the
                ' stub's keyed panel collection.
                Dim progress As Infragistics.Win.UltraWinStatusBar.UltraStatusPanel = DirectCast(sign.Controls("statusStrip"), Infragistics.Win.UltraWinStatusBar.UltraStatusBar).Panels.Item("progressBar")
                ' The number of finished attempts picks each case. Attempt 0 has the users file
                ' moved away, attempt 1 uses the wrong password, attempt 2 has the Project row
                ' still in error, and attempt 3 fills the agency and must succeed.
                For Each password As String In {"secret", "wrong", "secret", "secret"}
                    If openAfter.Count = 0 Then File.Move(users, users & ".away")
                    If openAfter.Count = 1 Then File.Move(users & ".away", users)
                    ' Indicator Y without an agency is an error (see RuleTests), which is why
                    ' attempt 2 cannot be zipped. Setting the agency clears it.
                    If openAfter.Count = 3 Then efd.Tables("Project").Rows(0)("Project_Plan_Approval_Agency") = "DEQ"
                    Dialogs.SignAs(sign, "submitter", password)
                    ' Button.PerformClick does nothing on a button that cannot be selected, so the
                    ' button is made visible before each click.
                    sign.Controls("btnSubmit").Visible = True
                    Dialogs.Click(sign, "btnSubmit")
                    ' Events are pumped until the progress panel hides, so the dialog's state is
                    ' read only after the submission has finished.
                    Do While progress.Visible
                        Application.DoEvents()
                    Loop
                    openAfter.Add(sign.Visible)
                Next
            End Sub)
            Using sign As New SignSubmit(efd)
                sign.ShowDialog()
            End Using
            messages = dialogs.Messages
        End Using
        ' Only the successful submission closes the dialog. Each failure shows one message, and
        ' the dialog stays open for the next attempt.
        Assert.Equal({True, True, True, False}, openAfter)
        Assert.Equal(4, messages.Count)
        ' With the users file gone, the stub's File.ReadAllLines throws, and that message names
        ' the file.
        Assert.Contains("edpSubmit.users", messages(0))
        Assert.StartsWith("Your Username and Password were not accepted", messages(1))
        Assert.StartsWith("Unable to zip EDD.", messages(2))
        Assert.StartsWith("Your EDD (", messages(3))

        ' The success message carries the stored EDD's name between the first pair of parentheses.
        Dim eddName As String = messages(3).Split("("c, ")"c)(1)
        Dim stored As String = Path.Combine(EarthSoft.Common.Settings.GetLocalWorkingFolder(), "edpSubmit", eddName)
        ' The stored file must be new. The one-second margin allows for the file system's
        ' timestamp resolution.
        Assert.True(File.GetLastWriteTime(stored) >= started.AddSeconds(-1))
        Using zip As ZipArchive = ZipFile.OpenRead(stored)
            ' "DEQ" in the stored zip shows that the edit made just before the last attempt was
            ' part of what was submitted.
            Assert.Contains("DEQ", New StreamReader(zip.GetEntry("Project.txt").Open()).ReadToEnd())
        End Using
    End Sub

    <Fact>
    Public Sub TranslateTheCheckedEdd()
        Dim efd As EddFormatDefinition = Program.Open(Edd.ExampleFolder)
        Translation.Translate(efd)
        Dim tables As DataTableCollection = efd.package.Tables

        ' ACT-1's date and time are joined into sample_date. The depth is kept as text, and the
        ' sampling company gets the ACO code.
        Dim sample As DataRow = tables("dt_sample").Select("sys_sample_code = 'ACT-1'").Single()
        Assert.Equal(New DateTime(2024, 5, 1, 10, 30, 0), sample("sample_date"))
        Assert.Equal({"1", "m", "ACO"}, {sample("start_depth"), sample("depth_unit"), sample("sampling_company_code")})
        ' sample_id is numeric and goes unquoted into the filter. Fraction 'D' is the code that a
        ' Dissolved fraction maps to.
        Dim test As DataRow = tables("dt_test").Select(String.Format("sample_id = {0} and fraction = 'D'", sample("sample_id"))).Single()
        Assert.Equal(New DateTime(2024, 5, 10, 9, 0, 0), test("analysis_date"))
        Dim result As DataRow = tables("dt_result").Select(String.Format("test_id = {0}", test("test_id"))).Single()
        Assert.Equal({"0.012", "Y", "B-1"}, {result("result_text"), result("detect_flag"), result("lab_batch")})
        Assert.Equal(0.012, result("result_numeric"))
        ' The file's place_code is the test_id, a dot, then the CAS number 7440-38-2 of the result
        ' it belongs to.
        Assert.Equal(test("test_id") & ".7440-38-2", tables("dt_file").Rows(0)("place_code"))
    End Sub
End Class
