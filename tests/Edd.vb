''' <summary>Loads small EDDs through the example host, as the program does.</summary>
Public Module Edd
    ''' <summary>The example's EDD.</summary>
    Public ReadOnly ExampleFolder As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "example", "data", "edd")

    Public Function NewFolder() As String
        Return Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())).FullName
    End Function

    ''' <summary>
    ''' Writes the tables to a new folder and opens it. Each table is given as its name, a colon,
    ''' then its header and rows separated by semicolons, with columns separated by "|".
    ''' </summary>
    Public Function Load(ParamArray tables As String()) As EddFormatDefinition
        Dim folder As String = NewFolder()
        For Each table As String In tables
            Dim parts As String() = table.Split({":"c}, 2)
            File.WriteAllLines(Path.Combine(folder, parts(0) & ".txt"), parts(1).Split(";"c).Select(Function(line) line.Trim().Replace("|", ControlChars.Tab)))
        Next
        Return Program.Open(folder)
    End Function

    Public Function Handler(ByVal efd As EddFormatDefinition) As QUAREVELHandler
        Return DirectCast(efd.CustomHandler, QUAREVELHandler)
    End Function

    ''' <summary>
    ''' Loads the tables and checks that the first row of the first one holds the code on the
    ''' flagged column; then sets "Column=Value" (nothing after "=" for null) and checks that the
    ''' code is gone.
    ''' </summary>
    Public Sub AssertRule(ByVal flagged As String, ByVal code As EddErrors, ByVal fix As String, ByVal tables As String())
        Dim efd As EddFormatDefinition = Load(tables)
        Dim row As DataRow = efd.Tables(tables(0).Split(":"c)(0)).Rows(0)
        Dim text As String = Handler(efd).ErrorMessage(code)
        Assert.Contains(text, row.GetColumnError(flagged))
        Dim parts As String() = fix.Split({"="c}, 2)
        row(parts(0)) = If(parts(1).Length = 0, DBNull.Value, CObj(parts(1)))
        Assert.DoesNotContain(text, row.GetColumnError(flagged))
    End Sub
End Module
