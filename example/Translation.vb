' The example host's translation: writes the checked EDD into the package's target tables through
' the handler's mapping functions, as the host does.
Imports EarthSoft.EDP

Public Module Translation

    Public Sub Translate(ByVal efd As EddFormatDefinition)
        ' The cast fails if any other handler type is attached; Program.Open attaches a
        ' QUAREVELHandler.
        Dim handler As QUAREVELHandler = DirectCast(efd.CustomHandler, QUAREVELHandler)
        Dim package As DataSet = efd.package
        Dim facilityId As Integer = efd.package.Connection.SelectedFacility.Id

        ' The order Stations, Activity, Result matters: result rows look up the dt_sample and
        ' dt_test rows written earlier in this method.
        For Each eddRow As DataRow In DataRows(efd, "Stations")
            ' Rows.Add with values is positional, so the order must match dt_location's column
            ' order.
            package.Tables("dt_location").Rows.Add(facilityId, eddRow("Station_ID"), eddRow("State"), eddRow("County"), eddRow("Elevation"), eddRow("Elevation_Unit"))
            If handler.HasWellType(eddRow) Then
                package.Tables("dt_well").Rows.Add(facilityId, eddRow("Station_ID"), eddRow("Well_Type"), eddRow("Well_Aquifer_Name"), eddRow("Well_Formation_Type"), eddRow("Well_Hole_Depth"), eddRow("Well_Hole_Depth_Unit"))
            End If
        Next

        For Each eddRow As DataRow In DataRows(efd, "Activity")
            ' sample_id is not set here; the group, field and biological rows below copy whatever
            ' value the new row holds.
            Dim sample As DataRow = package.Tables("dt_sample").NewRow()
            sample("facility_id") = facilityId
            sample("sys_sample_code") = eddRow("Activity_ID")
            sample("sys_loc_code") = eddRow("Station_ID")
            sample("sample_type_code") = eddRow("Activity_Type")
            sample("medium_code") = eddRow("Medium")
            ' A missing start date comes back as Date.MinValue and is stored as is, unlike
            ' analysis_date below.
            sample("sample_date") = handler.GetActivityStartDate(eddRow)
            sample("ebatch") = 1
            ' PopulateDepthValues also writes depth_unit and, without a single depth, end_depth
            ' into the sample.
            sample("start_depth") = handler.PopulateDepthValues(eddRow, sample)
            ' ebatch must be set first, because CompanyType_ACO copies it into the ACO row it adds
            ' to rt_company_type.
            sample("sampling_company_code") = handler.CompanyType_ACO(eddRow, sample)
            ' The sample is added before the Result loop, where GetSampleID finds it by
            ' sys_sample_code.
            package.Tables("dt_sample").Rows.Add(sample)
            If handler.HasActivityGroupID(eddRow) Then
                package.Tables("dt_sample_group").Rows.Add(sample("sample_id"), eddRow("Activity_Group_ID"), eddRow("Activity_Group_Name"), eddRow("Activity_Group_Type"))
            End If
            If handler.HasFieldSample(eddRow) Then package.Tables("dt_field_sample").Rows.Add(sample("sample_id"), eddRow("Personnel"))
            If handler.Populate_dt_biological_sample(eddRow) Then
                package.Tables("dt_biological_sample").Rows.Add(sample("sample_id"), eddRow("Medium"), eddRow("Assemblage"))
            End If
        Next

        For Each eddRow As DataRow In DataRows(efd, "Result")
            Dim test As DataRow = package.Tables("dt_test").NewRow()
            ' This matches dt_sample on sys_sample_code = Activity_ID and caches the result per
            ' activity; -1 means no sample matched.
            test("sample_id") = handler.GetSampleID(eddRow, test)
            test("analytic_method") = eddRow("Analytical_Method_ID")
            Dim analysisDate As DateTime = handler.GetAnalysisStartDate(eddRow)
            ' With no date, the column is left unset, and GetTestID also leaves the date out of
            ' its filter.
            If analysisDate <> Date.MinValue Then test("analysis_date") = analysisDate
            test("fraction") = handler.Remap(eddRow("Sample_Fraction").ToString(), "Sample_Fraction", eddRow, "fraction", test)
            ' GetTestID builds its key with the same "INITIAL", so the two must stay equal.
            test("test_type") = "INITIAL"
            test("biological_intent") = eddRow("Biological_Intent")
            test("taxon") = eddRow("Biological_Taxonomic_Name")
            test("lab_name") = eddRow("Laboratory_Name")
            ' The test is added before the result, so GetTestID's filter on dt_test can find it.
            package.Tables("dt_test").Rows.Add(test)

            Dim result As DataRow = package.Tables("dt_result").NewRow()
            ' GetTestID rebuilds the key from the same EDD fields set above, so a change there
            ' must also be made there; -1 means no test matched.
            result("test_id") = handler.GetTestID(eddRow, result)
            result("cas_rn") = eddRow("Characteristic_ID")
            ' MapResultValue also sets result_numeric when the remapped text parses as a number.
            result("result_text") = handler.MapResultValue(eddRow, result)
            result("result_unit") = eddRow("Result_Value_Unit")
            result("detect_flag") = handler.MapDetectFlag(eddRow)
            result("qualifiers") = eddRow("Result_Qualifier")
            If handler.HasDataLoggerLineID(eddRow) Then result("data_logger_line") = eddRow("Data_Logger_Line_ID")
            If handler.HasLaboratory_Batch_ID(eddRow) Then result("lab_batch") = eddRow("Laboratory_Batch_ID")
            If handler.HasResultDepthHeightMeasure(eddRow) Then
                result("result_depth") = eddRow("Result_Depth_Height_Measure")
                result("result_depth_unit") = eddRow("Result_Depth_Height_Measure_Unit")
            End If
            If handler.HasResultSamplingPoint(eddRow) Then result("sampling_point") = eddRow("Result_Sampling_Point")
            If handler.HasMethodDetectionLimitValue(eddRow) Then result("method_detection_limit") = eddRow("Method_Detection_Limit_Value")
            If handler.HasLowerReportingLimitValue(eddRow) Then result("reporting_detection_limit") = eddRow("Lower_Reporting_Limit_Value")
            result("detection_limit_unit") = eddRow("Detection_Limit_Unit")
            If handler.HasParticleSizeBasis(eddRow) Then result("particle_size_basis") = eddRow("Particle_Size_Basis")
            If handler.HasPrecisionValue(eddRow) Then result("precision") = eddRow("Precision_Value")
            package.Tables("dt_result").Rows.Add(result)

            ' This is true only when the Activity loop wrote a dt_biological_sample row for this
            ' sample.
            If handler.Populate_dt_biological_result(eddRow, result) Then
                package.Tables("dt_biological_result").Rows.Add(result("test_id"), eddRow("Characteristic_ID"), eddRow("Biological_Taxonomic_Name"), eddRow("Biological_Unidentified_Species_Name"), eddRow("Biological_Tissue_Anatomy_Name"))
            End If
            If handler.HasResult_File_Name(eddRow) Then
                ' GetFileType takes the text from the last dot, so "a.b.csv" gives ".csv"; a name
                ' with no dot gives DBNull.
                package.Tables("dt_file").Rows.Add(handler.GetFilePlaceCode(eddRow, result), eddRow("Result_File_Name"), handler.GetFileType(eddRow), eddRow("Result_File_Date"), eddRow("Result_File_Content"))
            End If
        Next
    End Sub

    ''' <summary>The rows of an EDD table, comment rows left out.</summary>
    Private Function DataRows(ByVal efd As EddFormatDefinition, ByVal tableName As String) As IEnumerable(Of DataRow)
        ' A row is skipped when the text of its first column starts with any comment indicator;
        ' Where is lazy, so rows are tested as the loop reads them.
        Return efd.Tables(tableName).Rows.Cast(Of DataRow).Where(Function(row) Not efd.CommentIndicator.Any(Function(indicator) row(0).ToString().StartsWith(indicator)))
    End Function
End Module
