' Validates rows of the EDD format tables as they are edited. AddDataHandlers receives the format
' definition, caches its tables, and attaches one ColumnChanged handler per table; each handler
' switches on the changed column's name and runs the checks for that column. AddDataHandlers also
' reads enumeration facets from the schema's included "-enum" schemas into in-memory lookup tables
' of result value codes and activity types, keeping extra facet attributes such as a
' characteristic name and the Y/N "required" flags. ErrorMessage supplies the text for codes ERR01
' to ERR26, and the Err setter reports ERR26 as a warning. No check fires until AddDataHandlers
' has attached the handlers.
#Region "Imports statements"
Imports EarthSoft.EDP
Imports System.Xml.Schema
Imports EarthSoft.Common.Data
Imports System.Windows.Forms
Imports EarthSoft.Common
Imports System.Data
Imports EarthSoft.EDP.Checks

#End Region
Partial Public Class QUAREVELHandler : Inherits EddCustomHandler

#Region "Declaration of Variables"
#Region "Declaration of Tables"
    ''' <summary>
    ''' Kept from AddDataHandlers so later code can reach the whole format definition, not just the
    ''' cached tables.
    ''' </summary>
    Private _formatDefinition As EddFormatDefinition
    Private Project As DataTable
    Private Stations As DataTable
    Private BiologicalHabitatIndex As DataTable
    Private Activity As DataTable
    Private Result As DataTable
    Private AttachedDocuments As DataTable
#End Region
    ''' <summary>
    ''' Built in the constructor with this handler as owner; CheckResult passes Result_Qualifier
    ''' edits to it.
    ''' </summary>
    Private resultChecker As EarthSoft.EDP.Checks.Result
    Private dsHelper As DataSetHelper = New DataSetHelper()
    ''' <summary>
    ''' Lookup table with two string columns, added in AddDataHandlers.
    ''' </summary>
    Private dtCounty_State As DataTable = New DataTable("County")
    ''' <summary>
    ''' Filled from the result_value_code enumeration: one row per facet, holding the trimmed code
    ''' and, when the facet has extra attributes, the trimmed value of the first one as
    ''' characteristic_name.
    ''' </summary>
    Private dtResultValue As DataTable = New DataTable("ResultValue")
    ''' <summary>
    ''' Filled from the activity_type_code enumeration: one row per facet, with "Y"/"N"-style flags
    ''' upper-cased; a flag whose attribute is absent stays DBNull.
    ''' </summary>
    Private dtActivityType As DataTable = New DataTable("ActivityType")

#End Region

    Private skipPopulate As Boolean = False
    Private Samples As New Dictionary(Of String, SampleRecord)() 'Holds Tissue information for populating 2nd Sample- ONLY IF TWO SAMPLE LR BELOW FOR TISSUE FORMAT
    Private ClearDictionary As Boolean = False 'Toggle field for when to empty the Sample holder

    Public Sub New()
        resultChecker = New EarthSoft.EDP.Checks.Result(Me)
    End Sub

#Region "Overrides of EDP"

#Region "Declaration of submission URL"

    ''' <summary>
    ''' Return the URL of the submission program.
    ''' </summary>
    Overrides ReadOnly Property edpSubmit_Url() As String
        Get
            ' Fixed address returned to the framework as the submission service endpoint.
            Return "http://localhost/equis/edpSubmit.asmx"
        End Get
    End Property
#End Region

#Region "Overrides"
    ''' <summary>
    ''' This is the Entry Point of the Handler.
    ''' </summary>
    Public Overrides Sub AddDataHandlers(ByRef efd As EddFormatDefinition)
        ' The base class sets up its own handlers before this format's tables and lookups are
        ' wired.
        MyBase.AddDataHandlers(efd)
        'EDD Format Definition 
        _formatDefinition = efd

        'Setting Tables for Handler
        Project = efd.Tables("Project")
        ' Each lookup uses the table name exactly as written. A name the format lacks returns
        ' Nothing, and the AddHandler below would then fail with a NullReferenceException.
        Stations = efd.Tables("Stations")
        BiologicalHabitatIndex = efd.Tables("BiologicalHabitatIndex")
        Activity = efd.Tables("Activity")
        Result = efd.Tables("Result")
        AttachedDocuments = efd.Tables("AttachedDocuments")

        'Add event to columns that need to be checked for each row in table
        AddHandler Project.ColumnChanged, New System.Data.DataColumnChangeEventHandler(AddressOf CheckProject)
        AddHandler Stations.ColumnChanged, New System.Data.DataColumnChangeEventHandler(AddressOf CheckStations)
        AddHandler BiologicalHabitatIndex.ColumnChanged, New System.Data.DataColumnChangeEventHandler(AddressOf CheckBiologicalHabitatIndex)
        AddHandler Activity.ColumnChanged, New System.Data.DataColumnChangeEventHandler(AddressOf CheckActivity)
        ' This table is not cached in a field, so its handler is attached straight from the
        ' definition.
        AddHandler efd.Tables("BiologicalHabitatMetric").ColumnChanged, New System.Data.DataColumnChangeEventHandler(AddressOf CheckBiologicalHabitatMetric)
        AddHandler Result.ColumnChanged, New System.Data.DataColumnChangeEventHandler(AddressOf CheckResult)
        AddHandler AttachedDocuments.ColumnChanged, New System.Data.DataColumnChangeEventHandler(AddressOf CheckAttachedDocuments)

        ' Columns are created untyped, so they hold strings. Adding the same column name twice
        ' throws, so AddDataHandlers may run only once per handler instance.
        dtCounty_State.Columns.Add("county_code")
        dtCounty_State.Columns.Add("state_code")

        dtResultValue.Columns.Add("result_code")
        dtResultValue.Columns.Add("characteristic_name")

        dtActivityType.Columns.Add("activity_code")
        dtActivityType.Columns.Add("sample_meth_required")
        dtActivityType.Columns.Add("location_required")
        dtActivityType.Columns.Add("method_required")

        ' Only included schemas whose location contains "-enum" are read, compared
        ' case-insensitively through ToLower; other includes are skipped.
        For Each incSchema As XmlSchemaInclude In efd.Schema.Includes
            If incSchema.SchemaLocation.ToLower.Contains("-enum") Then
                For Each type As XmlSchemaObject In incSchema.Schema.Items
                    'Pull the result_value_code from the Result Schema
                    Select Case CType(type, XmlSchemaSimpleType).Name
                        ' Matched so it is not grouped with other names, but nothing is read for
                        ' it and dtCounty_State gets no rows here.
                        Case "county_code"

                        Case "result_value_code"
                            ' The type's content must be a restriction; its facets may include
                            ' patterns or lengths, so only enumeration facets are kept, matched by
                            ' runtime type name.
                            For Each Facet As XmlSchemaObject In CType(DirectCast(type, XmlSchemaSimpleType).Content, XmlSchemaSimpleTypeRestriction).Facets
                                If Facet.GetType().Name = "XmlSchemaEnumerationFacet" Then
                                    Dim wrow As DataRow = dtResultValue.NewRow()
                                    wrow("result_code") = CType(Facet, XmlSchemaEnumerationFacet).Value.Trim()
                                    ' The characteristic name is taken by position, not by
                                    ' attribute name, so it depends on the characteristic
                                    ' attribute being listed first on the facet.
                                    If CType(Facet, XmlSchemaEnumerationFacet).UnhandledAttributes.Length > 0 Then
                                        wrow("characteristic_name") = CType(Facet, XmlSchemaEnumerationFacet).UnhandledAttributes(0).Value.Trim()
                                    End If

                                    dtResultValue.Rows.Add(wrow)
                                End If
                            Next
                            'Pull the activity_type_code and its operational value(s) from the activity Schema
                        Case "activity_type_code"
                            For Each Facet As XmlSchemaObject In CType(DirectCast(type, XmlSchemaSimpleType).Content, XmlSchemaSimpleTypeRestriction).Facets
                                If Facet.GetType().Name = "XmlSchemaEnumerationFacet" Then
                                    Dim wrow As DataRow = dtActivityType.NewRow()
                                    wrow("activity_code") = CType(Facet, XmlSchemaEnumerationFacet).Value.Trim()
                                    If CType(Facet, XmlSchemaEnumerationFacet).UnhandledAttributes.Length > 0 Then
                                        For Each unhandledAttribute As Xml.XmlAttribute In CType(Facet, XmlSchemaEnumerationFacet).UnhandledAttributes
                                            ' Attribute names are lower-cased before matching, so
                                            ' "EDD:Method_Required_YN" also matches. For example,
                                            ' a facet with value "abc" and
                                            ' edd:location_required_yn=" y " gives activity_code
                                            ' "abc" and location_required "Y"; unknown attributes
                                            ' are ignored.
                                            Select Case unhandledAttribute.Name.ToLower
                                                Case "edd:sample_meth_required_yn"
                                                    wrow("sample_meth_required") = unhandledAttribute.Value.Trim().ToUpper()
                                                Case "edd:location_required_yn"
                                                    wrow("location_required") = unhandledAttribute.Value.Trim().ToUpper()
                                                Case "edd:method_required_yn"
                                                    wrow("method_required") = unhandledAttribute.Value.Trim().ToUpper()
                                            End Select
                                        Next
                                    End If

                                    dtActivityType.Rows.Add(wrow)
                                End If
                            Next
                    End Select
                Next

            End If
        Next
    End Sub

    ''' <summary>
    ''' Reads come from the base class; writes go to the shared backing field.
    ''' </summary>
    Public Overrides Property Err As EddError
        Get
            Return MyBase.Err
        End Get
        Set(ByVal value As EddError)
            _Err = value
            ' Each time an error collection is assigned, ERR26 is set to Warning status, so the pH
            ' range check warns instead of failing; its message text starts with "Warning:" to
            ' match.
            _Err.SetStatus(EddErrors.ERR26, EddError.ErrorStatus.Warning)
        End Set

    End Property

    ''' <summary>
    ''' Gives this format's wording for codes ERR01 to ERR26; any other code falls through to the
    ''' base class message.
    ''' </summary>
    Public Overrides Function ErrorMessage(ByVal err As EddErrors) As String
        Select Case err
            Case EddErrors.ERR01
                Return "Assemblage is required if Medium='Biological'."
            Case EddErrors.ERR02
                Return "A valid WQX Sample_Fraction is required for select Characteristics.  'NA' is not a valid WQX Sample_Fraction."
            Case EddErrors.ERR03
                Return "If the Activity_Type is a sample, then Sample_Collection_Method_ID is required."
            Case EddErrors.ERR04
                Return "If Activity_Depth is populated, then Activity_Upper_Depth and Activity_Lower_Depth cannot be populated."
            Case EddErrors.ERR05
                Return "If Detection_Limit_Unit is reported, either Lower_Reporting_Limit_Value or Method_Detection_Limit_Value must also be reported."
            Case EddErrors.ERR06
                Return "Map_Scale is required if Geopositioning_Method='INTERPOLATION-MAP'."
            Case EddErrors.ERR07
                Return "If Result_Detection_Condition is 'Detected Not Quantified', then Result_Value is required otherwise Result_Value must be empty."
            Case EddErrors.ERR08
                Return "Laboratory_Name is required if Activity_type indicates Analytical_Method is required."
            Case EddErrors.ERR09
                Return "A valid WQX Analytical_Method is required if Activity_Type indicates Analytical_Method is required.  'NA' is not a valid WQX Analytical Method."
            Case EddErrors.ERR10
                Return "Biological_Intent is required if any of the biological result fields are populated.  Biological result fields include Biological_Taxonomic_Name to Biological_Tissue_Anatomy_Name."
            Case EddErrors.ERR11
                Return "If Biological_Intent='Frequency Class', then Characteristic_Name must be 'Count'."
            Case EddErrors.ERR12
                Return "If Biological_Intent='Population Census', then Characteristic_Name must be 'Count' or 'Total Sample Weight'."
            Case EddErrors.ERR13
                Return "If Biological_Intent='Tissue', then Biological_Tissue_Anatomy_Name must be populated and Activity.Medium must be 'Tissue'."
            Case EddErrors.ERR14
                Return "If Result_Value is null, then Result_Value_Unit must also be null."
            Case EddErrors.ERR15
                Return "If Activity_Upper_Depth or Activity_Lower_Depth is populated, then the other is required."
            Case EddErrors.ERR16
                Return "If Activity_Type='S-IVP', then Activity_Upper_Depth and Activity_Lower_Depth are required."
            Case EddErrors.ERR17
                Return "County code does not belong to the selected state code."
            Case EddErrors.ERR18
                Return "If Characteristic_Name ends with the phrase 'Choice List', then Result_Value must match the domain list value."
            Case EddErrors.ERR19
                Return "Lower_Reporting_Limit_Value is required if Result_Detection_Condition = 'Not Detected'."
            Case EddErrors.ERR20
                Return "If Sample_Collection_Method_ID is 'CHLPHL-CMP', Activity_Comment is required."
            Case EddErrors.ERR21
                Return "If Characteristic_ID starts with 'PARTICLE', then Particle_Size_Basis is required."
            Case EddErrors.ERR22
                Return "If Activity_Type requires an Analytical Method AND Biological_Intent is null, Lower_Reporting_Limit_Value is required."
            Case EddErrors.ERR23
                Return "If Activity.Activity_Type='F-DL' or 'QC-DL', then Data_Logger_Line_ID is required."
            Case EddErrors.ERR24
                Return "If Activity.Medium='Tissue', then Result.Biological_Intent must also be 'Tissue' (and visa-versa)."
            Case EddErrors.ERR25
                Return "If Activity.Medium or Biological_Intent='Tissue', Biological_Tissue_Anatomy_Name must be reported."
            Case EddErrors.ERR26
                Return "Warning: If Characteristic_ID='PH' then Result_Value should be greater than or equal to 6 and less than or equal to 9.5."

            Case Else
                Return MyBase.ErrorMessage(err)

        End Select

    End Function
#End Region

#End Region

#Region "Row By Row Checks for each table"

    ''' <summary>
    ''' Runs after a column value has changed, so e.Row already holds the new value; any column not
    ''' listed is ignored.
    ''' </summary>
    Private Sub CheckProject(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)

        Select Case e.Column.ColumnName
            ' Both columns in the pair lead to the same check, so it reruns whichever side is
            ' edited.
            Case "Project_Plan_Approval_Agency", "Project_Plan_Approved_Indicator"
                ERR01(e)
        End Select

    End Sub

    ''' <summary>
    ''' Each Case groups related columns so that editing any member reruns the checks for the group
    ''' as a whole.
    ''' </summary>
    Private Sub CheckStations(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)

        Select Case e.Column.ColumnName
            Case "Alternate_Station_ID", "Alternate_Station_Source"
                ERR07(e)
            Case "Map_Scale", "Geopositioning_Method"
                ERR08(e)
            Case "Elevation", "Elevation_Unit", "Elevation_Method", "Elevation_Datum"
                ERR09(e)
            ' State and County both run ERR04 and ERR53, so the pair is checked again after either
            ' one changes.
            Case "State", "County"
                ERR04(e)
                ERR53(e)
            Case "Well_Type", "Well_Aquifer_Name", "Well_Formation_Type"
                ERR10(e)
            Case "Well_Hole_Depth", "Well_Hole_Depth_Unit"
                ' The value and unit column names are passed explicitly so ERR05 can test the pair
                ' together, whichever one was edited.
                ERR05(e, "Well_Hole_Depth", "Well_Hole_Depth_Unit")
        End Select

    End Sub

    ''' <summary>
    ''' Attached like the other handlers, but no column of this table triggers a check.
    ''' </summary>
    Private Sub CheckBiologicalHabitatIndex(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
        Select Case e.Column.ColumnName
            Case Else
                'Nothing to check, this is just a placeholder
        End Select
    End Sub

    ''' <summary>
    ''' Depth columns are checked as value/unit pairs through ERR05, and upper and lower depths also
    ''' run ERR02, ERR50 and ERR51.
    ''' </summary>
    Private Sub CheckActivity(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)

        Select Case e.Column.ColumnName
            Case "Activity_Comment"
                ERR18(e)
            ' Activity_Depth joins the upper and lower depths in ERR02, so editing any of the
            ' three depths reruns that check.
            Case "Activity_Depth"
                ERR02(e)
                ERR05(e, "Activity_Depth", "Activity_Depth_Units")
            Case "Activity_Depth_Units"
                ERR05(e, "Activity_Depth", "Activity_Depth_Units")
            Case "Activity_Group_ID", "Activity_Group_Name", "Activity_Group_Type"
                ERR06(e)
            Case "Activity_ID"
                ERR25(e)
            Case "Activity_Lower_Depth_Units"
                ERR05(e, "Activity_Lower_Depth", "Activity_Lower_Depth_Units")
            Case "Activity_Lower_Depth"
                ERR05(e, "Activity_Lower_Depth", "Activity_Lower_Depth_Units")
                ERR02(e)
                ERR50(e)
                ERR51(e)
            Case "Activity_Upper_Depth"
                ERR05(e, "Activity_Upper_Depth", "Activity_Upper_Depth_Units")
                ERR02(e)
                ERR50(e)
                ERR51(e)
            Case "Activity_Upper_Depth_Units"
                ERR05(e, "Activity_Upper_Depth", "Activity_Upper_Depth_Units")
            ' Activity_Type and Station_ID both trigger ERR56, and Activity_Type and
            ' Sample_Collection_Method_ID both trigger ERR20, so those cross-column checks follow
            ' edits to either side.
            Case "Activity_Type"
                ERR51(e)
                ERR56(e)
                ERR20(e)
            Case "Assemblage"
                ERR19(e)
            Case "Biological_Collection_Reach_Length", "Biological_Collection_Reach_Length_Unit"
                ERR05(e, "Biological_Collection_Reach_Length", "Biological_Collection_Reach_Length_Unit")
            ' Medium shares ERR19 with Assemblage and ERR25 with Activity_ID.
            Case "Medium"
                ERR19(e)
                ERR25(e)
            Case "Project_ID"
                ERR11(e)
            Case "Sample_Collection_Equipment_Name"
                ERR28(e)
            Case "Sample_Collection_Method_ID"
                ERR18(e)
                ERR28(e)
                ERR20(e)

            Case "Station_ID"
                ERR56(e)
                ERR12(e)
        End Select
    End Sub

    ''' <summary>
    ''' Metric value and unit are checked as a pair by ERR05; an Index_ID change runs ERR52, and
    ''' every other column is ignored.
    ''' </summary>
    Private Sub CheckBiologicalHabitatMetric(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)

        Select Case e.Column.ColumnName
            Case "Metric_Value", "Metric_Value_Unit"
                ERR05(e, "Metric_Value", "Metric_Value_Unit")
            Case "Index_ID"
                ERR52(e)
            Case Else
                'nothing to check
        End Select

    End Sub


    Private Sub CheckResult(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
        ' This runs before the column dispatch for any column change on a row where
        ' IsBiologicalResult is true. A Biological_Intent change can therefore reach ERR45 twice.
        If IsBiologicalResult(e) Then ERR45(e)


        ' Several checks are listed under more than one column (ERR17 under Activity_ID,
        ' Biological_Intent and Lower_Reporting_Limit_Value, for example), so each is re-evaluated
        ' whenever any column it depends on changes.
        Select Case e.Column.ColumnName
            Case "Activity_ID"
                ERR13(e)
                ERR17(e)
                ERR23(e)
                ERR25(e)
                ERR26(e)
                ERR55(e)
            Case "Analysis_Start_Time", "Analysis_Start_Time_Zone"
                ERR37(e)
            Case "Analytical_Method_ID"
                ERR55(e)
            Case "Biological_Intent"
                ERR17(e)
                ERR25(e)
                ERR26(e)
                ERR45(e)
                ERR46(e)
                ERR47(e)
            Case "Biological_Tissue_Anatomy_Name"
                ERR26(e)
            Case "Characteristic_ID"
                ' PopulateChemicalName is called before ERR03, ERR21 and ERR27 for a
                ' Characteristic_ID change, while PopulateCasRn is called last for a
                ' Characteristic_Name change.
                PopulateChemicalName(e)
                ERR03(e)
                ERR21(e)
                ERR27(e)
            Case "Characteristic_Name"
                ERR46(e)
                ERR47(e)
                ERR54(e)
                PopulateCasRn(e)
            Case "Data_Logger_Line_ID"
                ERR23(e)
            Case "Detection_Limit_Unit"
                ERR16(e)
            Case "Lower_Reporting_Limit_Value"
                ERR14(e)
                ERR16(e)
                ERR17(e)
            Case "Laboratory_Name"
                ERR13(e)
            Case "Method_Detection_Limit_Value"
                ERR16(e)
            Case "Particle_Size_Basis"
                ERR21(e)
            Case "Result_Detection_Condition"
                ERR14(e)
                ERR22(e)
            Case "Result_Depth_Height_Measure", "Result_Depth_Height_Measure_Unit"
                ERR05(e, "Result_Depth_Height_Measure", "Result_Depth_Height_Measure_Unit")
            Case "Result_Qualifier"
                ' Qualifier checking is handed to the shared Result checker built in the
                ' constructor, not to a local ERR method.
                resultChecker.VerifyQualifiers(e)
            Case "Result_Value_Unit"
                ERR15(e)
                ERR24(e)
            Case "Result_Value"
                ERR15(e)
                ERR22(e)
                ERR24(e)
                ERR27(e)
                ERR54(e)
            Case "Sample_Fraction"
                ERR03(e)
        End Select
    End Sub

    ''' <summary>
    ''' File_Type and File_Type_ID both run ERR42, so the check follows an edit to either column;
    ''' other columns are ignored.
    ''' </summary>
    Private Sub CheckAttachedDocuments(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)

        Select Case e.Column.ColumnName
            Case "File_Type", "File_Type_ID"
                ERR42(e)
        End Select

    End Sub


#End Region

End Class
