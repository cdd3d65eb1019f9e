Imports System.IO
Imports Xunit

' One test for each job of the library, on the files shipped in CPDDAXMLTemplate.
Public Class JobTests
    ''' <summary>
    ''' Shared so RuleTests reuses it; the period 31/01/2024 gives the version 2 document, which
    ''' LoadsTemplateAndRulesInForce expects to take effect on 01/01/2024 with no end date.
    ''' </summary>
    Public Shared Function LoadVersion2() As Validator
        Dim v As New Validator
        v.LoadValidationTemplate("LOAN_PORTFOLIO", New DateTime(2024, 1, 31), "TEMPLATE.XML")
        Return v
    End Function

    ''' <summary>
    ''' Row and column are compared as text, so callers pass the row as "5", not 5; each failure
    ''' reads "RULE: message".
    ''' </summary>
    Public Shared Function Failed(ByVal v As Validator, ByVal col As String, ByVal row As String) As List(Of String)
        Return (From r In v.ValidationErrorResult Where r.Col = col And r.Row = row Select r.RuleName & ": " & r.ErrorMessage).ToList
    End Function

    <Fact>
    Public Sub ReadsSettingWithAndWithoutDefault()
        ' A key that is present returns its setting whatever default is given, and a missing key
        ' returns the default, or "" when none is given.
        Assert.Equal("TEMPLATE.XML", ConfigLoader.GetConfigurationValue("TEMPLATE_FILE"))
        Assert.Equal("", ConfigLoader.GetConfigurationValue("NO_SUCH_KEY"))
        Assert.Equal("TEMPLATE.XML", ConfigLoader.GetConfigurationValue("TEMPLATE_FILE", "OTHER.XML"))
        Assert.Equal("OTHER.XML", ConfigLoader.GetConfigurationValue("NO_SUCH_KEY", "OTHER.XML"))
    End Sub

    <Fact>
    Public Sub ListsTemplateDocuments()
        Dim documents As List(Of XElement) = TemplateLoader.GetTemplate()
        ' The documents come back in file order, versions "1" then "2", and they are read from the
        ' CPDDAXMLTemplate folder under the base directory.
        Assert.Equal({"1", "2"}, documents.Select(Function(d) d.Attribute("VERSION").Value))
        Assert.Equal(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "CPDDAXMLTemplate"), CStr(TemplateLoader.WorkingDirectory()))
    End Sub

    <Fact>
    Public Sub LocatesLibraryFileAndFolder()
        ' GetPath1 is expected to be the library's own dll, and GetPath2 the folder that holds it.
        Assert.Equal("ExcelValidatorLibrary.dll", Path.GetFileName(TemplateLoader.GetPath1()))
        Assert.Equal(Path.GetDirectoryName(TemplateLoader.GetPath1()), TemplateLoader.GetPath2())
    End Sub

    <Fact>
    Public Sub LoadsTemplateAndRulesInForce()
        Dim t As Template = LoadVersion2().Template
        Assert.Equal("LOAN_PORTFOLIO", t.Information.Name)
        Assert.Equal(2S, t.Information.Version)
        Assert.Equal(New DateTime(2024, 1, 1), t.Information.EffectiveDate)
        Assert.Null(t.Information.EndDate)
        Assert.Equal({"INSTITUTION_CODE", "REPORTING_DATE", "PREPARED_BY"}, t.Header.Items.Select(Function(h) h.ItemName))
        Assert.Equal("B3", t.Header.Items(2).Position.Cell)
        ' Rows and column letters are kept as text, while the column numbers map A..F to 1..6, the
        ' range Program.vb reads from each row.
        Assert.Equal({"5", "7"}, {t.Structure.RowStart, t.Structure.RowEnd})
        Assert.Equal({"A", "F"}, {t.Structure.StartColumn, t.Structure.EndColumn})
        Assert.Equal({1, 6}, {t.Structure.StartColumnNumber, t.Structure.EndColumnNumber})
        ' The Formula text is kept as written in the template, here SUM(F5:F7) on the second
        ' listed cell.
        Assert.Equal("SUM(F5:F7)", t.Structure.CellValidation(1).FormularValidateRules(0).Formula)
        Assert.Equal(1S, t.ValidationRule.Information.Version)
        Assert.Contains(t.ValidationRule.Rules, Function(r) r.Name = "CLS_REGION" And r.ValueList.Count = 2)
    End Sub

    <Fact>
    Public Sub ValidatesHeaderCells()
        Dim v As Validator = LoadVersion2()
        Dim h As Header = v.Template.Header.Items(0)
        ' The first header item at B1 yields two results for "009", and only its CLS_INSTITUTION
        ' rule fails.
        v.ValidateHeader(h.Position.Row, h.Position.Column, "009", h.ItemName, h.ValidationRules)
        Assert.Equal(2, v.ValidationResult.Count)
        Assert.Equal({"CLS_INSTITUTION: Value 009 is not exist in CLS_INSTITUTION possible value list by ID"}, Failed(v, "B", "1"))
    End Sub

    <Fact>
    Public Sub ValidatesRowWithCellRulesReplacingStructureRules()
        Dim v As Validator = LoadVersion2()
        ' Row 6 gets five values, so column F is absent there and is expected to fail as
        ' mandatory; the empty D fails on row 5 but passes on row 6, which makes three errors in
        ' all.
        v.ValidateRow(5, {"1234567890", "15/03/2020", "01 North", "", "Y", "100.25"})
        v.ValidateRow(6, {"12345", "15/03/2020", "02 South", "", "N"})
        Assert.Equal({"VLD_MANDATORY: Value is mandatory"}, Failed(v, "D", "5"))
        Assert.Empty(Failed(v, "D", "6"))
        Assert.Equal({"TEXT_ACCOUNT: Account number must be 10 digits"}, Failed(v, "A", "6"))
        Assert.Equal({"VLD_MANDATORY: Value is mandatory"}, Failed(v, "F", "6"))
        ' The item name on a row result comes from the structure item for that column.
        Assert.Equal("PRODUCT", v.ValidationResult.First(Function(r) r.Col = "D").ItemName)
        Assert.Equal(3, v.ValidationErrorResult.Count)
    End Sub

    <Fact>
    Public Sub ValidatesCellByCellRulesOnly()
        Dim v As Validator = LoadVersion2()
        ' A cell with no rules of its own (F9, "UNLISTED") still gives one passing result, with an
        ' empty rule name.
        v.ValidateCell(8, "F", "", "TOTAL_AMOUNT")
        v.ValidateCell(9, "F", "", "UNLISTED")
        Assert.Equal({"VLD_MANDATORY: Value is mandatory"}, Failed(v, "F", "8"))
        Dim unlisted As ValidationResult = v.ValidationResult.Single(Function(r) r.Row = "9")
        Assert.True(unlisted.Valid)
        Assert.Equal("", unlisted.RuleName)
    End Sub

    <Fact>
    Public Sub ChecksFormulaCellsAgainstEvaluatedValues()
        Dim v As Validator = LoadVersion2()
        Dim evaluated As New Hashtable
        ' Values are keyed by cell reference. "300.50" matches 300.5 after rounding to 2 places,
        ' while 301 passed through ValidateRow on row 8 fails with the formula in both the rule
        ' name and the message.
        evaluated.Add("F8", "300.5")
        v.InitialFormulaEvaluateValue(evaluated)
        v.ValidateCell(8, "F", "300.50", "TOTAL_AMOUNT")
        Assert.Empty(v.ValidationErrorResult)
        v.ValidateRow(8, {"", "", "", "", "", "301"})
        Assert.Equal({"SUM(F5:F7): Value 301 is not match formula SUM(F5:F7) v2 300.5 round(2)"}, Failed(v, "F", "8"))
    End Sub

    <Fact>
    Public Sub ReadsAllAndFailedResultsAndClears()
        Dim v As Validator = LoadVersion2()
        ' "-5" gives three results, and only NUM_AMOUNT fails; Clear then drops the results but
        ' keeps the loaded template.
        v.ValidateCell(8, "F", "-5", "TOTAL_AMOUNT")
        Assert.Equal(3, v.ValidationResult.Count)
        Assert.Equal("NUM_AMOUNT", v.ValidationErrorResult.Single().RuleName)
        v.Clear()
        Assert.Empty(v.ValidationResult)
        Assert.Equal("LOAN_PORTFOLIO", v.Template.Information.Name)
    End Sub

    <Fact>
    Public Sub ConvertsColumnLettersAndNumbers()
        Dim v As New Validator
        ' Letters count in base 26 with no zero digit: 26 is Z, 27 is AA, 52 is AZ, 702 = 26×26+26
        ' is ZZ and 703 is AAA. Reading letters back ignores case ("z" is 26), and 0 gives "".
        Assert.Equal({"A", "Z", "AA", "AB", "AZ", "ZZ", "AAA"}, {1, 26, 27, 28, 52, 702, 703}.Select(Function(n) v.GetExcelColumnLetter(n)))
        Assert.Equal({1, 26, 28, 52, 703}, {"A", "z", "AB", "AZ", "AAA"}.Select(Function(s) v.GetExcelColumnIndex(s)))
        Assert.Equal("", v.GetExcelColumnLetter(0))
    End Sub

    <Fact>
    Public Sub TracesWhatWasLoaded()
        Dim log As String = LoadVersion2().TraceLog
        Assert.Contains("templateName : LOAN_PORTFOLIO", log)
        Assert.Contains("VERSION:  : 2", log)
        ' The effective date appears in the trace as CStr formats it in the current culture, so
        ' the expected text is built the same way.
        Assert.Contains("effDate : " & CStr(New DateTime(2024, 1, 1)), log)
        Assert.Contains("LoadValidationTemplate end", log)
    End Sub
End Class
