' Checks the rows of a data deliverable as their column values change. Each ERR routine re-tests
' one cross-field rule on the changed row and ends by either adding or removing one error code on
' one target column through the base handler's AddError and RemoveError, so a rule clears its own
' error once the condition stops holding. Reference checks read sibling tables (Project, Stations,
' Activity, BiologicalHabitatIndex) or lookup tables, and IsCommentRow excludes rows whose first
' column begins with a comment indicator. PopulateChemicalName and PopulateCasRn fill
' Characteristic_Name and Characteristic_ID from each other, guarded by the shared skipPopulate
' flag. Grid_AfterCellUpdate sends a grid edit to a per-table refresh routine chosen by the edited
' row's table name.
Imports EarthSoft.EDP
Imports System.Text.RegularExpressions

Partial Public Class QUAREVELHandler
    Inherits EddCustomHandler

#Region " Macro rules -- ERR37 thru ERR56 "

    ''' <summary>
    ''' Error_66 is placed on whichever column is the empty half of the pair, never on the filled
    ''' one. For example, a time with no zone flags only Analysis_Start_Time_Zone, while both empty
    ''' or both filled clears both columns.
    ''' </summary>
    Private Sub ERR37(ByVal e As System.Data.DataColumnChangeEventArgs)
        Dim row As DataRow = e.Row
        'ERR37
        'Analysis_Start_Time must be present when Analysis_Start_Time_Zone is formatted.	
        '*	Analysis_Start_Time must be present	
        '*	Analysis_Start_Time_Zone must be present if Analysis_Start_Time is	
        'populated

        'Check for null values
        If row.IsNull("Analysis_Start_Time") AndAlso Not row.IsNull("Analysis_Start_Time_Zone") Then
            'Error Analysis start time not present
            MyBase.AddError(e.Row, e.Row.Table.Columns("Analysis_Start_Time"), EddErrors.Error_66)
        Else
            ' The Else branches clear the error whenever the condition is false, so an edit to
            ' either column removes a stale error left by an earlier edit.
            MyBase.RemoveError(e.Row, e.Row.Table.Columns("Analysis_Start_Time"), EddErrors.Error_66)
        End If

        If row.IsNull("Analysis_Start_Time_Zone") AndAlso Not row.IsNull("Analysis_Start_Time") Then
            'Error Analysis start time zone not present
            MyBase.AddError(e.Row, e.Row.Table.Columns("Analysis_Start_Time_Zone"), EddErrors.Error_66)
        Else
            MyBase.RemoveError(e.Row, e.Row.Table.Columns("Analysis_Start_Time_Zone"), EddErrors.Error_66)
        End If
        row = Nothing
    End Sub

    ''' <summary>
    ''' Checks that File_Type_ID names an existing, non-comment row in the table selected by
    ''' File_Type, and sets Error_65 on File_Type_ID when it does not.
    ''' </summary>
    Private Sub ERR42(ByVal e As System.Data.DataColumnChangeEventArgs)
        Dim row As DataRow = e.Row

        If row.IsNull("File_Type") = False AndAlso row.IsNull("File_Type_ID") = False Then
            Dim fileTypeID As String = row("File_Type_ID").ToString
            Dim relatedRows As DataRow() = Nothing

            ' File_Type is matched in lower case, so "Station_ID" selects Stations. Any other
            ' value leaves relatedRows as Nothing, which reaches the AddError branch below, so an
            ' unknown type is flagged like an unmatched ID.
            Select Case row("File_Type").ToString.ToLower
                Case "project_id"
                    ' Single quotes are doubled so that an ID containing an apostrophe still forms
                    ' a valid Select filter literal.
                    relatedRows = Project.Select(String.Format("Project_ID='{0}'", fileTypeID.Replace("'", "''")))
                Case "station_id"
                    relatedRows = Stations.Select(String.Format("Station_ID='{0}'", fileTypeID.Replace("'", "''")))
                Case "activity_id"
                    relatedRows = Activity.Select(String.Format("Activity_ID='{0}'", fileTypeID.Replace("'", "''")))
            End Select


            'if there is a matched foreign key, then check that it is not a comment row
            If Not relatedRows Is Nothing AndAlso relatedRows.Length > 0 Then
                ' A match counts only when at least one matched row is not a comment row. If the
                ' only Project row with that ID is a comment, the ID is still treated as missing.
                Dim hasMatchedValidRows As Boolean = False
                For Each relatedRow As DataRow In relatedRows
                    If IsCommentRow(relatedRow) = False Then
                        hasMatchedValidRows = True
                        Exit For
                    End If
                Next

                If hasMatchedValidRows = True Then
                    MyBase.RemoveError(e.Row, e.Row.Table.Columns("File_Type_ID"), EddErrors.Error_65)
                Else
                    MyBase.AddError(e.Row, e.Row.Table.Columns("File_Type_ID"), EddErrors.Error_65)
                End If
            Else
                MyBase.AddError(e.Row, e.Row.Table.Columns("File_Type_ID"), EddErrors.Error_65)
            End If
        Else
            ' When File_Type or File_Type_ID is null, no reference check is made and any earlier
            ' Error_65 is cleared.
            MyBase.RemoveError(e.Row, e.Row.Table.Columns("File_Type_ID"), EddErrors.Error_65)
        End If
        row = Nothing
    End Sub

    Private Sub ERR45(ByVal e As System.Data.DataColumnChangeEventArgs)
        Dim row As DataRow = e.Row
        'ERR45
        'Biological_Intent is required when any Biological_Taxonomic_Name, Biological_Unidentified_Species_Name or Biological_Tissue_Anatomy_Name is populated
        If row.IsNull("Biological_Intent") Then
            ' OrElse stops at the first populated name column, because one populated column is
            ' enough to require Biological_Intent.
            If Not row.IsNull("Biological_Taxonomic_Name") OrElse _
            Not row.IsNull("Biological_Unidentified_Species_Name") OrElse _
            Not row.IsNull("Biological_Tissue_Anatomy_Name") Then
                'Error The Biological_Intent field is required when any Biological_Taxonomic_Name, Biological_Unidentified_Species_Name or Biological_TissueAnatomy_Name is populated
                MyBase.AddError(e.Row, e.Row.Table.Columns("Biological_Intent"), EddErrors.Error_10)
            Else
                MyBase.RemoveError(e.Row, e.Row.Table.Columns("Biological_Intent"), EddErrors.Error_10)
            End If
        Else
            MyBase.RemoveError(e.Row, e.Row.Table.Columns("Biological_Intent"), EddErrors.Error_10)
        End If
        row = Nothing
    End Sub


    ''' <summary>
    ''' A null Biological_Intent gives an empty string through ToString, so it falls to the removal
    ''' branch. "frequency class" in any case matches, but surrounding spaces are not trimmed.
    ''' </summary>
    Private Sub ERR46(ByVal e As System.Data.DataColumnChangeEventArgs)
        Dim row As DataRow = e.Row
        'ERR46
        'Characteristic_name must be Count when Biological_Intent is Frequency Class
        If row("Biological_Intent").ToString.ToUpper = "FREQUENCY CLASS" Then
            If row("Characteristic_Name").ToString.ToUpper <> "COUNT" Then
                MyBase.AddError(e.Row, e.Row.Table.Columns("Characteristic_Name"), EddErrors.Error_11)
            Else
                MyBase.RemoveError(e.Row, e.Row.Table.Columns("Characteristic_Name"), EddErrors.Error_11)
            End If
        Else
            MyBase.RemoveError(e.Row, e.Row.Table.Columns("Characteristic_Name"), EddErrors.Error_11)
        End If
        row = Nothing
    End Sub

    ''' <summary>
    ''' When Biological_Intent is "POPULATION CENSUS" in any case, Characteristic_Name must be COUNT
    ''' or TOTAL SAMPLE WEIGHT. Any other value, including empty, sets Error_12 on
    ''' Characteristic_Name.
    ''' </summary>
    Private Sub ERR47(ByVal e As System.Data.DataColumnChangeEventArgs)
        Dim row As DataRow = e.Row

        If row("Biological_Intent").ToString.ToUpper = "POPULATION CENSUS" Then
            ' And evaluates both comparisons. "Count" passes because its first comparison is
            ' already false, and "Total Sample Weight" passes through the second.
            If row("Characteristic_Name").ToString.ToUpper <> "COUNT" And row("Characteristic_Name").ToString.ToUpper <> "TOTAL SAMPLE WEIGHT" Then
                MyBase.AddError(e.Row, e.Row.Table.Columns("Characteristic_Name"), EddErrors.Error_12)
            Else
                MyBase.RemoveError(e.Row, e.Row.Table.Columns("Characteristic_Name"), EddErrors.Error_12)

            End If
        Else
            MyBase.RemoveError(e.Row, e.Row.Table.Columns("Characteristic_Name"), EddErrors.Error_12)
        End If

        row = Nothing
    End Sub

    ''' <summary>
    ''' Error_15 is placed on the missing depth only. For example, an upper depth of 2 with no lower
    ''' depth flags Activity_Lower_Depth alone.
    ''' </summary>
    Private Sub ERR50(ByVal e As System.Data.DataColumnChangeEventArgs)
        Dim row As DataRow = e.Row
        'ERR50
        'Activity_Upper_Depth val Activity_Lower_Depth
        'Both Activity_Upper_Depth and Activity_Lower_Depth must be populated if either is populated
        If row.IsNull("Activity_Upper_Depth") AndAlso Not row.IsNull("Activity_Lower_Depth") Then
            'Error Upper depth is missing error

            MyBase.AddError(e.Row, e.Row.Table.Columns("Activity_Upper_Depth"), EddErrors.Error_15)
        Else
            MyBase.RemoveError(e.Row, e.Row.Table.Columns("Activity_Upper_Depth"), EddErrors.Error_15)
        End If

        If row.IsNull("Activity_Lower_Depth") AndAlso Not row.IsNull("Activity_Upper_Depth") Then
            'Error Lower depth is missing error

            MyBase.AddError(e.Row, e.Row.Table.Columns("Activity_Lower_Depth"), EddErrors.Error_15)
        Else
            MyBase.RemoveError(e.Row, e.Row.Table.Columns("Activity_Lower_Depth"), EddErrors.Error_15)
        End If
        row = Nothing
    End Sub


    ''' <summary>
    ''' Under S-IVP each depth column is tested on its own, so a row missing both depths gets
    ''' Error_16 on both columns.
    ''' </summary>
    Private Sub ERR51(ByVal e As System.Data.DataColumnChangeEventArgs)
        Dim row As DataRow = e.Row
        'ERR51
        'Activity_Upper_Depth adn Activity_Lower_Depth are required when Activity_Type=S-IVP
        If row("Activity_Type").ToString.ToUpper = "S-IVP" Then
            If row.IsNull("Activity_Upper_Depth") Then
                'Error Upper depth is missing error

                MyBase.AddError(e.Row, e.Row.Table.Columns("Activity_Upper_Depth"), EddErrors.Error_16)
            Else
                MyBase.RemoveError(e.Row, e.Row.Table.Columns("Activity_Upper_Depth"), EddErrors.Error_16)
            End If

            If row.IsNull("Activity_Lower_Depth") Then
                'Error Lower depth is missing error

                MyBase.AddError(e.Row, e.Row.Table.Columns("Activity_Lower_Depth"), EddErrors.Error_16)
            Else
                MyBase.RemoveError(e.Row, e.Row.Table.Columns("Activity_Lower_Depth"), EddErrors.Error_16)
            End If
        Else
            ' For any other activity type both Error_16 marks are cleared, so changing the type
            ' away from S-IVP removes them even while the depths stay empty.
            MyBase.RemoveError(e.Row, e.Row.Table.Columns("Activity_Upper_Depth"), EddErrors.Error_16)
            MyBase.RemoveError(e.Row, e.Row.Table.Columns("Activity_Lower_Depth"), EddErrors.Error_16)
        End If
        row = Nothing
    End Sub

    ''' <summary>
    ''' Index_ID must equal, ignoring case, the Index_ID of some non-comment row in
    ''' BiologicalHabitatIndex. Otherwise Error_65 is set on Index_ID.
    ''' </summary>
    Private Sub ERR52(ByVal e As System.Data.DataColumnChangeEventArgs)
        Dim row As DataRow = e.Row
        'ERR52
        'Invalid Index_id
        If Not row.IsNull("Index_ID") AndAlso BiologicalHabitatIndex.Rows.Count > 0 Then
            Dim isNotExisted As Boolean = True
            For Each existingRow As DataRow In BiologicalHabitatIndex.Rows
                ' Both sides are upper-cased, so "idx1" matches "IDX1". The scan is linear and
                ' stops at the first valid match.
                If existingRow("Index_ID").ToString.ToUpper = row("Index_ID").ToString.ToUpper AndAlso Not (IsCommentRow(existingRow)) Then
                    isNotExisted = False
                    Exit For
                End If
            Next

            If isNotExisted Then
                'the index id does not exist
                MyBase.AddError(e.Row, e.Row.Table.Columns("Index_ID"), EddErrors.Error_65)
            Else
                MyBase.RemoveError(e.Row, e.Row.Table.Columns("Index_ID"), EddErrors.Error_65)
            End If
        Else
            MyBase.RemoveError(e.Row, e.Row.Table.Columns("Index_ID"), EddErrors.Error_65)
        End If
        row = Nothing
    End Sub

    Private Sub ERR53(ByVal e As System.Data.DataColumnChangeEventArgs)
        Dim row As DataRow = e.Row

        ' The County column's current error text is handed to _Err.Parse before
        ' _Err.Check(EddErrors.Error_69) is tested below. When that check is true, the lookup is
        ' skipped and Error_17 is cleared.
        _Err.Parse(e.Row.GetColumnError(e.Row.Table.Columns("County")))

        If (Not row.IsNull("State")) AndAlso Not (row.IsNull("County")) AndAlso Not _Err.Check(EddErrors.Error_69) Then
            'check rt_county table for county and state code
            Dim dv As DataView = New DataView(DirectCast(_formatDefinition.package, DataSet).Tables("rt_county"))
            ' County and state must match in the same rt_county row, so a county code that is
            ' valid only under another state still fails.
            dv.RowFilter = String.Format("county_code = '{0}' and state_code = '{1}'", e.Row("County").ToString.Replace("'", "''"), e.Row("State").ToString.Replace("'", "''"))
            Dim dt As DataTable = dv.ToTable()
            If dt.Rows.Count <= 0 Then
                'Error County not existed error
                MyBase.AddError(e.Row, e.Row.Table.Columns("County"), EddErrors.Error_17)
            Else
                MyBase.RemoveError(e.Row, e.Row.Table.Columns("County"), EddErrors.Error_17)
            End If
        Else
            MyBase.RemoveError(e.Row, e.Row.Table.Columns("County"), EddErrors.Error_17)
        End If
        row = Nothing
    End Sub


    ''' <summary>
    ''' Result_Value is restricted only for choice-list characteristics. Its trimmed value must
    ''' appear as a result_code among the dtResultValue rows for that exact characteristic name, or
    ''' Error_18 is set.
    ''' </summary>
    Private Sub ERR54(ByVal e As System.Data.DataColumnChangeEventArgs)
        Dim row As DataRow = e.Row
        If row.IsNull("Result_Value") OrElse row.IsNull("Characteristic_Name") Then
            MyBase.RemoveError(e.Row, e.Row.Table.Columns("Result_Value"), EddErrors.Error_18)
        Else

            Dim Characteristic_Name As String = row("Characteristic_Name").ToString.Trim()
            ' The pattern needs at least one character before "choice list", optionally in
            ' parentheses, matched case-insensitively and unanchored. "Habitat (Choice List)"
            ' matches, while "Choice List" alone does not.
            If Regex.IsMatch(Characteristic_Name, ".+(?i)(\(?choice list\)?)") Then
                Dim dv As DataView = New DataView(dtResultValue)
                dv.RowFilter = String.Format("characteristic_name = '{0}'", Characteristic_Name.Replace("'", "''"))
                Dim dt As DataTable = dv.ToTable
                ' The lookup is filtered in two stages, first by characteristic_name through the
                ' view, then by result_code on the copied table. A code listed only under another
                ' characteristic does not count.
                If dt.Select(String.Format("result_code='{0}'", row("Result_Value").ToString.Trim.Replace("'", "''"))).Length <= 0 Then
                    MyBase.AddError(e.Row, e.Row.Table.Columns("Result_Value"), EddErrors.Error_18)
                Else
                    MyBase.RemoveError(e.Row, e.Row.Table.Columns("Result_Value"), EddErrors.Error_18)
                End If
            Else
                MyBase.RemoveError(e.Row, e.Row.Table.Columns("Result_Value"), EddErrors.Error_18)
            End If

        End If
        row = Nothing
    End Sub


    Private Sub ERR55(ByVal e As System.Data.DataColumnChangeEventArgs)
        Dim row As DataRow = e.Row
        'ERR55
        'Analytical Method ID is Required for this activity
        '*	Analytical_Method_ID must be present and valid when ACTIVITY_TYPE is a Laboratory Sample Analysis Activity
        '*	Analytical_Method_ID must be present and valid when ACTIVITY_TYPE is a Quality Control or Reference Sample of Standard Analysis Activity

        If (row("Analytical_Method_ID").ToString = String.Empty) OrElse (row("Analytical_Method_ID").ToString.ToUpper = "NA") Then
            ' Without an Activity_ID, or with an empty Activity table, no requirement can be
            ' found, so Error_9 is cleared.
            If Not row.IsNull("Activity_ID") AndAlso Activity.Rows.Count > 0 Then
                'Find if the activity type requires analytical method
                If IsAnalyticMethodRequired(row("Activity_ID").ToString) Then
                    MyBase.AddError(e.Row, e.Row.Table.Columns("Analytical_Method_ID"), EddErrors.Error_9)
                Else
                    MyBase.RemoveError(e.Row, e.Row.Table.Columns("Analytical_Method_ID"), EddErrors.Error_9)
                End If
            Else
                MyBase.RemoveError(e.Row, e.Row.Table.Columns("Analytical_Method_ID"), EddErrors.Error_9)
            End If
        Else
            MyBase.RemoveError(e.Row, e.Row.Table.Columns("Analytical_Method_ID"), EddErrors.Error_9)
        End If
        row = Nothing
    End Sub

    ''' <summary>
    ''' Station_ID gets Error_66 only when it is null and the first dtActivityType row for the row's
    ''' Activity_Type has location_required "Y". An unknown activity type clears the error.
    ''' </summary>
    Private Sub ERR56(ByVal e As System.Data.DataColumnChangeEventArgs)
        Dim row As DataRow = e.Row

        If row.IsNull("Station_ID") AndAlso Not row.IsNull("Activity_Type") Then
            Dim activityTypeRows As DataRow() = dtActivityType.Select(String.Format("activity_code='{0}'", row("Activity_Type").ToString.Replace("'", "''")))
            If activityTypeRows.Length > 0 Then
                If activityTypeRows(0)("location_required").ToString.ToUpper = "Y" Then
                    MyBase.AddError(e.Row, e.Row.Table.Columns("Station_ID"), EddErrors.Error_66)
                Else
                    MyBase.RemoveError(e.Row, e.Row.Table.Columns("Station_ID"), EddErrors.Error_66)
                End If
            Else
                MyBase.RemoveError(e.Row, e.Row.Table.Columns("Station_ID"), EddErrors.Error_66)
            End If

        Else
            MyBase.RemoveError(e.Row, e.Row.Table.Columns("Station_ID"), EddErrors.Error_66)
        End If
        row = Nothing
    End Sub


    ''' <summary>
    ''' Takes the first non-comment Activity row with this ID and looks up its Activity_Type in
    ''' dtActivityType. It returns True only when the first type row's method_required is "Y", and a
    ''' missing activity, missing type or other flag value all give False.
    ''' </summary>
    Private Function IsAnalyticMethodRequired(ByVal ActivityID As String) As Boolean
        Dim activities As DataRow()
        activities = Activity.Select(String.Format("Activity_ID='{0}'", ActivityID.Replace("'", "''")))
        Dim matchedActivity As DataRow = Nothing
        For Each activityRow As DataRow In activities
            If IsCommentRow(activityRow) = False Then
                matchedActivity = activityRow
                Exit For
            End If
        Next

        If Not matchedActivity Is Nothing Then
            Dim typeRows() As DataRow
            typeRows = dtActivityType.Select(String.Format("activity_code='{0}'", matchedActivity("Activity_Type").ToString.Replace("'", "''")))

            If typeRows.Length > 0 AndAlso typeRows(0)("method_required").ToString.ToUpper = "Y" Then
                Return True
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' A row is a comment row when the text of its first column starts with any configured
    ''' indicator. If "#" were an indicator, a row beginning "#note" would be skipped by every
    ''' lookup above.
    ''' </summary>
    Private Function IsCommentRow(ByVal row As DataRow) As Boolean
        For Each indicator As String In _formatDefinition.CommentIndicator
            If row.Item(0).ToString.StartsWith(indicator) Then
                Return True
            End If
        Next
        Return False
    End Function

    'Populate characteristic
    Private Sub PopulateChemicalName(ByVal e As System.Data.DataColumnChangeEventArgs)
        ' Copies chemical_name from the first rt_analyte row whose cas_rn equals Characteristic_ID
        ' into Characteristic_Name. Nothing is written when there is no match.
        Dim row As DataRow = e.Row
        If skipPopulate = False Then
            If Not row.IsNull("Characteristic_ID") Then
                Dim foundRows As DataRow()
                foundRows = DirectCast(_formatDefinition.package, DataSet).Tables("rt_analyte").Select(String.Format("cas_rn='{0}'", row("Characteristic_ID").ToString.Replace("'", "''")))
                If foundRows.Length > 0 Then
                    ' skipPopulate stays raised during the write, so either populate routine
                    ' entered while this write is in progress returns without writing back.
                    skipPopulate = True
                    row.Item("Characteristic_Name") = foundRows(0)("chemical_name")
                    skipPopulate = False
                End If
                row = Nothing
            End If
        End If
    End Sub

    'Populate CAS number
    Private Sub PopulateCasRn(ByVal e As System.Data.DataColumnChangeEventArgs)
        ' The reverse of PopulateChemicalName: sets Characteristic_ID to the cas_rn of the first
        ' rt_analyte row whose chemical_name equals Characteristic_Name.
        Dim row As DataRow = e.Row
        If skipPopulate = False Then
            If Not row.IsNull("Characteristic_Name") Then
                Dim foundRows As DataRow()
                foundRows = DirectCast(_formatDefinition.package, DataSet).Tables("rt_analyte").Select(String.Format("chemical_name='{0}'", row("Characteristic_Name").ToString.Replace("'", "''")))
                If foundRows.Length > 0 Then
                    ' The same skipPopulate guard as in PopulateChemicalName keeps the two
                    ' routines from writing into each other while this value is set.
                    skipPopulate = True
                    row.Item("Characteristic_ID") = foundRows(0)("cas_rn")
                    skipPopulate = False
                End If
                row = Nothing
            End If
        End If
    End Sub

#End Region

#Region "Helper functions"

    ''' <summary>
    ''' Late-bound overload for grid events. It reads e.Cell.Column.Key and is True only for the
    ''' three biological name columns.
    ''' </summary>
    Private Function IsBiologicalResult(ByVal e As Object) As Boolean
        Select Case e.Cell.Column.Key
            Case "Biological_Taxonomic_Name", "Biological_Unidentified_Species_Name", "Biological_Tissue_Anatomy_Name"
                Return True
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Same test for DataTable column-change events, using the changed column's name. Any other
    ''' column gives False.
    ''' </summary>
    Private Function IsBiologicalResult(ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean
        Select Case e.Column.ColumnName
            Case "Biological_Taxonomic_Name"
                Return True
            Case "Biological_Unidentified_Species_Name"
                Return True
            Case "Biological_Tissue_Anatomy_Name"
                Return True
            Case Else
                Return False
        End Select
    End Function

#End Region
#Region "AfterCellUpdate"

    Public Overrides Sub Grid_AfterCellUpdate(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)
        Try
            ' The edited grid row is expected to wrap a DataRowView, and its table name picks the
            ' refresh routine. Tables not listed below get no action.
            Dim TableName As String = DirectCast(e.cell.row.listObject, DataRowView).DataView.Table.TableName

            Select Case TableName
                Case "Project" : Project_Refresh(sender, e, edp)
                Case "BiologicalHabitatIndex" : BiologicalHabitatIndex_Refresh(sender, e, edp)
                Case "Stations" : Stations_Refresh(sender, e, edp)
                Case "Activity" : Activity_Refresh(sender, e, edp)
                Case "BiologicalHabitatMetric" : BiologicalHabitatMetric_Refresh(sender, e, edp)
                Case "Result" : Result_Refresh(sender, e, edp)
                Case "AttachedDocuments" : AttachedDocuments_Refresh(sender, e, edp)

            End Select

        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Only a change to Project_Plan_Approved_Indicator acts here. It passes the same row's
    ''' Project_Plan_Approval_Agency cell to edp.AfterCellUpdate, and edits to other Project columns
    ''' do nothing.
    ''' </summary>
    Private Sub Project_Refresh(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)
        ' Project_Plan_Approval_Agency
        If e.Cell.Column.Key = "Project_Plan_Approved_Indicator" Then
            edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Project_Plan_Approval_Agency"))
        End If
    End Sub
#End Region
End Class
