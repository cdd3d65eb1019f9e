''' <summary>
''' Holds a template as plain data: header items with positions and rule names, a row range and
''' column items marking a table area, document details, and a validation-rule document. Every child
''' object and list here is created with New, so a fresh Template can be filled in directly; only
''' the strings and dates start unset.
''' </summary>
Public Class Template
    Public Property Header() As New TemplateHeader
    Public Property [Structure]() As New TemplateStructure
    Public Property Information() As New DocumentInformation
    Public Property ValidationRule() As New ValidationRuleDocument
End Class

Public Class TemplateHeader
    Public Property Items() As New List(Of Header)
End Class

Public Class Header
    Public Property ItemName As String
    Public Property Position() As New Position
    Public Property ValidationRules() As New List(Of String)
End Class

Public Class DocumentInformation
    Public Property Name() As String
    Public Property Version() As Short
    Public Property EffectiveDate() As Date
    ''' <summary>
    ''' Unlike EffectiveDate, this may be Nothing.
    ''' </summary>
    Public Property EndDate() As Date?
End Class

Public Class TemplateStructure
    Public Property RowStart() As String
    Public Property RowEnd() As String
    Public Property Items() As New List(Of StructureItem)
    ''' <summary>
    ''' Items must hold at least one entry. On an empty list item is Nothing, and each of these
    ''' column getters throws. When entries share a ColumnNumber, the one listed first wins.
    ''' </summary>
    Public ReadOnly Property StartColumn() As String
        Get
            ' Each getter sorts Items again on every read; for entries with ColumnNumber 3, 1 and
            ' 7, the start getters report the entry numbered 1 and the end getters the one
            ' numbered 7.
            Dim item As StructureItem = Items.OrderBy(Function(x) x.ColumnNumber).FirstOrDefault()
            Return item.Column
        End Get
    End Property
    Public ReadOnly Property EndColumn() As String
        Get
            Dim item As StructureItem = Items.OrderByDescending(Function(x) x.ColumnNumber).FirstOrDefault()
            Return item.Column
        End Get
    End Property
    Public ReadOnly Property StartColumnNumber() As Integer
        Get
            Dim item As StructureItem = Items.OrderBy(Function(x) x.ColumnNumber).FirstOrDefault()
            Return item.ColumnNumber
        End Get
    End Property
    Public ReadOnly Property EndColumnNumber() As Integer
        Get
            Dim item As StructureItem = Items.OrderByDescending(Function(x) x.ColumnNumber).FirstOrDefault()
            Return item.ColumnNumber
        End Get
    End Property
    Public Property CellValidation() As New List(Of CellValidation)
End Class
