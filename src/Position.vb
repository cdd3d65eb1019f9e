''' <summary>
''' Cell joins Column then Row, so "B" and "12" give "B12".
''' </summary>
Public Class Position
    Public Property Column As String
    Public Property Row As String

    ReadOnly Property Cell As String
        Get
            Return Column + Row
        End Get
    End Property
End Class
