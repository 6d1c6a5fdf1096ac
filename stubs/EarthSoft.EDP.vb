' Stand-in for the host's plug-in library EarthSoft.EDP (not to be had): the custom handler base,
' the error codes and the cell error text, the format's column type and the library's result checks.
Imports System.Text.RegularExpressions

Namespace EarthSoft.EDP

    ''' <summary>
    ''' The error codes. The Rule and Error_ names that the format gives text for are aliases of
    ''' its ERR codes; the others are codes of their own.
    ''' </summary>
    Public Enum EddErrors
        ERR01 = 1
        ERR02
        ERR03
        ERR04
        ERR05
        ERR06
        ERR07
        ERR08
        ERR09
        ERR10
        ERR11
        ERR12
        ERR13
        ERR14
        ERR15
        ERR16
        ERR17
        ERR18
        ERR19
        ERR20
        ERR21
        ERR22
        ERR23
        ERR24
        ERR25
        ERR26
        Error_9 = ERR09
        Error_10 = ERR10
        Error_11 = ERR11
        Error_12 = ERR12
        Error_15 = ERR15
        Error_16 = ERR16
        Error_17 = ERR17
        Error_18 = ERR18
        RuleAssemblageRequired = ERR01
        RuleConditionalInvalid = ERR02
        RuleSampleMethodRequired = ERR03
        RuleMultipleColumns = ERR04
        RuleDependantFieldMissing = ERR05
        RuleMapScaleRequired = ERR06
        RuleDetectionConditionValue = ERR07
        RuleRequired = ERR08
        RuleConditionallyUsed = ERR14
        RuleNotNull = ERR19
        RuleActivityCommentRequired = ERR20
        RuleParticleSizeBasisRequired = ERR21
        RuleAnalyticMethodRequired = ERR22
        RulePrimaryKeyHasDuplicates = ERR23
        RuleTissueMediumMismatch = ERR24
        RuleTissueAnatomyRequired = ERR25
        RuleOutOfRange = ERR26
        Error_65 = 65
        Error_66 = 66
        Error_69 = 69
        RuleConditionallyRequired = 100
        RuleForeignLookup = 101
    End Enum

    ''' <summary>
    ''' The status of each code, and the codes read from a cell's error text. Each entry of that
    ''' text is one line: "[code] Error: text" or "[code] Warning: text".
    ''' </summary>
    Public Class EddError
        Public Enum ErrorStatus
            [Error]
            Warning
        End Enum

        Private ReadOnly statuses As New Dictionary(Of EddErrors, ErrorStatus)
        Private ReadOnly parsed As New List(Of EddErrors)

        Public Sub SetStatus(ByVal code As EddErrors, ByVal status As ErrorStatus)
            statuses(code) = status
        End Sub

        Friend Function IsWarning(ByVal code As EddErrors) As Boolean
            Return statuses.ContainsKey(code) AndAlso statuses(code) = ErrorStatus.Warning
        End Function

        Public Sub Parse(ByVal text As String)
            parsed.Clear()
            For Each m As Match In Regex.Matches(text, "^\[(\w+)\]", RegexOptions.Multiline)
                parsed.Add(CodeOf(m.Groups(1).Value))
            Next
        End Sub

        Public Function Check(ByVal code As EddErrors) As Boolean
            Return parsed.Contains(code)
        End Function

        ''' <summary>Whether the last parsed text holds a code that is not a warning.</summary>
        Friend Function HasErrors() As Boolean
            Return parsed.Exists(Function(code) Not IsWarning(code))
        End Function

        Friend Shared Function CodeName(ByVal code As EddErrors) As String
            If code >= EddErrors.ERR01 AndAlso code <= EddErrors.ERR26 Then Return "ERR" & CInt(code).ToString("00")
            Return [Enum].GetName(GetType(EddErrors), code)
        End Function

        Friend Shared Function CodeOf(ByVal name As String) As EddErrors
            Return CType([Enum].Parse(GetType(EddErrors), name), EddErrors)
        End Function
    End Class

    ''' <summary>A text column of the format, with its list of allowed values where it has one.</summary>
    Public Class EddColumn
        Inherits DataColumn

        Public Property Lookup As DataView

        Public Sub New(ByVal name As String)
            MyBase.New(name, GetType(String))
        End Sub
    End Class

    ''' <summary>The base of a format's handler: the host calls its overrides.</summary>
    Public Class EddCustomHandler
        Protected _Err As EddError
        Friend FormatDefinition As EddFormatDefinition

        Public Overridable Sub AddDataHandlers(ByRef efd As EddFormatDefinition)
            FormatDefinition = efd
        End Sub

        Public Overridable Property Err As EddError
            Get
                Return _Err
            End Get
            Set(ByVal value As EddError)
                _Err = value
            End Set
        End Property

        Public Overridable Function ErrorMessage(ByVal err As EddErrors) As String
            Select Case err
                Case EddErrors.RuleConditionallyRequired
                    Return "A value is required here because of another value in the row."
                Case EddErrors.RuleForeignLookup
                    Return "The value is not found in the table it refers to."
                Case EddErrors.Error_65
                    Return "The value does not refer to an existing record."
                Case EddErrors.Error_66
                    Return "A value is required here."
                Case Else
                    Return String.Format("Error {0}.", EddError.CodeName(err))
            End Select
        End Function

        Public Overridable ReadOnly Property edpSubmit_Url As String
            Get
                Return String.Empty
            End Get
        End Property

        Public ReadOnly Property edpSubmit As EarthSoft.enterprise.earthsoft.com.edpSubmit
            Get
                Return New EarthSoft.enterprise.earthsoft.com.edpSubmit With {.Url = edpSubmit_Url}
            End Get
        End Property

        Public Overridable Sub Grid_AfterCellUpdate(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)
        End Sub

        Public Overridable Sub Grid_ClickCellButton(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)
        End Sub

        Public Overridable Function RemapCode(ByVal sourceColumn As String, ByVal eddRow As DataRow, ByVal targetColumn As String, ByVal targetRow As DataRow) As String
            Return String.Empty
        End Function

        ''' <summary>
        ''' Looks the value up in the package's rt_remap table under the remap code and the target
        ''' column; a value with no entry comes back unchanged.
        ''' </summary>
        Public Function Remap(ByVal value As Object, ByVal sourceColumn As String, ByVal eddRow As DataRow, ByVal targetColumn As String, ByVal targetRow As DataRow) As Object
            Dim remaps As DataTable = FormatDefinition.package.Tables("rt_remap")
            If remaps Is Nothing Then Return value
            Dim view As New DataView(remaps)
            view.RowFilter = String.Format("remap_code = '{0}' and column_name = '{1}' and external_value = '{2}'",
                RemapCode(sourceColumn, eddRow, targetColumn, targetRow).Replace("'", "''"), targetColumn.Replace("'", "''"), value.ToString.Replace("'", "''"))
            If view.Count = 0 Then Return value
            Return view(0)("internal_value")
        End Function

        ''' <summary>Adds the code's entry to the cell's error text, keeping its other codes.</summary>
        Public Sub AddError(ByVal row As DataRow, ByVal column As DataColumn, ByVal code As EddErrors)
            Dim entries As List(Of String) = OtherEntries(row, column, code)
            entries.Add(String.Format("[{0}] {1}: {2}", EddError.CodeName(code), If(Err.IsWarning(code), "Warning", "Error"), ErrorMessage(code)))
            row.SetColumnError(column, String.Join(vbLf, entries))
        End Sub

        ''' <summary>Removes the code's entry from the cell's error text, keeping its other codes.</summary>
        Public Sub RemoveError(ByVal row As DataRow, ByVal column As DataColumn, ByVal code As EddErrors)
            row.SetColumnError(column, String.Join(vbLf, OtherEntries(row, column, code)))
        End Sub

        Private Shared Function OtherEntries(ByVal row As DataRow, ByVal column As DataColumn, ByVal code As EddErrors) As List(Of String)
            Dim prefix As String = "[" & EddError.CodeName(code) & "]"
            Return row.GetColumnError(column).Split({vbLf}, StringSplitOptions.RemoveEmptyEntries).Where(Function(entry) Not entry.StartsWith(prefix)).ToList()
        End Function
    End Class

    Namespace Checks

        ''' <summary>The library's checks of a Result row.</summary>
        Public Class Result
            Private ReadOnly handler As EddCustomHandler

            Public Sub New(ByVal handler As EddCustomHandler)
                Me.handler = handler
            End Sub

            ''' <summary>
            ''' Every code in Result_Qualifier, separated by commas, semicolons or spaces, must be in
            ''' the package's rt_qualifier table.
            ''' </summary>
            Public Sub VerifyQualifiers(ByVal e As DataColumnChangeEventArgs)
                Dim qualifiers As DataTable = handler.FormatDefinition.package.Tables("rt_qualifier")
                Dim unknown As Boolean = e.Row("Result_Qualifier").ToString.Split({","c, ";"c, " "c}, StringSplitOptions.RemoveEmptyEntries).Any(
                    Function(code) qualifiers.Select(String.Format("qualifier = '{0}'", code.Replace("'", "''"))).Length = 0)
                If unknown Then
                    handler.AddError(e.Row, e.Column, EddErrors.RuleForeignLookup)
                Else
                    handler.RemoveError(e.Row, e.Column, EddErrors.RuleForeignLookup)
                End If
            End Sub
        End Class

    End Namespace

End Namespace
