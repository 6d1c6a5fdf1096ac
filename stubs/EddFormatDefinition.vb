' Stand-in for the host's format definition (EarthSoft.EDP, not to be had): the format's tables read
' from its schema, an EDD loaded from its table files, the host's package with its facility database
' (SQLite through Mono.Data.Sqlite), and the signed, zipped EDD.
Imports System.IO.Compression
Imports System.Text
Imports System.Xml.Schema
Imports Mono.Data.Sqlite

Namespace EarthSoft.EDP

    Public Class EddFormatDefinition
        Inherits DataSet

        Private _customHandler As EddCustomHandler

        ''' <summary>The format's schema, compiled with its includes; its id is the format's name.</summary>
        Public ReadOnly Property Schema As XmlSchema

        ''' <summary>The prefixes that mark a comment row.</summary>
        Public ReadOnly Property CommentIndicator As String() = {"#"}

        Public ReadOnly Property package As New EddPackage

        ''' <summary>
        ''' One table per top-level element of the schema, its columns in schema order.
        ''' </summary>
        Public Sub New(ByVal schemaFile As String)
            Dim schemas As New XmlSchemaSet()
            _Schema = schemas.Add(Nothing, schemaFile)
            schemas.Compile()
            DataSetName = Schema.Id
            For Each element As XmlSchemaElement In Schema.Items.OfType(Of XmlSchemaElement)()
                Dim table As DataTable = Tables.Add(element.Name)
                For Each field As XmlSchemaElement In CType(CType(element.SchemaType, XmlSchemaComplexType).Particle, XmlSchemaSequence).Items
                    table.Columns.Add(New EddColumn(field.Name))
                Next
            Next
        End Sub

        ''' <summary>Attaching a handler gives it a new error collection and lets it hook the tables.</summary>
        Public Property CustomHandler As EddCustomHandler
            Get
                Return _customHandler
            End Get
            Set(ByVal value As EddCustomHandler)
                _customHandler = value
                value.Err = New EddError()
                value.AddDataHandlers(Me)
            End Set
        End Property

        ''' <summary>
        ''' Loads an EDD folder: one tab-separated file per table, named after it, with the column
        ''' names on its first line. Each row is added before its values are set, so that the
        ''' column-change checks run; then every cell is set once more, so that checks that read
        ''' another table see all its rows.
        ''' </summary>
        Public Sub LoadEdd(ByVal folder As String)
            Dim loaded As New List(Of DataRow)
            For Each table As DataTable In Tables
                Dim fileName As String = Path.Combine(folder, table.TableName & ".txt")
                If Not File.Exists(fileName) Then Continue For
                Dim lines As String() = File.ReadAllLines(fileName)
                Dim header As String() = lines(0).Split(ControlChars.Tab)
                For Each line As String In lines.Skip(1).Where(Function(l) l.Length > 0)
                    Dim row As DataRow = table.NewRow()
                    table.Rows.Add(row)
                    Dim fields As String() = line.Split(ControlChars.Tab)
                    For i As Integer = 0 To fields.Length - 1
                        If fields(i).Length > 0 Then row(header(i)) = fields(i)
                    Next
                    loaded.Add(row)
                Next
            Next
            For Each row As DataRow In loaded
                For Each column As DataColumn In row.Table.Columns
                    row(column) = row(column)
                Next
            Next
        End Sub

        Public Function SignAndSave(ByVal fileName As String, ByVal user As String, ByVal hashedPassword As String) As Boolean
            If HoldsErrors() Then Return False
            Using stream As FileStream = File.Create(fileName)
                WriteSigned(stream, user, hashedPassword)
            End Using
            Return True
        End Function

        ''' <summary>
        ''' Writes a zip of the table files and a signature entry with the user, the hashed
        ''' password and a checksum of the data; refused while a cell holds an error that is not a
        ''' warning.
        ''' </summary>
        Public Function SignAndSave(ByVal stream As Stream, ByVal user As String, ByVal hashedPassword As String) As Boolean
            If HoldsErrors() Then Return False
            WriteSigned(stream, user, hashedPassword)
            Return True
        End Function

        Private Sub WriteSigned(ByVal stream As Stream, ByVal user As String, ByVal hashedPassword As String)
            Dim data As New MemoryStream()
            Using zip As New ZipArchive(stream, ZipArchiveMode.Create, True)
                For Each table As DataTable In Tables
                    Dim text As New StringBuilder()
                    text.AppendLine(String.Join(ControlChars.Tab, table.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName)))
                    For Each row As DataRow In table.Rows
                        text.AppendLine(String.Join(ControlChars.Tab, row.ItemArray))
                    Next
                    Dim bytes As Byte() = Encoding.UTF8.GetBytes(text.ToString())
                    data.Write(bytes, 0, bytes.Length)
                    WriteEntry(zip, table.TableName & ".txt", bytes)
                Next
                Dim signature As String = String.Format("user{0}{1}{2}password{0}{3}{2}checksum{0}{4}{2}", ControlChars.Tab, user, vbCrLf, hashedPassword, New EarthSoft.Common.Utilities.Checksum(data).ToString())
                WriteEntry(zip, "signature.txt", Encoding.UTF8.GetBytes(signature))
            End Using
        End Sub

        Private Shared Sub WriteEntry(ByVal zip As ZipArchive, ByVal name As String, ByVal bytes As Byte())
            Using entry As Stream = zip.CreateEntry(name).Open()
                entry.Write(bytes, 0, bytes.Length)
            End Using
        End Sub

        Private Function HoldsErrors() As Boolean
            For Each table As DataTable In Tables
                For Each row As DataRow In table.Rows
                    For Each column As DataColumn In row.GetColumnsInError()
                        CustomHandler.Err.Parse(row.GetColumnError(column))
                        If CustomHandler.Err.HasErrors() Then Return True
                    Next
                Next
            Next
            Return False
        End Function
    End Class

    ''' <summary>The host's package: its reference values and target tables, and its database.</summary>
    Public Class EddPackage
        Inherits DataSet

        Public Property Connection As EddConnection
    End Class

    ''' <summary>The host's database for the selected facility: a SQLite file.</summary>
    Public Class EddConnection
        Private ReadOnly databaseFile As String

        Public ReadOnly Property SelectedFacility As Facility

        Public Sub New(ByVal databaseFile As String, ByVal facilityId As Integer)
            Me.databaseFile = databaseFile
            SelectedFacility = New Facility With {.Id = facilityId}
        End Sub

        Public Sub Fill(ByVal ds As DataSet, ByVal tableName As String, ByVal sql As String)
            Using connection As New SqliteConnection("Data Source=" & databaseFile)
                Using adapter As New SqliteDataAdapter(sql, connection)
                    adapter.Fill(ds, tableName)
                End Using
            End Using
        End Sub
    End Class

    Public Class Facility
        Public Property Id As Integer
    End Class

End Namespace
