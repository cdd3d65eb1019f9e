''' <summary>
''' Describes validation for one named cell by row and column: a list of rule strings plus formula
''' rules, both starting as empty lists.
''' </summary>
Public Class CellValidation
    Public Property Name As String
    Public Property Row As String
    Public Property Column As String
    Public Property ValidationRules As List(Of String) = New List(Of String)
    Public Property FormularValidateRules As List(Of FormulaRule) = New List(Of FormulaRule)

End Class

''' <summary>
''' One formula check, holding its formula, decimal rounding setting and error message, all as
''' strings.
''' </summary>
Public Class FormulaRule
    Public Property DecimalRound As String
    Public Property Formula As String
    Public Property RuleErrorMessage As String
End Class
