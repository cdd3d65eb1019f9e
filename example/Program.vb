Imports System.Globalization
Imports System.IO
Imports ExcelValidatorLibrary

''' <summary>
''' Plays the library's caller: SHEET.csv stands in for the worksheet (line N is row N, the first
''' cell is column A) and FORMULAS.csv for the workbook's formula evaluation (lines CELL,VALUE).
''' </summary>
Module Program
    ''' <summary>
    ''' Takes NAME, a dd/MM/yyyy period, a sheet file and an optional formulas file, then drives the
    ''' Validator in a fixed order: load the template, hand over the evaluated formula values, check
    ''' header cells, check each structure row, and check the listed cells lying outside the row
    ''' range.
    ''' </summary>
    Sub Main(ByVal args() As String)
        ' With too few arguments, the usage line is printed with one line per template document,
        ' showing its version and its effective and end dates, so the caller can see which NAME
        ' and period to pass.
        If args.Length < 3 Then
            Console.WriteLine("usage: dotnet run --project example -- NAME dd/MM/yyyy SHEET.csv [FORMULAS.csv]")
            For Each document As XElement In TemplateLoader.GetTemplate()
                Console.WriteLine(document.Attribute("NAME").Value & " VERSION " & document.Attribute("VERSION").Value & " EFFECTIVE_DATE " & document.Attribute("EFFECTIVE_DATE").Value & " END_DATE " & document.Attribute("END_DATE").Value)
            Next
            Environment.ExitCode = 1
            Return
        End If

        Try
            Dim period As DateTime
            ' The period must match dd/MM/yyyy exactly, so "31/01/2024" is read but "2024-01-31"
            ' or "1/1/2024" throws, and the outer Catch reports it.
            If Not DateTime.TryParseExact(args(1), "dd/MM/yyyy", CultureInfo.InvariantCulture, DateTimeStyles.None, period) Then
                Throw New FormatException("Period " & args(1) & " is not in dd/MM/yyyy")
            End If
            ' Lines are split on every comma with no quoting, so a value containing a comma spills
            ' into the next column; sheet(N - 1) holds row N.
            Dim sheet As List(Of String()) = File.ReadAllLines(args(2)).Select(Function(line) line.Split(","c)).ToList()
            Dim evaluated As New Hashtable
            ' Without a fourth argument the table stays empty; lines not splitting into exactly
            ' two parts are skipped, parts are trimmed (" F8 , 300.5 " gives F8 = 300.5), and a
            ' repeated cell keeps its last value.
            If args.Length > 3 Then
                For Each line As String In File.ReadAllLines(args(3))
                    Dim parts() As String = line.Split(","c)
                    If parts.Length = 2 Then
                        evaluated(parts(0).Trim()) = parts(1).Trim()
                    End If
                Next
            End If

            Dim v As New Validator
            ' The Finally writes the trace to standard error even when loading throws, and the
            ' exception then reaches the outer Catch.
            Try
                v.LoadValidationTemplate(args(0), period, ConfigLoader.GetConfigurationValue("TEMPLATE_FILE", "TEMPLATE.XML"))
            Finally
                Console.Error.Write(v.TraceLog)
            End Try
            ' The evaluated values are handed over before any validation, because the tests show
            ' formula rules comparing cells against them.
            v.InitialFormulaEvaluateValue(evaluated)
            Dim t As Template = v.Template
            Console.WriteLine("Template " & t.Information.Name & " VERSION " & t.Information.Version & ", rules VERSION " & t.ValidationRule.Information.Version)

            For Each h As Header In t.Header.Items
                ' Header positions hold the row as text and the column as letters, so both are
                ' converted to the 1-based numbers that GetCell takes.
                v.ValidateHeader(h.Position.Row, h.Position.Column, GetCell(sheet, CInt(h.Position.Row), v.GetExcelColumnIndex(h.Position.Column)), h.ItemName, h.ValidationRules)
            Next

            Dim startRow As Integer = CInt(t.Structure.RowStart)
            Dim endRow As Integer
            ' "*" runs to the last line of the sheet, e.g. START_ROW 5 on a 10-line sheet checks
            ' rows 5 to 10; a start past the end checks nothing.
            If t.Structure.RowEnd = "*" Then
                endRow = sheet.Count
            Else
                endRow = CInt(t.Structure.RowEnd)
            End If
            For row As Integer = startRow To endRow
                Dim values As New List(Of String)
                ' values(0) is the structure's first column, and cells beyond a short line come
                ' back as "".
                For col As Integer = t.Structure.StartColumnNumber To t.Structure.EndColumnNumber
                    values.Add(GetCell(sheet, row, col))
                Next
                v.ValidateRow(row, values.ToArray())
            Next

            For Each c As CellValidation In t.Structure.CellValidation
                ' Cells inside the row range are skipped, since the tests show ValidateRow already
                ' applying a row's cell rules, so checking them here would report them twice.
                If CInt(c.Row) < startRow Or CInt(c.Row) > endRow Then
                    v.ValidateCell(CInt(c.Row), c.Column, GetCell(sheet, CInt(c.Row), v.GetExcelColumnIndex(c.Column)), c.Name)
                End If
            Next

            Dim errors As List(Of ValidationResult) = v.ValidationErrorResult
            For Each r As ValidationResult In errors
                Console.WriteLine("row " & r.Row & " column " & r.Col & " " & r.ItemName & " " & r.RuleName & ": " & r.ErrorMessage)
            Next
            ' All results are counted, passing ones included, against the failing ones listed
            ' above.
            Console.WriteLine(v.ValidationResult.Count & " results, " & errors.Count & " errors")
        Catch ex As Exception
            ' Any failure, such as a bad period, an unreadable file or a template the loader
            ' refuses, ends with its message and exit code 1, the same code as a usage error.
            Console.WriteLine(ex.Message)
            Environment.ExitCode = 1
        End Try
    End Sub

    ''' <summary>
    ''' The text of the cell at a 1-based row and column, or "" outside the sheet.
    ''' </summary>
    Private Function GetCell(ByVal sheet As List(Of String()), ByVal row As Integer, ByVal col As Integer) As String
        ' Row and column are 1-based, so row 3, column 2 reads sheet(2)(1); anything outside the
        ' sheet or past a short line reads as "", the same as an empty cell.
        If row < 1 Or row > sheet.Count Then
            Return ""
        End If
        Dim cells() As String = sheet(row - 1)
        If col < 1 Or col > cells.Length Then
            Return ""
        End If
        Return cells(col - 1)
    End Function
End Module
