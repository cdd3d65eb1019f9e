''' <summary>
''' Holds document information and a rule list. Both start as new instances, so callers can add
''' rules straight away.
''' </summary>
Public Class ValidationRuleDocument
    Public Property Information As DocumentInformation = New DocumentInformation()
    Public Property Rules As List(Of ValidationRule) = New List(Of ValidationRule)
End Class

''' <summary>
''' All limits, including value and length bounds, precision and scale, are strings that consumers
''' must parse. ValueList holds the allowed entries.
''' </summary>
Public Class ValidationRule
    Public Property Name As String
    Public Property DataType As String
    Public Property ValidateAttribute As String
    Public Property RegularExpression As String
    Public Property RuleErrorMessage As String
    Public Property MinValue As String
    Public Property MaxValue As String
    Public Property MinLength As String
    Public Property MaxLength As String
    Public Property Precision As String
    Public Property Scale As String
    Public Property ValueList As List(Of PossibleValue) = New List(Of PossibleValue)
    Public Property EndOfMonth As Boolean

End Class

''' <summary>
''' One allowed entry: an Id paired with a Name.
''' </summary>
Public Class PossibleValue
    Public Property Id As String
    Public Property Name As String
End Class
