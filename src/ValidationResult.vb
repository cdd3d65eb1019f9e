''' <summary>
''' Outcome of one rule checked against one item at a row and column.
''' </summary>
Public Class ValidationResult
    Public Property Row As String
    Public Property Col As String
    Public Property ItemName As String
    Public Property RuleName As String
    Public Property Valid As Boolean
    Public Property ErrorMessage As String
End Class
