''' <summary>
''' Each rule flags its cell on a row that breaks it and clears the flag once the row is right;
''' the first table given holds the row.
''' </summary>
Public Class RuleTests
    ''' <summary>
    ''' An indicator of "y" in lower case still requires an agency. Emptying Alternate_Station_ID is
    ''' enough to drop the need for a source. Interpolation-Map needs a map scale, and an elevation
    ''' with both unit and method needs a datum. County 031 is flagged under WY and accepted under
    ''' MT, so the county is checked against the state and a state edit rechecks it.
    ''' </summary>
    <Theory>
    <InlineData("Project_Plan_Approval_Agency", EddErrors.RuleConditionallyRequired, "Project_Plan_Approved_Indicator=N", "Project: Project_ID|Project_Plan_Approved_Indicator; P1|y")>
    <InlineData("Well_Hole_Depth_Unit", EddErrors.RuleConditionallyRequired, "Well_Hole_Depth_Unit=m", "Stations: Station_ID|Well_Hole_Depth; S1|12")>
    <InlineData("Alternate_Station_Source", EddErrors.RuleConditionallyRequired, "Alternate_Station_ID=", "Stations: Station_ID|Alternate_Station_ID; S1|A1")>
    <InlineData("Map_Scale", EddErrors.RuleMapScaleRequired, "Map_Scale=24000", "Stations: Station_ID|Geopositioning_Method; S1|Interpolation-Map")>
    <InlineData("Elevation_Datum", EddErrors.RuleConditionallyRequired, "Elevation_Datum=NAVD88", "Stations: Station_ID|Elevation|Elevation_Unit|Elevation_Method; S1|950|ft|GPS")>
    <InlineData("Well_Type", EddErrors.RuleConditionallyRequired, "Well_Type=Monitoring", "Stations: Station_ID|Well_Formation_Type; S1|Sand")>
    <InlineData("County", EddErrors.Error_17, "State=MT", "Stations: Station_ID|State|County; S1|WY|031")>
    Public Sub ProjectAndStationsRules(ByVal flagged As String, ByVal code As EddErrors, ByVal fix As String, ByVal ParamArray tables As String())
        ' The ParamArray collects the trailing strings of each InlineData as tables. AssertRule
        ' checks the first row of the first one.
        Edd.AssertRule(flagged, code, fix, tables)
    End Sub

    ''' <summary>
    ''' Project_ID "#P1" stays flagged even though the Project table lists "#P1", and only "P1"
    ''' clears it. STA-DB clears the Station_ID flag without any Stations table being given. Medium
    ''' "BIOLOGICAL" in upper case still requires an assemblage. A Water medium is flagged when a
    ''' result of the activity is tissue. Error_16 flags the lower depth for type S-IVP and clears
    ''' for F-MSR, while Error_66 flags Station_ID for F-MSR and clears for QC-DL.
    ''' </summary>
    <Theory>
    <InlineData("Activity_Depth", EddErrors.RuleMultipleColumns, "Activity_Upper_Depth=", "Activity: Activity_ID|Activity_Depth|Activity_Upper_Depth|Activity_Upper_Depth_Units; A1|1|0.5|m")>
    <InlineData("Biological_Collection_Reach_Length", EddErrors.RuleConditionallyRequired, "Biological_Collection_Reach_Length=100", "Activity: Activity_ID|Biological_Collection_Reach_Length_Unit; A1|m")>
    <InlineData("Activity_Group_Name", EddErrors.RuleConditionallyRequired, "Activity_Group_Name=Run", "Activity: Activity_ID|Activity_Group_ID; A1|G1")>
    <InlineData("Project_ID", EddErrors.RuleForeignLookup, "Project_ID=P1", "Activity: Activity_ID|Project_ID; A1|#P1", "Project: Project_ID; #P1; P1")>
    <InlineData("Station_ID", EddErrors.RuleForeignLookup, "Station_ID=STA-DB", "Activity: Activity_ID|Station_ID; A1|STA-ELSEWHERE")>
    <InlineData("Activity_Comment", EddErrors.RuleActivityCommentRequired, "Activity_Comment=Composite", "Activity: Activity_ID|Sample_Collection_Method_ID|Sample_Collection_Equipment_Name; A1|chlphl-cmp|Net")>
    <InlineData("Assemblage", EddErrors.RuleAssemblageRequired, "Assemblage=Fish", "Activity: Activity_ID|Medium; A1|BIOLOGICAL")>
    <InlineData("Sample_Collection_Method_ID", EddErrors.RuleSampleMethodRequired, "Activity_Type=F-MSR", "Activity: Activity_ID|Activity_Type; A1|S-R")>
    <InlineData("Medium", EddErrors.RuleTissueMediumMismatch, "Medium=Tissue", "Activity: Activity_ID|Medium; A1|Water", "Result: Activity_ID|Biological_Intent|Biological_Tissue_Anatomy_Name; A1|Tissue|Liver")>
    <InlineData("Sample_Collection_Equipment_Name", EddErrors.RuleConditionallyRequired, "Sample_Collection_Equipment_Name=Bottle", "Activity: Activity_ID|Sample_Collection_Method_ID; A1|GRAB")>
    <InlineData("Activity_Lower_Depth", EddErrors.Error_15, "Activity_Lower_Depth=2", "Activity: Activity_ID|Activity_Upper_Depth|Activity_Upper_Depth_Units|Activity_Lower_Depth_Units; A1|0.5|m|m")>
    <InlineData("Activity_Lower_Depth", EddErrors.Error_16, "Activity_Type=F-MSR", "Activity: Activity_ID|Activity_Type; A1|S-IVP")>
    <InlineData("Station_ID", EddErrors.Error_66, "Activity_Type=QC-DL", "Activity: Activity_ID|Activity_Type; A1|F-MSR")>
    Public Sub ActivityRules(ByVal flagged As String, ByVal code As EddErrors, ByVal fix As String, ByVal ParamArray tables As String())
        Edd.AssertRule(flagged, code, fix, tables)
    End Sub

    <Fact>
    Public Sub ActivityTypeWithoutSampleMethodFlagRequiresNoMethod()
        ' The schema is copied into a new folder, and the enumeration file is copied with S-R's
        ' sample_meth_required_yn attribute removed. This shows that the method requirement comes
        ' from that schema attribute and not from the type's code.
        Dim folder As String = Edd.NewFolder()
        Dim schema As String = Path.Combine(folder, "QUAREVEL.xsd")
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "QUAREVEL.xsd"), schema)
        File.WriteAllText(Path.Combine(folder, "QUAREVEL-enum.xsd"), File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "QUAREVEL-enum.xsd")).Replace("""S-R"" edd:sample_meth_required_yn=""Y""", """S-R"""))
        ' The definition is built straight from the altered schema, not through Program.Open. The
        ' handler is attached before the row is added and its type set.
        Dim efd As New EddFormatDefinition(schema)
        efd.CustomHandler = New QUAREVELHandler()
        Dim row As DataRow = efd.Tables("Activity").Rows.Add("A1")
        row("Activity_Type") = "S-R"
        ' Unlike the S-R case in ActivityRules, no method error may appear here.
        Assert.Equal(String.Empty, row.GetColumnError("Sample_Collection_Method_ID"))
    End Sub

    ''' <summary>
    ''' "na" is no valid fraction for arsenic. "Not Detected" needs a reporting limit, while
    ''' "Detected Not Quantified" needs a value, and 3 clears it. A value of 0.5 beside "Not
    ''' Detected" is flagged until the condition is emptied. A value of 12.5 needs a unit, but
    ''' "&lt;1" clears that flag with no unit set. A pH of 5.99 SU, written "ph", is out of range
    ''' and 9.5 is not. " Riffle " with spaces is accepted as a habitat choice. The qualifier "J, U"
    ''' passes, so qualifiers are split on commas with spaces allowed.
    ''' </summary>
    <Theory>
    <InlineData("Sample_Fraction", EddErrors.RuleConditionalInvalid, "Sample_Fraction=Dissolved", "Result: Activity_ID|Characteristic_ID|Sample_Fraction; A1|7440-38-2|na")>
    <InlineData("Laboratory_Name", EddErrors.RuleRequired, "Laboratory_Name=Lab A", "Result: Activity_ID|Analytical_Method_ID; A1|EPA 200.8", "Activity: Activity_ID|Activity_Type; A1|S-R")>
    <InlineData("Lower_Reporting_Limit_Value", EddErrors.RuleNotNull, "Result_Detection_Condition=Detected Not Quantified", "Result: Activity_ID|Result_Detection_Condition; A1|Not Detected")>
    <InlineData("Result_Value_Unit", EddErrors.RuleConditionallyUsed, "Result_Value=1", "Result: Activity_ID|Result_Value_Unit; A1|mg/L")>
    <InlineData("Method_Detection_Limit_Value", EddErrors.RuleDependantFieldMissing, "Lower_Reporting_Limit_Value=0.5", "Result: Activity_ID|Detection_Limit_Unit; A1|mg/L")>
    <InlineData("Lower_Reporting_Limit_Value", EddErrors.RuleAnalyticMethodRequired, "Biological_Intent=Frequency Class", "Result: Activity_ID; A1", "Activity: Activity_ID|Activity_Type; A1|QC-LAB")>
    <InlineData("Particle_Size_Basis", EddErrors.RuleParticleSizeBasisRequired, "Particle_Size_Basis=Dry", "Result: Activity_ID|Characteristic_ID; A1|Particle-D10")>
    <InlineData("Result_Value", EddErrors.RuleDetectionConditionValue, "Result_Value=3", "Result: Activity_ID|Result_Detection_Condition; A1|Detected Not Quantified")>
    <InlineData("Result_Value", EddErrors.RuleDetectionConditionValue, "Result_Detection_Condition=", "Result: Activity_ID|Result_Value|Lower_Reporting_Limit_Value|Result_Detection_Condition; A1|0.5|0.1|Not Detected")>
    <InlineData("Data_Logger_Line_ID", EddErrors.RulePrimaryKeyHasDuplicates, "Data_Logger_Line_ID=L1", "Result: Activity_ID; A1", "Activity: Activity_ID|Activity_Type; A1|QC-DL")>
    <InlineData("Result_Value_Unit", EddErrors.RuleConditionallyRequired, "Result_Value=<1", "Result: Activity_ID|Result_Value; A1|12.5")>
    <InlineData("Biological_Intent", EddErrors.RuleTissueMediumMismatch, "Biological_Intent=TISSUE", "Result: Activity_ID|Biological_Intent|Biological_Tissue_Anatomy_Name; A1|Population Census|Liver", "Activity: Activity_ID|Medium; A1|Tissue")>
    <InlineData("Biological_Tissue_Anatomy_Name", EddErrors.RuleTissueAnatomyRequired, "Biological_Tissue_Anatomy_Name=Liver", "Result: Activity_ID|Biological_Intent; A1|tissue")>
    <InlineData("Biological_Tissue_Anatomy_Name", EddErrors.RuleTissueAnatomyRequired, "Activity_ID=A2", "Result: Activity_ID; A1", "Activity: Activity_ID|Medium; A1|Tissue; A2|Water")>
    <InlineData("Result_Value", EddErrors.RuleOutOfRange, "Result_Value=9.5", "Result: Activity_ID|Characteristic_ID|Result_Value|Result_Value_Unit; A1|ph|5.99|SU")>
    <InlineData("Analysis_Start_Time_Zone", EddErrors.Error_66, "Analysis_Start_Time_Zone=MST", "Result: Activity_ID|Analysis_Start_Time; A1|09:00")>
    <InlineData("Biological_Intent", EddErrors.Error_10, "Biological_Intent=Population Census", "Result: Activity_ID|Biological_Unidentified_Species_Name; A1|Mayfly")>
    <InlineData("Characteristic_Name", EddErrors.Error_11, "Characteristic_Name=count", "Result: Activity_ID|Biological_Intent|Characteristic_Name; A1|frequency class|Weight")>
    <InlineData("Characteristic_Name", EddErrors.Error_12, "Characteristic_Name=Total Sample Weight", "Result: Activity_ID|Biological_Intent|Characteristic_Name; A1|Population Census|Weight")>
    <InlineData("Result_Value", EddErrors.Error_18, "Result_Value= Riffle ", "Result: Activity_ID|Characteristic_Name|Result_Value; A1|Habitat Type (Choice List)|Rapids")>
    <InlineData("Analytical_Method_ID", EddErrors.Error_9, "Analytical_Method_ID=EPA 200.8", "Result: Activity_ID|Analytical_Method_ID|Laboratory_Name; A1|na|Lab A", "Activity: Activity_ID|Activity_Type; A1|S-R")>
    <InlineData("Result_Qualifier", EddErrors.RuleForeignLookup, "Result_Qualifier=J, U", "Result: Activity_ID|Result_Qualifier; A1|J,X")>
    Public Sub ResultRules(ByVal flagged As String, ByVal code As EddErrors, ByVal fix As String, ByVal ParamArray tables As String())
        ' In the last anatomy case, moving the result from A1 (Tissue) to A2 (Water) clears the
        ' flag. The rule therefore reads the medium of the result's own activity.
        Edd.AssertRule(flagged, code, fix, tables)
    End Sub

    ''' <summary>
    ''' "IDX-9" matches no index, while "idx-1" is accepted against "IDX-1", so the case is ignored.
    ''' A metric needs a unit only while it has a value. File_Type_ID is checked against the table
    ''' that File_Type names: "#A1" is flagged and "A1" is not, and an unknown type "Well" is
    ''' flagged until File_Type is emptied.
    ''' </summary>
    <Theory>
    <InlineData("Index_ID", EddErrors.Error_65, "Index_ID=idx-1", "BiologicalHabitatMetric: Index_ID; IDX-9", "BiologicalHabitatIndex: Index_ID; #IDX-9; IDX-1")>
    <InlineData("Metric_Value_Unit", EddErrors.RuleConditionallyRequired, "Metric_Value=", "BiologicalHabitatMetric: Index_ID|Metric_Value; IDX-1|5")>
    <InlineData("File_Type_ID", EddErrors.Error_65, "File_Type_ID=A1", "AttachedDocuments: File_Name|File_Type|File_Type_ID; a.pdf|Activity_ID|#A1", "Activity: Activity_ID; #A1; A1")>
    <InlineData("File_Type_ID", EddErrors.Error_65, "File_Type=", "AttachedDocuments: File_Name|File_Type|File_Type_ID; a.pdf|Well|W1")>
    Public Sub MetricAndDocumentRules(ByVal flagged As String, ByVal code As EddErrors, ByVal fix As String, ByVal ParamArray tables As String())
        ' The same check is used as in the other theories. The first table named holds the row.
        Edd.AssertRule(flagged, code, fix, tables)
    End Sub
End Class
