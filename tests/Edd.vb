''' <summary>Loads small EDDs through the example host, as the program does.</summary>
Public Module Edd
    ''' <summary>
    ''' Writes the tables to a new folder and opens it. Each table is given as its name, a colon,
    ''' then its header and rows separated by semicolons, with columns separated by "|".
    ''' </summary>
    Public Function Load(ParamArray tables As String()) As EddFormatDefinition
        Dim folder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())).FullName
        For Each table As String In tables
            Dim parts As String() = table.Split({":"c}, 2)
            File.WriteAllLines(Path.Combine(folder, parts(0) & ".txt"), parts(1).Split(";"c).Select(Function(line) line.Trim().Replace("|", ControlChars.Tab)))
        Next
        Return Program.Open(folder)
    End Function

    Public Function Handler(ByVal efd As EddFormatDefinition) As QUAREVELHandler
        Return DirectCast(efd.CustomHandler, QUAREVELHandler)
    End Function
End Module
