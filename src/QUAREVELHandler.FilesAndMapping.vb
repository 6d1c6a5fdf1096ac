' Fills file-related grid cells when a user picks a file, and supplies helper functions that map
' EDD rows into target rows. Grid_ClickCellButton opens a file dialog and passes the chosen path
' to PopulateFileFields, which writes the extension, creation date and Base64 content into the
' AttachedDocuments or Result band. GetSampleID and GetTestID keep their last key and ID in Static
' locals, so consecutive rows that share an activity or test reuse the earlier lookup. GetTestID
' calls GetSampleID, GetAnalysisStartDate and Remap to build its key. The Has* and Populate_*
' functions return booleans from null or value checks on the EDD row.
Imports EarthSoft.EDP
Imports EarthSoft.Common
Imports System.IO
Imports System.Text
Imports System.Windows.Forms

Partial Public Class QUAREVELHandler
    Inherits EddCustomHandler

    ''' <summary>
    ''' Acts only when the edited cell is File_Type, and then hands the same row's File_Type_ID cell
    ''' to edp.AfterCellUpdate. Every member is called late-bound on Object parameters.
    ''' </summary>
    Private Sub AttachedDocuments_Refresh(ByVal sender As System.Object, ByVal e As System.Object, ByVal edp As System.Object)
        If e.Cell.Column.Key = "File_Type" Then
            edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("File_Type_ID"))
        End If
    End Sub

    ''' <summary>
    ''' Cancelling leaves the cell unchanged. Otherwise the cell receives only the file name, while
    ''' the full path goes to PopulateFileFields so the file can be read.
    ''' </summary>
    Public Overrides Sub Grid_ClickCellButton(ByVal sender As System.Object, ByVal e As System.Object, ByVal edp As System.Object)
        Dim fileDialog As New OpenFileDialog

        fileDialog.Title = "Select File"

        If Not fileDialog.ShowDialog() = DialogResult.Cancel Then
            e.Cell.Value = (Path.GetFileName(fileDialog.FileName))
            PopulateFileFields(e, fileDialog.FileName)
        End If
    End Sub
    ''' <summary>
    ''' Branches on the band key. Bands other than AttachedDocuments and Result are left untouched.
    ''' When the path does not exist, the dependent cells are reset to DBNull.
    ''' </summary>
    Private Sub PopulateFileFields(ByVal e As Object, ByVal filename As String)
        Dim EDPCells As Object
        EDPCells = e.cell.row.cells
        If e.cell.band.key = "AttachedDocuments" Then
            If File.Exists(filename) Then
                Dim col As EddColumn = AttachedDocuments.Columns("File_Extension")
                ' With no lookup, the raw extension is stored, including its leading dot, such as
                ' ".pdf".
                If col.Lookup Is Nothing Then
                    EDPCells.Item("File_Extension").value = Path.GetExtension(filename)
                Else
                    ' FindRows matches the extension against the lookup view's Sort key, so that
                    ' view must have a Sort set. The first match supplies file_type. With no
                    ' match, the raw extension is stored instead.
                    Dim searchResult As DataRowView() = DirectCast(col.Lookup, DataView).FindRows(Path.GetExtension(filename))
                    If searchResult.Length > 0 Then
                        EDPCells.Item("File_Extension").value = searchResult(0)("file_type")
                    Else
                        EDPCells.Item("File_Extension").value = Path.GetExtension(filename)
                    End If
                End If
                ' .Date drops the time of day, keeping only the creation date.
                EDPCells.Item("File_Date").value = File.GetCreationTime(filename).Date
                ' The stream is opened outside the Try, so a failure to open it propagates to the
                ' caller instead of being shown as a message.
                Dim fs As New FileStream(filename, FileMode.Open, FileAccess.Read)
                Try
                    ' The buffer is sized to the whole file. For a zero-length file, b(-1) is an
                    ' empty array and the stored content is an empty Base64 string.
                    Dim b(CInt(fs.Length) - 1) As Byte
                    fs.Read(b, 0, CInt(fs.Length))
                    EDPCells.Item("File_Content").value = Convert.ToBase64String(b)
                Catch ex As Exception
                    EarthSoft.Common.Message.Show(ex)
                Finally
                    ' Finally closes the stream even when reading or encoding throws.
                    fs.Close()
                End Try
            Else
                EDPCells.Item("File_Extension").value = DBNull.Value
                EDPCells.Item("File_Date").value = DBNull.Value
                EDPCells.Item("File_Content").value = DBNull.Value
            End If

        ElseIf e.cell.band.key = "Result" Then
            If File.Exists(filename) Then
                ' Mirrors the AttachedDocuments branch, but the Result band has no extension cell.
                EDPCells.Item("Result_File_Date").value = File.GetCreationTime(filename).Date
                Dim fs As New FileStream(filename, FileMode.Open, FileAccess.Read)
                Try
                    Dim b(CInt(fs.Length) - 1) As Byte

                    fs.Read(b, 0, CInt(fs.Length))
                    EDPCells.Item("Result_File_Content").value = Convert.ToBase64String(b)
                Catch ex As Exception
                    EarthSoft.Common.Message.Show(ex)

                Finally
                    fs.Close()
                End Try

            Else

                EDPCells.Item("Result_File_Date").value = DBNull.Value
                EDPCells.Item("Result_File_Content").value = DBNull.Value
            End If
        End If
        EDPCells = Nothing
    End Sub

    ''' <summary>
    ''' GetTestID compares this key with the default ValueType.Equals, which compares every field by
    ''' value, so all eight fields decide whether the cached test ID is reused. ToString formats
    ''' those fields as text.
    ''' </summary>
    Protected Structure WqxTestAlternateKey
        Public sample_id As Integer
        Public analytic_method As String
        Public analysis_date As DateTime
        Public fraction As String
        Public column_number As String
        Public test_type As String
        Public biological_intent As String
        Public taxon As String

        Public Overrides Function ToString() As String
            Return String.Format("sample_id={0}; analytic_method={1}; analysis_date={2}; fraction={3}; column_number={4}; test_type={5}; biological_intent={6}; taxon={7}", Me.sample_id, Me.analytic_method, Me.analysis_date, Me.fraction, Me.column_number, Me.test_type, Me.biological_intent, Me.taxon)
        End Function
    End Structure

    ''' <summary>
    ''' Retains the primary key of a dt_sample record to avoid having to do a
    ''' lookup on every result row.
    ''' </summary>
    Public Function GetSampleID(ByVal eddRow As DataRow, ByVal targetRow As DataRow) As Integer
        ' Static locals persist between calls on this handler instance, which holds the last
        ' activity and its sample ID.
        Static _lastActivityId As String = String.Empty
        Static _cachedSampleId As Integer
        Dim activityId As String

        activityId = eddRow("Activity_ID").ToString()
        ' The lookup runs only when Activity_ID changes. For rows with activities A, A, B, the
        ' table is queried twice.
        If Not _lastActivityId.Equals(activityId) Then
            _lastActivityId = activityId
            Dim dv As DataView = targetRow.Table.DataSet.Tables("dt_sample").DefaultView
            ' Doubling quotes keeps the RowFilter literal valid, so O'Brien becomes 'O''Brien'.
            ' This filter stays on dt_sample's shared DefaultView after the call returns.
            dv.RowFilter = "sys_sample_code = '" & _lastActivityId.Replace("'", "''") & "'"
            If dv.Count > 0 Then
                _cachedSampleId = CInt(dv(0)("sample_id"))
            Else
                ' -1 marks "no sample". Populate_dt_biological_result treats any negative ID as
                ' absent.
                _cachedSampleId = -1
            End If
        End If
        Return _cachedSampleId
    End Function

    Public Function GetTestID(ByVal eddRow As DataRow, ByVal targetRow As DataRow) As Integer
        ' Retains the primary key of a dt_test record to avoid having to do a
        ' lookup on every result row.
        Static _cachedTestKey As WqxTestAlternateKey
        Static _cachedTestId As Integer

        Dim myKey As WqxTestAlternateKey

        ' Calling GetSampleID here also refreshes its own cache for this row.
        myKey.sample_id = GetSampleID(eddRow, targetRow)
        myKey.analytic_method = CStr(eddRow("Analytical_Method_ID"))
        myKey.analysis_date = Me.GetAnalysisStartDate(eddRow)
        ' Fraction is remapped through Remap so the key holds the target's fraction code rather
        ' than the EDD value.
        myKey.fraction = CStr(Remap(eddRow("Sample_Fraction").ToString(), "Sample_Fraction", eddRow, "fraction", targetRow))
        ' Column number is always empty and test type is always INITIAL. The empty column number
        ' is therefore never added to the filter.
        myKey.column_number = String.Empty
        myKey.test_type = "INITIAL"
        myKey.biological_intent = CStr(IIf(eddRow.IsNull("Biological_Intent"), String.Empty, eddRow("Biological_Intent")))
        myKey.taxon = CStr(IIf(eddRow.IsNull("Biological_Taxonomic_Name"), String.Empty, eddRow("Biological_Taxonomic_Name")))

        ' A new lookup is needed only when any key field differs from the previous row's key.
        If Not _cachedTestKey.Equals(myKey) Then
            _cachedTestKey = myKey
            Dim sbFilter As New Text.StringBuilder(255)
            sbFilter.Append("sample_id = '" & CStr(myKey.sample_id) & "' " _
                & "AND analytic_method = '" & myKey.analytic_method.Replace("'", "''") & "' ")
            ' Date.MinValue is what GetAnalysisStartDate returns for a missing date, so no date
            ' condition is added. The # delimiters mark a DataView date literal in yyyy-MM-dd
            ' HH:mm:ss form.
            If Not myKey.analysis_date.Equals(Date.MinValue) Then _
                sbFilter.Append(" AND analysis_date = #" + myKey.analysis_date.ToString("yyyy-MM-dd HH:mm:ss") + "# ")
            ' Each empty part is left out of the filter, so that field matches any stored value.
            If myKey.fraction.Length > 0 Then _
                sbFilter.Append(" AND fraction = '" & myKey.fraction.Replace("'", "''") & "' ")
            If myKey.column_number.Length > 0 Then _
                sbFilter.Append(" AND column_number = '" & myKey.column_number.Replace("'", "''") & "' ")
            If myKey.test_type.Length > 0 Then _
                sbFilter.Append(" AND test_type = '" & myKey.test_type.Replace("'", "''") & "' ")
            If myKey.biological_intent.Length > 0 Then _
                sbFilter.Append(" AND biological_intent = '" & myKey.biological_intent.Replace("'", "''") & "' ")
            If myKey.taxon.Length > 0 Then _
                sbFilter.Append(" AND taxon = '" & myKey.taxon.Replace("'", "''") & "' ")

            Dim dv As DataView = targetRow.Table.DataSet.Tables("dt_test").DefaultView
            dv.RowFilter = sbFilter.ToString
            If dv.Count > 0 Then
                ' When several tests match, the first row of the filtered view wins. Without a
                ' match the result is -1.
                _cachedTestId = CInt(dv(0)("test_id"))
            Else
                _cachedTestId = -1
            End If
        End If

        Return _cachedTestId

    End Function

    ''' <summary>
    ''' A null date gives Date.MinValue. Without an Activity_Start_Time column, the stored date is
    ''' returned as is. Otherwise the short date text and the time text are joined and parsed with
    ''' the current culture, so a time of 14:30 yields that day at 14:30. A null time formats as
    ''' empty text and parses to midnight.
    ''' </summary>
    Public Function GetActivityStartDate(ByVal eddRow As DataRow) As DateTime
        If eddRow.IsNull("Activity_Start_Date") Then
            Return Date.MinValue
        ElseIf eddRow.Table.Columns.Contains("Activity_Start_Time") = False Then
            Return CDate(eddRow("Activity_Start_Date"))
        Else
            Return DateTime.Parse(String.Format("{0} {1}", CDate(eddRow("Activity_Start_Date")).ToShortDateString, eddRow("Activity_Start_Time")))
        End If
    End Function

    ''' <summary>
    ''' Same rules as GetActivityStartDate, applied to the analysis columns. Its result feeds the
    ''' analysis_date part of the test key.
    ''' </summary>
    Public Function GetAnalysisStartDate(ByVal eddRow As DataRow) As DateTime
        If eddRow.IsNull("Analysis_Start_Date") Then
            Return Date.MinValue
        ElseIf eddRow.Table.Columns.Contains("Analysis_Start_Time") = False Then
            Return CDate(eddRow("Analysis_Start_Date"))
        Else
            Return DateTime.Parse(String.Format("{0} {1}", CDate(eddRow("Analysis_Start_Date")).ToShortDateString, eddRow("Analysis_Start_Time")))
        End If
    End Function

    ''' <summary>
    ''' A single Activity_Depth is returned with its unit, and end_depth is left untouched.
    ''' Otherwise the upper depth is returned, while its unit and the lower depth are written into
    ''' targetRow as side effects.
    ''' </summary>
    Public Function PopulateDepthValues(ByVal eddRow As DataRow, ByVal targetRow As DataRow) As Object
        With eddRow
            If Not .IsNull("Activity_Depth") Then
                targetRow("depth_unit") = .Item("Activity_Depth_Units")
                Return .Item("Activity_Depth")
            Else
                targetRow("depth_unit") = .Item("Activity_Upper_Depth_Units")
                targetRow("end_depth") = .Item("Activity_Lower_Depth")
                Return .Item("Activity_Upper_Depth")
            End If
        End With
    End Function

    ''' <summary>
    ''' Uses ToString, so both DBNull and an empty string count as absent. The other Has* checks
    ''' test only for DBNull.
    ''' </summary>
    Public Function HasActivityGroupID(ByVal eddRow As DataRow) As Boolean
        Return eddRow("Activity_Group_ID").ToString() <> String.Empty
    End Function

    Public Function HasWellType(ByVal eddRow As DataRow) As Boolean
        Return Not eddRow.IsNull("Well_Type")
    End Function

    Public Function HasDataLoggerLineID(ByVal eddRow As DataRow) As Boolean
        Return Not eddRow.IsNull("Data_Logger_Line_ID")
    End Function

    Public Function HasLaboratory_Batch_ID(ByVal eddRow As DataRow) As Boolean
        Return Not eddRow.IsNull("Laboratory_Batch_ID")
    End Function

    Public Function HasResultDepthHeightMeasure(ByVal eddRow As DataRow) As Boolean
        Return Not eddRow.IsNull("Result_Depth_Height_Measure")
    End Function

    Public Function HasResultSamplingPoint(ByVal eddRow As DataRow) As Boolean
        Return Not eddRow.IsNull("Result_Sampling_Point")
    End Function

    Public Function HasMethodDetectionLimitValue(ByVal eddRow As DataRow) As Boolean
        Return Not eddRow.IsNull("Method_Detection_Limit_Value")
    End Function

    Public Function HasLowerReportingLimitValue(ByVal eddRow As DataRow) As Boolean
        Return Not eddRow.IsNull("Lower_Reporting_Limit_Value")
    End Function

    Public Function HasParticleSizeBasis(ByVal eddRow As DataRow) As Boolean
        Return Not eddRow.IsNull("Particle_Size_Basis")
    End Function

    Public Function HasPrecisionValue(ByVal eddRow As DataRow) As Boolean
        Return Not eddRow.IsNull("Precision_Value")
    End Function

    ''' <summary>
    ''' Returns WQX for every column, whatever the inputs.
    ''' </summary>
    Public Overrides Function RemapCode(ByVal sourceColumn As String, ByVal eddRow As System.Data.DataRow, ByVal targetColumn As String, ByVal targetRow As System.Data.DataRow) As String
        Return "WQX"
    End Function

    ''' <summary>
    ''' The remapped text is returned for result_text. result_numeric is set only when that text
    ''' parses as a Double under the current culture, so text such as "&lt;5" leaves it unchanged. A
    ''' null Result_Value returns DBNull and changes nothing.
    ''' </summary>
    Public Function MapResultValue(ByVal eddrow As DataRow, ByVal targetRow As DataRow) As Object
        Dim result_text As Object = DBNull.Value

        If Not eddrow.IsNull("Result_Value") Then

            result_text = Remap(eddrow("Result_Value"), "Result_Value", eddrow, "result_text", targetRow)

            Dim result_numeric As Double
            If Double.TryParse(result_text.ToString, result_numeric) Then
                targetRow("result_numeric") = result_numeric
            End If
        End If

        Return result_text
    End Function

    ''' <summary>
    ''' Returns Y only when the detection condition is null or empty and a result value exists. Any
    ''' detection condition, or a missing value, gives N.
    ''' </summary>
    Public Function MapDetectFlag(ByVal eddRow As DataRow) As Object
        If eddRow.IsNull("Result_Detection_Condition") OrElse String.IsNullOrEmpty(eddRow("Result_Detection_Condition").ToString) Then

            If Not eddRow.IsNull("Result_Value") Then

                Return "Y"
            End If
        End If

        Return "N"
    End Function

    Public Function HasResult_File_Name(ByVal eddRow As DataRow) As Boolean
        Return Not eddRow.IsNull("Result_File_Name")
    End Function

    ''' <summary>
    ''' True only when Personnel has a value.
    ''' </summary>
    Public Function HasFieldSample(ByVal eddRow As DataRow) As Boolean
        If Not eddRow.IsNull("Personnel") Then
            Return True
        End If
        Return False
    End Function

#Region "GetFilePlaceCode"
    ''' <summary>
    ''' Combines the test ID and Characteristic_ID. Test 42 with characteristic pH gives "42.pH",
    ''' and an unresolved test gives "-1.pH".
    ''' </summary>
    Public Function GetFilePlaceCode(ByVal eddRow As DataRow, ByVal targetRow As DataRow) As String
        Return String.Format("{0}.{1}", GetTestID(eddRow, targetRow), eddRow("Characteristic_ID"))
    End Function
#End Region

    ''' <summary>
    ''' Takes the text from the last dot, dot included, so "report.v2.pdf" gives ".pdf". A name with
    ''' no dot, or a null name, which ToString turns into empty text, gives DBNull.
    ''' </summary>
    Public Function GetFileType(ByVal eddRow As DataRow) As Object
        Dim FilePathValue As String = eddRow("Result_File_Name").ToString
        Dim index As Integer = FilePathValue.LastIndexOf(".")
        If index >= 0 Then
            Return FilePathValue.Substring(index)
        Else
            Return DBNull.Value
        End If
    End Function
#Region "cust_rt_processing"
    ''' <summary>
    ''' Adds an ACO row to rt_company_type only if none exists, with values in that table's column
    ''' order and ebatch taken from targetRow. Returns ACO whether or not the table is present.
    ''' </summary>
    Public Function CompanyType_ACO(ByVal eddRow As DataRow, ByVal targetRow As DataRow) As String
        Dim rtCompanyType As DataTable = targetRow.Table.DataSet.Tables("rt_company_type")
        If rtCompanyType IsNot Nothing Then
            If rtCompanyType.Select(" company_type = 'ACO' ").Length = 0 Then
                rtCompanyType.Rows.Add(New Object() {"ACO", "ACO", "A", targetRow("ebatch")})
            End If
        End If
        Return "ACO"
    End Function
#End Region

#Region "Populate dt_biological_sample"
    ''' <summary>
    ''' The Medium comparison ignores case, so only Biological or Tissue in any casing returns True.
    ''' </summary>
    Public Function Populate_dt_biological_sample(ByVal eddRow As DataRow) As Boolean
        Select Case eddRow("Medium").ToString.ToLower
            Case "biological", "tissue"
                Return True
        End Select
        Return False
    End Function
#End Region

#Region "Populate dt_biological_result"
    ''' <summary>
    ''' True only when the activity resolves to a sample and the dt_biological_sample table in
    ''' _formatDefinition.package already has a row with that sample_id.
    ''' </summary>
    Public Function Populate_dt_biological_result(ByVal eddRow As DataRow, ByVal targetRow As DataRow) As Boolean
        Dim iSampleID As Integer = GetSampleID(eddRow, targetRow)
        If iSampleID < 0 Then
            Return False
        End If

        Dim sampleTable As DataTable = DirectCast(Me._formatDefinition.package, DataSet).Tables("dt_biological_sample")
        Dim rows As DataRow() = sampleTable.Select(String.Format("sample_id = {0}", iSampleID))
        If rows.Length > 0 Then
            Return True
        End If

        Return False
    End Function
#End Region

End Class

#Region "SampleRecord class"
''' <summary>
''' Read-only container and preservation properties, each backed by a field initialised to
''' DBNull.Value.
''' </summary>
Public Class SampleRecord
    Public Sub New(ByVal dr As DataRow)
    End Sub
    Private m_container_type As Object = DBNull.Value
    Public ReadOnly Property ContainerType() As Object
        Get
            Return m_container_type
        End Get
    End Property
    Private m_container_color As Object = DBNull.Value
    Public ReadOnly Property ContainerColor() As Object
        Get
            Return m_container_color
        End Get
    End Property
    Private m_preservative As Object = DBNull.Value
    Public ReadOnly Property Preservative() As Object
        Get
            Return m_preservative
        End Get
    End Property
    Private m_temp_preserve_type As Object = DBNull.Value
    Public ReadOnly Property TempPreserveType() As Object
        Get
            Return m_temp_preserve_type
        End Get
    End Property
    Private m_remark As Object = DBNull.Value
    Public ReadOnly Property Remark() As Object
        Get
            Return m_remark
        End Get
    End Property
End Class
#End Region
