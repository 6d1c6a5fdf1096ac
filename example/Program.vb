' The example host: does the host program's part for the QUAREVEL plug-in, through the stand-ins in
' stubs/. Started with an EDD folder, it loads and checks the EDD, prints its cell errors, translates
' it into the package's tables and prints them; with --window it then opens the host window.
Imports EarthSoft.EDP
Imports Mono.Data.Sqlite

Public Module Program
    Private ReadOnly Folder As String = AppDomain.CurrentDomain.BaseDirectory

    Public Function Main(ByVal args As String()) As Integer
        If args.Length = 0 Then
            Console.Error.WriteLine("usage: Example.exe <EDD folder> [--window]")
            Return 2
        End If
        Dim efd As EddFormatDefinition = Open(args(0))
        PrintErrors(efd)
        Translation.Translate(efd)
        For Each table As DataTable In efd.package.Tables
            For Each row As DataRow In table.Rows.Cast(Of DataRow).Where(Function(r) r.RowState = DataRowState.Added)
                Console.WriteLine("{0}: {1}", table.TableName, String.Join(" | ", row.ItemArray))
            Next
        Next
        If args.Contains("--window") Then Application.Run(New HostWindow(efd))
        Return 0
    End Function

    ''' <summary>
    ''' Loads the format and the package, connects the facility database, attaches a new handler and
    ''' loads the EDD folder.
    ''' </summary>
    Public Function Open(ByVal eddFolder As String) As EddFormatDefinition
        Dim efd As New EddFormatDefinition(Path.Combine(Folder, "QUAREVEL.xsd"))
        efd.package.ReadXml(Path.Combine(Folder, "data", "package.xml"))
        efd.package.AcceptChanges()
        efd.package.Connection = New EddConnection(FacilityDatabase(), 1)
        efd.CustomHandler = New QUAREVELHandler()
        efd.LoadEdd(eddFolder)
        Return efd
    End Function

    ''' <summary>A new SQLite file made from data/facility.sql.</summary>
    Private Function FacilityDatabase() As String
        Dim databaseFile As String = Path.GetTempFileName()
        Using connection As New SqliteConnection("Data Source=" & databaseFile)
            connection.Open()
            Using command As New SqliteCommand(File.ReadAllText(Path.Combine(Folder, "data", "facility.sql")), connection)
                command.ExecuteNonQuery()
            End Using
        End Using
        Return databaseFile
    End Function

    ''' <summary>Prints each cell error: table, row, column, code, warning or error, and text.</summary>
    Public Sub PrintErrors(ByVal efd As EddFormatDefinition)
        For Each table As DataTable In efd.Tables
            For Each row As DataRow In table.Rows
                For Each column As DataColumn In row.GetColumnsInError()
                    For Each entry As String In row.GetColumnError(column).Split(ControlChars.Lf)
                        Console.WriteLine("{0} row {1} {2}: {3}", table.TableName, table.Rows.IndexOf(row) + 1, column.ColumnName, entry)
                    Next
                Next
            Next
        Next
    End Sub
End Module
