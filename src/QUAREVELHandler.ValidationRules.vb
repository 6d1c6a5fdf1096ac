Imports EarthSoft.EDP
Imports EarthSoft.Common

Partial Public Class QUAREVELHandler
    Inherits EarthSoft.EDP.EddCustomHandler

#Region "Validation Rules"

    ''' <summary>
    ''' Project_Plan_Approval_Agency must be populated if Project_Plan_Approved_Indicator = 'Y'
    ''' </summary>
    ''' <param name="e">The <see cref="DataColumnChangeEventArgs">arguments</see> containing the event data.</param>
    ''' <remarks></remarks>
    Private Sub ERR01(ByVal e As System.Data.DataColumnChangeEventArgs)
        ' Each rule sets and clears its own error code on its own column. The else branch is what
        ' removes a stale flag after the row is corrected, so every path has to end in AddError or
        ' RemoveError.
        Dim r As DataRow = e.Row
        ' A null indicator becomes an empty string through ToString, so it never requires the
        ' agency. The upper-casing lets "y" count as "Y".
        If r.IsNull("Project_Plan_Approval_Agency") AndAlso r("Project_Plan_Approved_Indicator").ToString.ToUpper = "Y" Then
            Me.AddError(e.Row, e.Row.Table.Columns("Project_Plan_Approval_Agency"), EddErrors.RuleConditionallyRequired)
        Else
            Me.RemoveError(e.Row, e.Row.Table.Columns("Project_Plan_Approval_Agency"), EddErrors.RuleConditionallyRequired)
        End If
    End Sub

    ''' <summary>
    ''' Only one of the following must be present: Activity_Depth, Activity_Upper_Depth, AND Activity_Lower_Depth
    ''' </summary>
    ''' <param name="e">The <see cref="DataColumnChangeEventArgs">arguments</see> containing the event data.</param>
    ''' <remarks></remarks>
    Private Sub ERR02(ByVal e As System.Data.DataColumnChangeEventArgs)
        Dim row As DataRow = e.Row
        ' Comparing through ToString treats DBNull and an empty string alike as absent.
        ' Activity_Depth conflicts with either bound, but Upper and Lower together without
        ' Activity_Depth are allowed.
        If row("Activity_Depth").ToString <> String.Empty AndAlso (row("Activity_Upper_Depth").ToString <> String.Empty OrElse row("Activity_Lower_Depth").ToString <> String.Empty) Then
            ' error
            Me.AddError(e.Row, e.Row.Table.Columns("Activity_Depth"), EddErrors.RuleMultipleColumns)

            ' The flag goes only on the bounds that are actually filled, next to the flag on
            ' Activity_Depth.
            If row("Activity_Upper_Depth").ToString <> String.Empty Then
                Me.AddError(e.Row, e.Row.Table.Columns("Activity_Upper_Depth"), EddErrors.RuleMultipleColumns)
            Else
                Me.RemoveError(e.Row, e.Row.Table.Columns("Activity_Upper_Depth"), EddErrors.RuleMultipleColumns)
            End If

            If row("Activity_Lower_Depth").ToString <> String.Empty Then
                Me.AddError(e.Row, e.Row.Table.Columns("Activity_Lower_Depth"), EddErrors.RuleMultipleColumns)
            Else
                Me.RemoveError(e.Row, e.Row.Table.Columns("Activity_Lower_Depth"), EddErrors.RuleMultipleColumns)
            End If
        Else
            ' All three columns are cleared because an earlier change may have left the flag on
            ' any of them.
            Me.RemoveError(e.Row, e.Row.Table.Columns("Activity_Depth"), EddErrors.RuleMultipleColumns)
            Me.RemoveError(e.Row, e.Row.Table.Columns("Activity_Upper_Depth"), EddErrors.RuleMultipleColumns)
            Me.RemoveError(e.Row, e.Row.Table.Columns("Activity_Lower_Depth"), EddErrors.RuleMultipleColumns)
        End If
    End Sub

    ''' <summary>
    ''' If Characteristic_ID is populated, and Sample_Fraction is NULL or NA then error 
    ''' </summary>
    ''' <param name="e">The <see cref="DataColumnChangeEventArgs">arguments</see> containing the event data.</param>
    ''' <remarks></remarks>
    Private Sub ERR03(ByVal e As System.Data.DataColumnChangeEventArgs)
        Dim r As DataRow = e.Row
        ' this rule checks for blank fraction if the analyte requires it
        ' find out if this analyte requires a fraction
        If Not r.IsNull("Characteristic_ID") AndAlso (r.IsNull("Sample_Fraction") OrElse r("Sample_Fraction").ToString.ToUpper = "NA") Then
            ' The analyte is looked up in rt_analyte_detail from the package by CAS number, and
            ' only the first match is used. An analyte missing from that table never raises this
            ' error. Single quotes are doubled because Select takes a filter expression, not a
            ' parameter.
            Dim rtrows As DataRow() = DirectCast(_formatDefinition.package, DataSet).Tables("rt_analyte_detail").Select(String.Format("cas_rn='{0}'", r("Characteristic_ID").ToString.Replace("'", "''")))

            If rtrows.Length > 0 Then
                ' The fraction is required only when the reference row says "Y", in any case. Any
                ' other value, including null, clears the error.
                If rtrows(0)("fraction_required_yn").ToString.ToUpper = "Y" Then
                    Me.AddError(e.Row, e.Row.Table.Columns("Sample_Fraction"), EddErrors.RuleConditionalInvalid)
                Else
                    Me.RemoveError(e.Row, e.Row.Table.Columns("Sample_Fraction"), EddErrors.RuleConditionalInvalid)
                End If
            Else
                Me.RemoveError(e.Row, e.Row.Table.Columns("Sample_Fraction"), EddErrors.RuleConditionalInvalid)
            End If
        Else
            Me.RemoveError(e.Row, e.Row.Table.Columns("Sample_Fraction"), EddErrors.RuleConditionalInvalid)
        End If
    End Sub

    ''' <summary>
    ''' State must be populated if County is populated 
    ''' </summary>
    ''' <param name="e">The <see cref="DataColumnChangeEventArgs">arguments</see> containing the event data.</param>
    ''' <remarks></remarks>
    Private Sub ERR04(ByVal e As System.Data.DataColumnChangeEventArgs)
        Dim r As DataRow = e.Row
        ' County alone triggers this. State without County is allowed.
        If r.IsNull("State") AndAlso Not r.IsNull("County") Then
            Me.AddError(e.Row, e.Row.Table.Columns("State"), EddErrors.RuleConditionallyRequired)
        Else
            Me.RemoveError(e.Row, e.Row.Table.Columns("State"), EddErrors.RuleConditionallyRequired)
        End If
    End Sub

    ''' <summary>
    ''' Both Value and Unit must be present or none if present
    ''' </summary>
    ''' <param name="e">The <see cref="DataColumnChangeEventArgs">arguments</see> containing the event data.</param>
    ''' <remarks></remarks>
    Private Sub ERR05(ByVal e As System.Data.DataColumnChangeEventArgs, ByVal valueColumn As String, ByVal unitColumn As String)
        Dim r As DataRow = e.Row
        ' The flag goes on whichever of the pair is missing. When both are null or both are
        ' present, both columns are cleared.
        If r.IsNull(valueColumn) AndAlso Not r.IsNull(unitColumn) Then
            Me.AddError(e.Row, e.Row.Table.Columns(valueColumn), EddErrors.RuleConditionallyRequired)
        Else
            Me.RemoveError(e.Row, e.Row.Table.Columns(valueColumn), EddErrors.RuleConditionallyRequired)
        End If

        If r.IsNull(unitColumn) AndAlso Not r.IsNull(valueColumn) Then
            Me.AddError(e.Row, e.Row.Table.Columns(unitColumn), EddErrors.RuleConditionallyRequired)
        Else
            Me.RemoveError(e.Row, e.Row.Table.Columns(unitColumn), EddErrors.RuleConditionallyRequired)
        End If
    End Sub

    ''' <summary>
    ''' All three must be present (ID, Name, Type) or none present 
    ''' </summary>
    ''' <param name="e">The <see cref="DataColumnChangeEventArgs">arguments</see> containing the event data.</param>
    ''' <remarks></remarks>
    Private Sub ERR06(ByVal e As System.Data.DataColumnChangeEventArgs)
        Dim r As DataRow = e.Row
        ' Each of the three columns is flagged on its own when it is null while either of the
        ' other two is filled. This way the grid marks exactly the missing ones.
        If r.IsNull("Activity_Group_ID") AndAlso (Not r.IsNull("Activity_Group_Name") OrElse Not r.IsNull("Activity_Group_Type")) Then
            Me.AddError(e.Row, e.Row.Table.Columns("Activity_Group_ID"), EddErrors.RuleConditionallyRequired)
        Else
            Me.RemoveError(e.Row, e.Row.Table.Columns("Activity_Group_ID"), EddErrors.RuleConditionallyRequired)
        End If

        If r.IsNull("Activity_Group_Name") AndAlso (Not r.IsNull("Activity_Group_ID") OrElse Not r.IsNull("Activity_Group_Type")) Then
            Me.AddError(e.Row, e.Row.Table.Columns("Activity_Group_Name"), EddErrors.RuleConditionallyRequired)
        Else
            Me.RemoveError(e.Row, e.Row.Table.Columns("Activity_Group_Name"), EddErrors.RuleConditionallyRequired)
        End If

        If r.IsNull("Activity_Group_Type") AndAlso (Not r.IsNull("Activity_Group_Name") OrElse Not r.IsNull("Activity_Group_ID")) Then
            Me.AddError(e.Row, e.Row.Table.Columns("Activity_Group_Type"), EddErrors.RuleConditionallyRequired)
        Else
            Me.RemoveError(e.Row, e.Row.Table.Columns("Activity_Group_Type"), EddErrors.RuleConditionallyRequired)
        End If
    End Sub

    ''' <summary>
    ''' Both Station_ID and Source Name must be present if of if one is present 
    ''' </summary>
    ''' <param name="e">The <see cref="DataColumnChangeEventArgs">arguments</see> containing the event data.</param>
    ''' <remarks></remarks>
    Private Sub ERR07(ByVal e As System.Data.DataColumnChangeEventArgs)
        Dim r As DataRow = e.Row
        ' The flag goes on the missing member of the pair. When both are filled or both are empty,
        ' both columns are cleared.
        If r.IsNull("Alternate_Station_ID") AndAlso Not r.IsNull("Alternate_Station_Source") Then
            Me.AddError(e.Row, e.Row.Table.Columns("Alternate_Station_ID"), EddErrors.RuleConditionallyRequired)
        Else
            Me.RemoveError(e.Row, e.Row.Table.Columns("Alternate_Station_ID"), EddErrors.RuleConditionallyRequired)
        End If

        If r.IsNull("Alternate_Station_Source") AndAlso Not r.IsNull("Alternate_Station_ID") Then
            Me.AddError(e.Row, e.Row.Table.Columns("Alternate_Station_Source"), EddErrors.RuleConditionallyRequired)
        Else
            Me.RemoveError(e.Row, e.Row.Table.Columns("Alternate_Station_Source"), EddErrors.RuleConditionallyRequired)
        End If
    End Sub

    ''' <summary>
    ''' Map_Scale must be populated if Geopositioning_Method = 'Interpolation-Map'.
    ''' </summary>
    ''' <param name="e">The <see cref="DataColumnChangeEventArgs">arguments</see> containing the event data.</param>
    ''' <remarks></remarks>
    Private Sub ERR08(ByVal e As System.Data.DataColumnChangeEventArgs)
        Dim r As DataRow = e.Row
        ' The method is matched without regard to case. A null method never requires Map_Scale.
        If r.IsNull("Map_Scale") AndAlso r("Geopositioning_Method").ToString.ToUpper = "INTERPOLATION-MAP" Then
            Me.AddError(e.Row, e.Row.Table.Columns("Map_Scale"), EddErrors.RuleMapScaleRequired)
        Else
            Me.RemoveError(e.Row, e.Row.Table.Columns("Map_Scale"), EddErrors.RuleMapScaleRequired)
        End If
    End Sub

    ''' <summary>
    ''' If Elevation is present then require  Unit/Method/Datum 
    ''' </summary>
    ''' <param name="e">The <see cref="DataColumnChangeEventArgs">arguments</see> containing the event data.</param>
    ''' <remarks></remarks>
    Private Sub ERR09(ByVal e As System.Data.DataColumnChangeEventArgs)
        Dim r As DataRow = e.Row
        ' When Elevation is null, all three companion columns are cleared, whatever their values
        ' are.
        If Not r.IsNull("Elevation") Then
            If r.IsNull("Elevation_Unit") Then
                Me.AddError(e.Row, e.Row.Table.Columns("Elevation_Unit"), EddErrors.RuleConditionallyRequired)
            Else
                Me.RemoveError(e.Row, e.Row.Table.Columns("Elevation_Unit"), EddErrors.RuleConditionallyRequired)
            End If

            If r.IsNull("Elevation_Method") Then
                Me.AddError(e.Row, e.Row.Table.Columns("Elevation_Method"), EddErrors.RuleConditionallyRequired)
            Else
                Me.RemoveError(e.Row, e.Row.Table.Columns("Elevation_Method"), EddErrors.RuleConditionallyRequired)
            End If

            If r.IsNull("Elevation_Datum") Then
                Me.AddError(e.Row, e.Row.Table.Columns("Elevation_Datum"), EddErrors.RuleConditionallyRequired)
            Else
                Me.RemoveError(e.Row, e.Row.Table.Columns("Elevation_Datum"), EddErrors.RuleConditionallyRequired)
            End If
        Else
            Me.RemoveError(e.Row, e.Row.Table.Columns("Elevation_Unit"), EddErrors.RuleConditionallyRequired)
            Me.RemoveError(e.Row, e.Row.Table.Columns("Elevation_Method"), EddErrors.RuleConditionallyRequired)
            Me.RemoveError(e.Row, e.Row.Table.Columns("Elevation_Datum"), EddErrors.RuleConditionallyRequired)
        End If
    End Sub

    ''' <summary>
    ''' If at least one of the elements under Station.Well is populated then require Well_Type to be populated. 
    ''' </summary>
    ''' <param name="e">The <see cref="DataColumnChangeEventArgs">arguments</see> containing the event data.</param>
    ''' <remarks></remarks>
    Private Sub ERR10(ByVal e As System.Data.DataColumnChangeEventArgs)
        Dim r As DataRow = e.Row
        ' Only Well_Aquifer_Name and Well_Formation_Type make Well_Type required.
        If r.IsNull("Well_Type") AndAlso (Not r.IsNull("Well_Aquifer_Name") OrElse Not r.IsNull("Well_Formation_Type")) Then
            Me.AddError(e.Row, e.Row.Table.Columns("Well_Type"), EddErrors.RuleConditionallyRequired)
        Else
            Me.RemoveError(e.Row, e.Row.Table.Columns("Well_Type"), EddErrors.RuleConditionallyRequired)
        End If

    End Sub

    ''' <summary>
    ''' Project_ID must be present in the Project.Project_Description table. 
    ''' </summary>
    ''' <param name="e">The <see cref="DataColumnChangeEventArgs">arguments</see> containing the event data.</param>
    ''' <remarks></remarks>
    Private Sub ERR11(ByVal e As System.Data.DataColumnChangeEventArgs)
        Dim r As DataRow = e.Row
        ' With no database connection the whole lookup is skipped and the error is cleared, even
        ' when the loaded Project rows could have settled it. HasDatabaseRecord relies on this
        ' check because it reads the connection without testing it.
        If Not r.IsNull("Project_ID") AndAlso Not Me._formatDefinition.package.Connection Is Nothing Then
            Dim projId As String = r("Project_ID").ToString
            ' first search in edd data
            Dim rows() As DataRow = Project.Select(String.Format("Project_ID='{0}'", projId.Replace("'", "''")))

            ' A matching row only counts if it is not a comment row. If every match is a comment
            ' row, the database is checked as though nothing matched in the file.
            If rows.Length > 0 Then
                For Each row As DataRow In rows
                    If Not IsCommentRow(row) Then
                        Me.RemoveError(e.Row, e.Row.Table.Columns("Project_ID"), EddErrors.RuleForeignLookup)
                        Exit Sub
                    End If
                Next
                ' all rows are comment rows. check the database now
                If HasDatabaseRecord("dt_task", "task_code", projId) Then
                    Me.RemoveError(e.Row, e.Row.Table.Columns("Project_ID"), EddErrors.RuleForeignLookup)
                Else
                    Me.AddError(e.Row, e.Row.Table.Columns("Project_ID"), EddErrors.RuleForeignLookup)
                End If
            Else
                ' check the database
                If HasDatabaseRecord("dt_task", "task_code", projId) Then
                    Me.RemoveError(e.Row, e.Row.Table.Columns("Project_ID"), EddErrors.RuleForeignLookup)
                Else
                    Me.AddError(e.Row, e.Row.Table.Columns("Project_ID"), EddErrors.RuleForeignLookup)
                End If
            End If
        Else
            Me.RemoveError(e.Row, e.Row.Table.Columns("Project_ID"), EddErrors.RuleForeignLookup)
        End If
    End Sub

    ''' <summary>
    ''' Station_ID must be present in Station.Station 
    ''' </summary>
    ''' <param name="e">The <see cref="DataColumnChangeEventArgs">arguments</see> containing the event data.</param>
    ''' <remarks></remarks>
    Private Sub ERR12(ByVal e As System.Data.DataColumnChangeEventArgs)
        Dim r As DataRow = e.Row
        ' This uses the same order as ERR11: loaded Station rows first, skipping comment rows,
        ' then dt_location.sys_loc_code for the selected facility. With no connection the error is
        ' always cleared.
        If Not r.IsNull("Station_ID") AndAlso Not Me._formatDefinition.package.Connection Is Nothing Then
            Dim station_id As String = r("Station_ID").ToString
            ' check the data
            Dim rows() As DataRow = Stations.Select(String.Format("Station_ID='{0}'", station_id.Replace("'", "''")))

            If rows.Length > 0 Then
                For Each row As DataRow In rows
                    If Not IsCommentRow(row) Then
                        Me.RemoveError(e.Row, e.Row.Table.Columns("Station_ID"), EddErrors.RuleForeignLookup)
                        Exit Sub
                    End If
                Next
                ' all rows are comment rows. check the database now
                If HasDatabaseRecord("dt_location", "sys_loc_code", station_id) Then
                    Me.RemoveError(e.Row, e.Row.Table.Columns("Station_ID"), EddErrors.RuleForeignLookup)
                Else
                    Me.AddError(e.Row, e.Row.Table.Columns("Station_ID"), EddErrors.RuleForeignLookup)
                End If
            Else
                ' check the database
                If HasDatabaseRecord("dt_location", "sys_loc_code", station_id) Then
                    Me.RemoveError(e.Row, e.Row.Table.Columns("Station_ID"), EddErrors.RuleForeignLookup)
                Else
                    Me.AddError(e.Row, e.Row.Table.Columns("Station_ID"), EddErrors.RuleForeignLookup)
                End If
            End If
        Else
            Me.RemoveError(e.Row, e.Row.Table.Columns("Station_ID"), EddErrors.RuleForeignLookup)
        End If
    End Sub

    ''' <summary>
    ''' Checks whether the facility has the given record in the given table 
    ''' </summary>
    ''' <remarks></remarks>
    Private Function HasDatabaseRecord(ByVal tableName As String, ByVal columnName As String, ByVal value As String) As Boolean
        ' Lookups are limited to the facility selected on the connection, so the same code under
        ' another facility does not count as a match.
        Dim facilityId As String = CStr(_formatDefinition.package.Connection.SelectedFacility.Id)

        ' The table and column names are placed into the SQL as given, so callers pass fixed names
        ' only. Only the value is quoted, with single quotes doubled.
        Dim sql As String = String.Format("select * from {0} where facility_id = {1} and {2} = '{3}'", tableName, facilityId, columnName, value.Replace("'", "''"))

        ' run in database
        Dim ds As New DataSet
        ' The result table is filled under tableName, which is why it can be read back by that
        ' same name below. Any row returned counts as a match.
        _formatDefinition.package.Connection.Fill(ds, tableName, sql)

        If ds.Tables(tableName).Rows.Count > 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' If Activity_Type = 'Sample-Routine', 'Field Msr/Obs', 'QC-Sample-Field Msr/Obs', 'QC-field' or 'Sample-Composite Sample Related-Routine' or 'Sample-Quality Control-Routine' or <Null> then require, otherwise prohibited. 
    ''' </summary>
    ''' <param name="e">The <see cref="DataColumnChangeEventArgs">arguments</see> containing the event data.</param>
    ''' <remarks></remarks>
    Private Sub ERR13(ByVal e As System.Data.DataColumnChangeEventArgs)
        Dim r As DataRow = e.Row
        ' Laboratory_Name is flagged only when it is null, Activity_ID is present, and
        ' IsAnalyticMethodRequired returns True for that activity.
        If r.IsNull("Laboratory_Name") AndAlso Not r.IsNull("Activity_ID") Then
            If IsAnalyticMethodRequired(r("Activity_ID").ToString) Then
                Me.AddError(e.Row, e.Row.Table.Columns("Laboratory_Name"), EddErrors.RuleRequired)
            Else
                Me.RemoveError(e.Row, e.Row.Table.Columns("Laboratory_Name"), EddErrors.RuleRequired)
            End If
        Else
            Me.RemoveError(e.Row, e.Row.Table.Columns("Laboratory_Name"), EddErrors.RuleRequired)
        End If
    End Sub

    ''' <summary>
    ''' If Detection_Condition = 'not detected' then require 
    ''' </summary>
    ''' <param name="e">The <see cref="DataColumnChangeEventArgs">arguments</see> containing the event data.</param>
    ''' <remarks></remarks>
    Private Sub ERR14(ByVal e As System.Data.DataColumnChangeEventArgs)
        Dim r As DataRow = e.Row
        ' The condition is matched after lowercasing. For example, "Not Detected" matches, but
        ' "not-detected" does not.
        If r.IsNull("Lower_Reporting_Limit_Value") AndAlso r("Result_Detection_Condition").ToString.ToLower = "not detected" Then
            Me.AddError(e.Row, e.Row.Table.Columns("Lower_Reporting_Limit_Value"), EddErrors.RuleNotNull)
        Else
            Me.RemoveError(e.Row, e.Row.Table.Columns("Lower_Reporting_Limit_Value"), EddErrors.RuleNotNull)
        End If
    End Sub

    ''' <summary>
    ''' Result value unit is populated when results are present 
    ''' </summary>
    ''' <param name="e">The <see cref="DataColumnChangeEventArgs">arguments</see> containing the event data.</param>
    ''' <remarks></remarks>
    Private Sub ERR15(ByVal e As System.Data.DataColumnChangeEventArgs)
        Dim r As DataRow = e.Row
        ' The flag goes on the unit column when a unit is given without any result value.
        If r.IsNull("Result_Value") AndAlso Not r.IsNull("Result_Value_Unit") Then
            Me.AddError(e.Row, e.Row.Table.Columns("Result_Value_Unit"), EddErrors.RuleConditionallyUsed)
        Else
            Me.RemoveError(e.Row, e.Row.Table.Columns("Result_Value_Unit"), EddErrors.RuleConditionallyUsed)
        End If
    End Sub

    ''' <summary>
    ''' Detection_Limit_Type must be populated if any of Detection_Limit_Value of Detection_Limit_Unit populated 
    ''' </summary>
    ''' <param name="e">The <see cref="DataColumnChangeEventArgs">arguments</see> containing the event data.</param>
    ''' <remarks></remarks>
    Private Sub ERR16(ByVal e As System.Data.DataColumnChangeEventArgs)
        Dim r As DataRow = e.Row
        ' Either limit value being present satisfies the unit. Filling one of them clears the flag
        ' on both columns.
        If Not r.IsNull("Detection_Limit_Unit") AndAlso r.IsNull("Lower_Reporting_Limit_Value") AndAlso r.IsNull("Method_Detection_Limit_Value") Then
            Me.AddError(e.Row, e.Row.Table.Columns("Lower_Reporting_Limit_Value"), EddErrors.RuleDependantFieldMissing)
            Me.AddError(e.Row, e.Row.Table.Columns("Method_Detection_Limit_Value"), EddErrors.RuleDependantFieldMissing)
        Else
            Me.RemoveError(e.Row, e.Row.Table.Columns("Lower_Reporting_Limit_Value"), EddErrors.RuleDependantFieldMissing)
            Me.RemoveError(e.Row, e.Row.Table.Columns("Method_Detection_Limit_Value"), EddErrors.RuleDependantFieldMissing)
        End If
    End Sub

    ''' <summary>
    ''' If Biological_Intent is <Null> and Activity_Type in [ Field Msr/Obs, QC-Sample-Field Msr/Obs ]  then if values are entered then method_speciation is required 
    ''' </summary>
    ''' <param name="e">The <see cref="DataColumnChangeEventArgs">arguments</see> containing the event data.</param>
    ''' <remarks></remarks>
    Private Sub ERR17(ByVal e As System.Data.DataColumnChangeEventArgs)
        Dim r As DataRow = e.Row
        ' Biological_Intent is compared through ToString, so DBNull and an empty string both count
        ' as blank. Comment rows are never flagged.
        If r.IsNull("Lower_Reporting_Limit_Value") AndAlso r("Biological_Intent").ToString = String.Empty AndAlso Not r.IsNull("Activity_ID") AndAlso Not IsCommentRow(e.Row) Then
            ' Only activities loaded in this submission are searched; an Activity_ID known only to
            ' the database clears the error. The first match decides.
            Dim actrows() As DataRow = Activity.Select(String.Format("Activity_ID='{0}'", r("Activity_ID").ToString.Replace("'", "''")))

            If actrows.Length > 0 Then
                If Not actrows(0).IsNull("Activity_Type") Then
                    ' The Activity_Type of the parent activity is looked up by activity_code in
                    ' the activity type lookup. Its method_required flag, compared without regard
                    ' to case, decides whether a missing Lower_Reporting_Limit_Value is flagged.
                    Dim rows() As DataRow = dtActivityType.Select(String.Format("activity_code='{0}'", actrows(0)("Activity_Type").ToString.Replace("'", "''")))
                    If rows.Length > 0 Then
                        If rows(0)("method_required").ToString.ToUpper = "Y" Then
                            Me.AddError(e.Row, e.Row.Table.Columns("Lower_Reporting_Limit_Value"), EddErrors.RuleAnalyticMethodRequired)
                        Else
                            Me.RemoveError(e.Row, e.Row.Table.Columns("Lower_Reporting_Limit_Value"), EddErrors.RuleAnalyticMethodRequired)
                        End If
                    Else
                        Me.RemoveError(e.Row, e.Row.Table.Columns("Lower_Reporting_Limit_Value"), EddErrors.RuleAnalyticMethodRequired)
                    End If
                Else
                    Me.RemoveError(e.Row, e.Row.Table.Columns("Lower_Reporting_Limit_Value"), EddErrors.RuleAnalyticMethodRequired)
                End If
            Else
                Me.RemoveError(e.Row, e.Row.Table.Columns("Lower_Reporting_Limit_Value"), EddErrors.RuleAnalyticMethodRequired)
            End If
        Else
            Me.RemoveError(e.Row, e.Row.Table.Columns("Lower_Reporting_Limit_Value"), EddErrors.RuleAnalyticMethodRequired)
        End If
    End Sub

    ''' <summary>
    ''' If Activity_Comment not provided where Sample Collection Method = CHLPHL-CMP
    ''' </summary>
    ''' <param name="e">The <see cref="DataColumnChangeEventArgs">arguments</see> containing the event data.</param>
    ''' <remarks></remarks>
    Private Sub ERR18(ByVal e As System.Data.DataColumnChangeEventArgs)
        Dim r As DataRow = e.Row
        ' The method ID is matched without regard to case.
        If r.IsNull("Activity_Comment") AndAlso _
            Not r.IsNull("Sample_Collection_Method_ID") AndAlso r("Sample_Collection_Method_ID").ToString.ToUpper = "CHLPHL-CMP" Then
            Me.AddError(e.Row, e.Row.Table.Columns("Activity_Comment"), EddErrors.RuleActivityCommentRequired)
        Else
            Me.RemoveError(e.Row, e.Row.Table.Columns("Activity_Comment"), EddErrors.RuleActivityCommentRequired)
        End If

    End Sub

    ''' <summary>
    ''' Assemblage is required if Medium is 'BIOLOGICAL'.
    ''' </summary>
    ''' <param name="e">The <see cref="DataColumnChangeEventArgs">arguments</see> containing the event data.</param>
    ''' <remarks></remarks>
    Private Sub ERR19(ByVal e As System.Data.DataColumnChangeEventArgs)
        Dim r As DataRow = e.Row
        ' The medium is matched without regard to case, and a null medium never requires
        ' Assemblage.
        If r.IsNull("Assemblage") AndAlso r("Medium").ToString.ToLower = "biological" Then
            Me.AddError(e.Row, e.Row.Table.Columns("Assemblage"), EddErrors.RuleAssemblageRequired)
        Else
            Me.RemoveError(e.Row, e.Row.Table.Columns("Assemblage"), EddErrors.RuleAssemblageRequired)
        End If
    End Sub

    ''' <summary>
    ''' If Activity_Type <> QC-LAB and If Lookup.Sample_Meth_Required='Y' then <``Sample_Collection_Method_ID``> required
    ''' </summary>
    ''' <param name="e">The <see cref="DataColumnChangeEventArgs">arguments</see> containing the event data.</param>
    ''' <remarks></remarks>
    Private Sub ERR20(ByVal e As System.Data.DataColumnChangeEventArgs)
        Dim r As DataRow = e.Row
        If r.IsNull("Sample_Collection_Method_ID") AndAlso Not r.IsNull("Activity_Type") Then
            Dim rows() As DataRow = dtActivityType.Select(String.Format("activity_code='{0}'", r("Activity_Type").ToString.Replace("'", "''")))
            ' AndAlso keeps rows(0) from being read when the Activity_Type is not in the lookup.
            ' An unknown type clears the error.
            If rows.Length > 0 AndAlso rows(0)("sample_meth_required").ToString = "Y" Then
                Me.AddError(e.Row, e.Row.Table.Columns("Sample_Collection_Method_ID"), EddErrors.RuleSampleMethodRequired)
            Else
                Me.RemoveError(e.Row, e.Row.Table.Columns("Sample_Collection_Method_ID"), EddErrors.RuleSampleMethodRequired)
            End If
        Else
            Me.RemoveError(e.Row, e.Row.Table.Columns("Sample_Collection_Method_ID"), EddErrors.RuleSampleMethodRequired)
        End If
    End Sub

    ''' <summary>
    ''' Required if Characteristic_ID begins with 'PARTICLE'. 
    ''' </summary>
    ''' <param name="e">The <see cref="DataColumnChangeEventArgs">arguments</see> containing the event data.</param>
    ''' <remarks></remarks>
    Private Sub ERR21(ByVal e As System.Data.DataColumnChangeEventArgs)
        Dim r As DataRow = e.Row
        ' The match is on the prefix after upper-casing. For example, "Particle Size" and
        ' "PARTICLE_D50" both require a basis.
        If r.IsNull("Particle_Size_Basis") AndAlso Not r.IsNull("Characteristic_ID") AndAlso r("Characteristic_ID").ToString.ToUpper.StartsWith("PARTICLE") Then
            Me.AddError(e.Row, e.Row.Table.Columns("Particle_Size_Basis"), EddErrors.RuleParticleSizeBasisRequired)
        Else
            Me.RemoveError(e.Row, e.Row.Table.Columns("Particle_Size_Basis"), EddErrors.RuleParticleSizeBasisRequired)
        End If
    End Sub

    ''' <summary>
    ''' (Detected not quantified),Y,Required.  If Detection_Condition = '(Detected not quantified' then require Result.Measure.Value
    ''' </summary>
    ''' <param name="e">The <see cref="DataColumnChangeEventArgs">arguments</see> containing the event data.</param>
    ''' <remarks></remarks>
    Private Sub ERR22(ByVal e As System.Data.DataColumnChangeEventArgs)
        Dim r As DataRow = e.Row
        ' if detection condition is empty, then remove the error
        If r("Result_Detection_Condition").ToString = String.Empty Then
            Me.RemoveError(e.Row, e.Row.Table.Columns("Result_Value"), EddErrors.RuleDetectionConditionValue)
            Exit Sub
        End If

        ' declare a flag 
        Dim dcnq As Boolean = False

        Dim dcval As String = r("Result_Detection_Condition").ToString.ToLower

        ' test to see if the next line is true... if so, set the flag to true
        If dcval = "detected not quantified" Then
            dcnq = True
        End If

        ' A blank result value is required unless the condition is exactly "detected not
        ' quantified". For example, condition "Not Detected" with value 0.5 is flagged, and
        ' condition "Detected Not Quantified" with no value is flagged too.
        If r("Result_Value").ToString = String.Empty AndAlso dcnq = True Then
            Me.AddError(e.Row, e.Row.Table.Columns("Result_Value"), EddErrors.RuleDetectionConditionValue)
        ElseIf r("Result_Value").ToString <> String.Empty AndAlso dcnq = False Then
            Me.AddError(e.Row, e.Row.Table.Columns("Result_Value"), EddErrors.RuleDetectionConditionValue)
        Else
            Me.RemoveError(e.Row, e.Row.Table.Columns("Result_Value"), EddErrors.RuleDetectionConditionValue)

        End If
    End Sub

    ''' <summary>
    ''' Data_Logger_Line_ID is required if the Activity_ID belongs to an activity of type F-DL or QC-DL 
    ''' </summary>
    ''' <param name="e">The <see cref="DataColumnChangeEventArgs">arguments</see> containing the event data.</param>
    ''' <remarks></remarks>
    Private Sub ERR23(ByVal e As System.Data.DataColumnChangeEventArgs)
        Dim r As DataRow = e.Row
        If Not r.IsNull("Activity_ID") AndAlso r("Activity_ID").ToString.Length > 0 AndAlso r.IsNull("Data_Logger_Line_ID") Then
            ' Only activities loaded in this submission whose type is F-DL or QC-DL make
            ' Data_Logger_Line_ID required. Other types, or an activity that is not loaded, clear
            ' the error.
            Dim rows() As DataRow = Activity.Select(String.Format("Activity_ID='{0}' and (Activity_Type='F-DL' or Activity_Type='QC-DL')", r("Activity_ID").ToString.Replace("'", "''")))

            If rows.Length > 0 Then
                Me.AddError(e.Row, e.Row.Table.Columns("Data_Logger_Line_ID"), EddErrors.RulePrimaryKeyHasDuplicates)
            Else
                Me.RemoveError(e.Row, e.Row.Table.Columns("Data_Logger_Line_ID"), EddErrors.RulePrimaryKeyHasDuplicates)
            End If
        Else
            Me.RemoveError(e.Row, e.Row.Table.Columns("Data_Logger_Line_ID"), EddErrors.RulePrimaryKeyHasDuplicates)
        End If
    End Sub

    ''' <summary>
    ''' Result value unit is populated when results are present 
    ''' </summary>
    ''' <param name="e">The <see cref="DataColumnChangeEventArgs">arguments</see> containing the event data.</param>
    ''' <remarks></remarks>
    Private Sub ERR24(ByVal e As System.Data.DataColumnChangeEventArgs)
        ' get the row
        Dim r As DataRow = e.Row

        Dim numeric As Double

        ' TryParse uses the current culture. A numeric text value such as "12.5" needs a unit,
        ' while a non-numeric value such as "<1", or an empty one, never does.
        If Double.TryParse(r("Result_Value").ToString, numeric) Then
            ' is a number, so now check if there is a value for unit
            If r.IsNull("Result_Value_Unit") Then
                Me.AddError(e.Row, e.Row.Table.Columns("Result_Value_Unit"), EddErrors.RuleConditionallyRequired)
            Else
                Me.RemoveError(e.Row, e.Row.Table.Columns("Result_Value_Unit"), EddErrors.RuleConditionallyRequired)
            End If
        Else
            ' is not a number, so no unit is required
            Me.RemoveError(e.Row, e.Row.Table.Columns("Result_Value_Unit"), EddErrors.RuleConditionallyRequired)
        End If
    End Sub

    ''' <summary>
    ''' Medium must be 'Tissue' if any child Results have Biological_Intent = 'Tissue', and Biological_Intent must be 'Tissue' if the parent Activity has Medium = 'Tissue' (for the same Activity_ID) 
    ''' </summary>
    ''' <param name="e">The <see cref="DataColumnChangeEventArgs">arguments</see> containing the event data.</param>
    ''' <remarks></remarks>
    Private Sub ERR25(ByVal e As System.Data.DataColumnChangeEventArgs)
        Dim r As DataRow = e.Row

        ' Only the row being edited gets its flag updated here. Matching rows in the other table
        ' keep their current flag until they are validated themselves, so changing an Activity's
        ' Medium does not clear or set errors on its Results. Both the Result and Activity fields
        ' must refer to loaded tables before this runs. Rows from any other table are ignored.
        Select Case e.Row.Table.TableName.ToLower
            Case "activity"
                ' An Activity with no ID is never flagged. Its Medium is flagged only if a loaded
                ' Result with the same Activity_ID has Biological_Intent 'Tissue'.
                If Not r.IsNull("Activity_ID") AndAlso r("Activity_ID").ToString.Length > 0 Then
                    If r.IsNull("Medium") OrElse r("Medium").ToString.ToUpper <> "TISSUE" Then
                        If Result.Select(String.Format("Activity_ID='{0}' and Biological_Intent='Tissue'", r("Activity_ID").ToString.Replace("'", "''"))).Length > 0 Then
                            Me.AddError(e.Row, e.Row.Table.Columns("Medium"), EddErrors.RuleTissueMediumMismatch)
                        Else
                            Me.RemoveError(e.Row, e.Row.Table.Columns("Medium"), EddErrors.RuleTissueMediumMismatch)
                        End If
                    Else
                        Me.RemoveError(e.Row, e.Row.Table.Columns("Medium"), EddErrors.RuleTissueMediumMismatch)
                    End If
                Else
                    Me.RemoveError(e.Row, e.Row.Table.Columns("Medium"), EddErrors.RuleTissueMediumMismatch)
                End If
            Case "result"
                ' A Result is flagged when its intent is not TISSUE, in any case, while its loaded
                ' parent Activity has Medium 'Tissue'.
                If Not r.IsNull("Activity_ID") AndAlso r("Activity_ID").ToString.Length > 0 Then
                    If r.IsNull("Biological_Intent") OrElse r("Biological_Intent").ToString.ToUpper <> "TISSUE" Then
                        If Activity.Select(String.Format("Activity_ID='{0}' and Medium='Tissue'", r("Activity_ID").ToString.Replace("'", "''"))).Length > 0 Then
                            Me.AddError(e.Row, e.Row.Table.Columns("Biological_Intent"), EddErrors.RuleTissueMediumMismatch)
                        Else
                            Me.RemoveError(e.Row, e.Row.Table.Columns("Biological_Intent"), EddErrors.RuleTissueMediumMismatch)
                        End If
                    Else
                        Me.RemoveError(e.Row, e.Row.Table.Columns("Biological_Intent"), EddErrors.RuleTissueMediumMismatch)
                    End If
                Else
                    Me.RemoveError(e.Row, e.Row.Table.Columns("Biological_Intent"), EddErrors.RuleTissueMediumMismatch)
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Biological_Tissue_Anatomy_Name is required if Biological_Intent = 'TISSUE' or the related Activity has Medium = 'Tissue' 
    ''' </summary>
    ''' <param name="e">The <see cref="DataColumnChangeEventArgs">arguments</see> containing the event data.</param>
    ''' <remarks></remarks>
    Private Sub ERR26(ByVal e As System.Data.DataColumnChangeEventArgs)
        Dim r As DataRow = e.Row
        If r.IsNull("Biological_Tissue_Anatomy_Name") Then
            ' An intent of TISSUE, in any case, settles the matter without looking at the
            ' Activity. Otherwise the loaded parent Activity's Medium decides.
            If r("Biological_Intent").ToString.ToUpper = "TISSUE" Then
                Me.AddError(e.Row, e.Row.Table.Columns("Biological_Tissue_Anatomy_Name"), EddErrors.RuleTissueAnatomyRequired)
            ElseIf r("Activity_ID").ToString.Length > 0 Then
                If Activity.Select(String.Format("Activity_ID='{0}' and Medium='Tissue'", r("Activity_ID").ToString.Replace("'", "''"))).Length > 0 Then
                    Me.AddError(e.Row, e.Row.Table.Columns("Biological_Tissue_Anatomy_Name"), EddErrors.RuleTissueAnatomyRequired)
                Else
                    Me.RemoveError(e.Row, e.Row.Table.Columns("Biological_Tissue_Anatomy_Name"), EddErrors.RuleTissueAnatomyRequired)
                End If
            Else
                Me.RemoveError(e.Row, e.Row.Table.Columns("Biological_Tissue_Anatomy_Name"), EddErrors.RuleTissueAnatomyRequired)
            End If
        Else
            Me.RemoveError(e.Row, e.Row.Table.Columns("Biological_Tissue_Anatomy_Name"), EddErrors.RuleTissueAnatomyRequired)
        End If
    End Sub

    ''' <summary>
    ''' If Characteristic_ID 'PH' then Result_Value >= 6 and <= 9.5 
    ''' </summary>
    ''' <param name="e">The <see cref="DataColumnChangeEventArgs">arguments</see> containing the event data.</param>
    ''' <remarks></remarks>
    Private Sub ERR27(ByVal e As System.Data.DataColumnChangeEventArgs)
        Dim r As DataRow = e.Row
        Dim ph As Double
        ' The check only applies when Characteristic_ID is "PH" in any case and the value parses
        ' as a number. Text values clear the error instead of being flagged.
        If Not r.IsNull("Characteristic_ID") AndAlso Not r.IsNull("Result_Value") AndAlso r("Characteristic_ID").ToString.ToUpper = "PH" AndAlso Double.TryParse(r("Result_Value").ToString, ph) Then
            ' The bounds are inclusive. For example, 6 and 9.5 pass, while 5.99 and 9.51 are
            ' flagged.
            If ph > 9.5 OrElse ph < 6 Then
                Me.AddError(e.Row, e.Row.Table.Columns("Result_Value"), EddErrors.RuleOutOfRange)
            Else
                Me.RemoveError(e.Row, e.Row.Table.Columns("Result_Value"), EddErrors.RuleOutOfRange)
            End If
        Else
            Me.RemoveError(e.Row, e.Row.Table.Columns("Result_Value"), EddErrors.RuleOutOfRange)
        End If
    End Sub

    ''' <summary>
    ''' Sample_Collection_Equipment_Name required if Sample Collection Method present 
    ''' </summary>
    ''' <param name="e">The <see cref="DataColumnChangeEventArgs">arguments</see> containing the event data.</param>
    ''' <remarks></remarks>
    Private Sub ERR28(ByVal e As System.Data.DataColumnChangeEventArgs)
        Dim r As DataRow = e.Row
        ' Any non-null method ID, whatever its value, makes the equipment name required.
        If r.IsNull("Sample_Collection_Equipment_Name") AndAlso Not r.IsNull("Sample_Collection_Method_ID") Then
            Me.AddError(e.Row, e.Row.Table.Columns("Sample_Collection_Equipment_Name"), EddErrors.RuleConditionallyRequired)
        Else
            Me.RemoveError(e.Row, e.Row.Table.Columns("Sample_Collection_Equipment_Name"), EddErrors.RuleConditionallyRequired)
        End If
    End Sub
#End Region

End Class
