''' <summary>The handler's mapping functions that the translation rests on.</summary>
Public Class MappingTests
    <Fact>
    Public Sub GetTestIDMatchesEveryPartOfTheKey()
        ' Row 0 fixes fraction, date and time. Row 1 is biological, with no date or fraction. Row
        ' 2's activity A9 has no sample.
        Dim efd As EddFormatDefinition = Edd.Load("Result: Activity_ID|Analytical_Method_ID|Sample_Fraction|Analysis_Start_Date|Analysis_Start_Time|Biological_Intent|Biological_Taxonomic_Name; A1|M1|Dissolved|2024-05-10|09:00||; A1|M1||||Frequency Class|Baetis; A9|M1|||||")
        Dim tables As DataTableCollection = efd.package.Tables
        ' The first column is left empty, and sample_id is read back from the row instead of being
        ' assumed.
        tables("dt_sample").Rows.Add(Nothing, 1, "A1")
        Dim sampleId As Object = tables("dt_sample").Rows(0)("sample_id")
        ' The two chemical tests differ only by a day. Matching row 0 to the 10 May test shows
        ' that the analysis date is part of the key.
        Dim otherDate As DataRow = tables("dt_test").Rows.Add(Nothing, sampleId, "M1", New DateTime(2024, 5, 11, 9, 0, 0), "D", Nothing, "INITIAL")
        Dim dated As DataRow = tables("dt_test").Rows.Add(Nothing, sampleId, "M1", New DateTime(2024, 5, 10, 9, 0, 0), "D", Nothing, "INITIAL")
        ' This test has no date or fraction. It can only be matched by the biological intent and
        ' the taxonomic name.
        Dim biological As DataRow = tables("dt_test").Rows.Add(Nothing, sampleId, "M1", Nothing, Nothing, Nothing, "INITIAL", "Frequency Class", "Baetis")

        Dim results As DataRowCollection = efd.Tables("Result").Rows
        Assert.Equal(dated("test_id"), Handler(efd).GetTestID(results(0), tables("dt_result").NewRow()))
        Assert.Equal(biological("test_id"), Handler(efd).GetTestID(results(1), tables("dt_result").NewRow()))
        ' A result whose activity has no sample matches no test and gives -1.
        Assert.Equal(-1, Handler(efd).GetTestID(results(2), tables("dt_result").NewRow()))
    End Sub

    <Fact>
    Public Sub StartDatesJoinDateAndTime()
        Dim efd As EddFormatDefinition = Edd.Load("Activity: Activity_ID|Activity_Start_Date|Activity_Start_Time; A1|2024-05-01|10:30; A2||10:30; A3|2024-05-01|", "Result: Activity_ID|Analysis_Start_Date|Analysis_Start_Time; A1|2024-05-10|09:15")
        Dim activities As DataRowCollection = efd.Tables("Activity").Rows
        ' For A1 the date and time are joined. A time without a date gives Date.MinValue, and a
        ' date without a time gives midnight.
        Assert.Equal(New DateTime(2024, 5, 1, 10, 30, 0), Handler(efd).GetActivityStartDate(activities(0)))
        Assert.Equal(Date.MinValue, Handler(efd).GetActivityStartDate(activities(1)))
        Assert.Equal(New DateTime(2024, 5, 1), Handler(efd).GetActivityStartDate(activities(2)))
        Assert.Equal(New DateTime(2024, 5, 10, 9, 15, 0), Handler(efd).GetAnalysisStartDate(efd.Tables("Result").Rows(0)))
    End Sub

    <Fact>
    Public Sub DepthValuesTakeTheSingleDepthFirst()
        Dim efd As EddFormatDefinition = Edd.Load("Activity: Activity_ID|Activity_Depth|Activity_Depth_Units|Activity_Upper_Depth|Activity_Upper_Depth_Units|Activity_Lower_Depth; A1|1|m|||; A2|||0.5|ft|2")
        Dim singleDepth As DataRow = efd.package.Tables("dt_sample").NewRow()
        ' A single depth is returned as the start depth, with its own unit, and end_depth stays
        ' null. Its ToString is therefore empty.
        Assert.Equal("1", Handler(efd).PopulateDepthValues(efd.Tables("Activity").Rows(0), singleDepth))
        Assert.Equal({"m", ""}, {singleDepth("depth_unit"), singleDepth("end_depth").ToString()})
        Dim range As DataRow = efd.package.Tables("dt_sample").NewRow()
        ' With no single depth, the upper depth 0.5 becomes the start, its unit ft is used, and
        ' the lower depth 2 becomes end_depth.
        Assert.Equal("0.5", Handler(efd).PopulateDepthValues(efd.Tables("Activity").Rows(1), range))
        Assert.Equal({"ft", "2"}, {range("depth_unit"), range("end_depth")})
    End Sub

    <Fact>
    Public Sub ResultValuesAndDetectFlags()
        Dim efd As EddFormatDefinition = Edd.Load("Result: Activity_ID|Result_Value|Result_Detection_Condition; A1|ND|; A2|Rapids|; A3||Not Detected; A4|0.5|Not Detected")
        Dim results As DataRowCollection = efd.Tables("Result").Rows
        Dim remapped As DataRow = efd.package.Tables("dt_result").NewRow()
        ' "ND" maps to the text "0" and the number 0.0, while the text "Rapids" leaves
        ' result_numeric null.
        Assert.Equal("0", Handler(efd).MapResultValue(results(0), remapped))
        Assert.Equal(0.0, remapped("result_numeric"))
        Dim text As DataRow = efd.package.Tables("dt_result").NewRow()
        Assert.Equal("Rapids", Handler(efd).MapResultValue(results(1), text))
        Assert.True(text.IsNull("result_numeric"))
        ' The flag follows Result_Detection_Condition, not the value. "ND" with no condition gives
        ' "Y", and "Not Detected" gives "N" even beside a value of 0.5.
        Assert.Equal({"Y", "N", "N"}, {Handler(efd).MapDetectFlag(results(0)), Handler(efd).MapDetectFlag(results(2)), Handler(efd).MapDetectFlag(results(3))})
    End Sub

    <Fact>
    Public Sub FileTypesCompanyTypesAndBiologicalRows()
        Dim efd As EddFormatDefinition = Edd.Load("Result: Activity_ID|Result_File_Name; A1|a.b.csv; A2|README", "Activity: Activity_ID|Medium; A1|tissue; A2|Water")
        Dim results As DataRowCollection = efd.Tables("Result").Rows
        ' Only the last extension counts, so "a.b.csv" gives ".csv". A name without a dot gives
        ' DBNull.
        Assert.Equal(".csv", Handler(efd).GetFileType(results(0)))
        Assert.Equal(DBNull.Value, Handler(efd).GetFileType(results(1)))

        Dim sample As DataRow = efd.package.Tables("dt_sample").Rows.Add(Nothing, 1, "A1")
        sample("ebatch") = 7
        ' The call is made twice on the same sample, yet rt_company_type must hold just one ACO
        ' row for ebatch 7.
        Handler(efd).CompanyType_ACO(efd.Tables("Activity").Rows(0), sample)
        Assert.Equal("ACO", Handler(efd).CompanyType_ACO(efd.Tables("Activity").Rows(0), sample))
        Assert.Single(efd.package.Tables("rt_company_type").Select("company_type = 'ACO' and ebatch = 7"))

        ' The medium is matched regardless of case, so "tissue" counts. Water gives no biological
        ' sample.
        Assert.True(Handler(efd).Populate_dt_biological_sample(efd.Tables("Activity").Rows(0)))
        Assert.False(Handler(efd).Populate_dt_biological_sample(efd.Tables("Activity").Rows(1)))
        Dim result As DataRow = efd.package.Tables("dt_result").NewRow()
        ' A biological result is made only once dt_biological_sample holds a row for the sample's
        ' sample_id.
        Assert.False(Handler(efd).Populate_dt_biological_result(results(0), result))
        efd.package.Tables("dt_biological_sample").Rows.Add(sample("sample_id"))
        Assert.True(Handler(efd).Populate_dt_biological_result(results(0), result))
    End Sub
End Class
