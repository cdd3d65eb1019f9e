''' <summary>
''' Named item with column text, column number and rule strings.
''' </summary>
Public Class StructureItem
    Public Property Name As String
    Public Property Column As String
    Public Property ColumnNumber As Integer
    Public Property ValidationRules As List(Of String) = New List(Of String)
End Class
