Imports System.IO
Imports Xunit

' The rules, branches and error paths that the jobs rest on.
Public Class RuleTests
    ''' <summary>
    ''' Passing one rule name through ValidateHeader at B1 yields exactly one result, which Single
    ''' takes and which throws if there is any other number.
    ''' </summary>
    Public Shared Function Check(ByVal ruleName As String, ByVal value As String) As ValidationResult
        Dim v As Validator = JobTests.LoadVersion2()
        v.ValidateHeader("1", "B", value, "ITEM", New List(Of String) From {ruleName})
        Return v.ValidationResult.Single()
    End Function

    ''' <summary>
    ''' A GUID file name keeps parallel tests apart. The single OWN document takes effect on
    ''' 01/01/2024, so the period 30/06/2024 selects it, and the Finally deletes the file whether
    ''' loading succeeds or throws.
    ''' </summary>
    Public Shared Function LoadOwnTemplate(ByVal documentBody As String) As Validator
        Dim file As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString() & ".XML")
        IO.File.WriteAllText(file, "<DOCUMENTS><DOCUMENT NAME=""OWN"" VERSION=""1"" EFFECTIVE_DATE=""01/01/2024"" END_DATE="""">" & documentBody & "</DOCUMENT></DOCUMENTS>")
        Try
            Dim v As New Validator
            v.LoadValidationTemplate("OWN", New DateTime(2024, 6, 30), file)
            Return v
        Finally
            IO.File.Delete(file)
        End Try
    End Function

    ''' <summary>
    ''' A Nothing message means the value must pass with ErrorMessage "". Some worked cases:
    ''' "31/02/2024" is no real date and is expected to fail the lower bound, not the pattern.
    ''' 29/02/2024 ends a leap-year month, so it passes, while 28/02/2024 does not. "1.250" fails on
    ''' scale because its trailing zero counts. An empty NUM_AMOUNT passes. Lists are matched by ID,
    ''' by NAME or by "ID NAME", as in "01 North".
    ''' </summary>
    <Theory>
    <InlineData("VLD_MANDATORY", "", "Value is mandatory")>
    <InlineData("VLD_OPTIONAL", "", Nothing)>
    <InlineData("NUM_AMOUNT", "", Nothing)>
    <InlineData("DATE_OPEN", "2024-01-31", "Value is not match regular expression ^\d{2}/\d{2}/\d{4}$")>
    <InlineData("DATE_OPEN", "31/12/1999", "Value must equal or greater than 01/01/2000")>
    <InlineData("DATE_OPEN", "01/01/2031", "Value must equal or less than 31/12/2030")>
    <InlineData("DATE_OPEN", "31/02/2024", "Value must equal or greater than 01/01/2000")>
    <InlineData("DATE_OPEN", "31/12/2030", Nothing)>
    <InlineData("DATE_REPORTING", "28/02/2024", "Value must be end of month")>
    <InlineData("DATE_REPORTING", "29/02/2024", Nothing)>
    <InlineData("TEXT_ACCOUNT", "12345", "Account number must be 10 digits")>
    <InlineData("TEXT_NAME", "A", "Value length must equal or greater than 2")>
    <InlineData("TEXT_NAME", "ABCDEFGHIJKLMNOPQRSTUVWXYZABCDE", "Value length must equal or less than 30")>
    <InlineData("TEXT_NAME", "AB", Nothing)>
    <InlineData("NUM_AMOUNT", "12a", "Value must be numeric")>
    <InlineData("NUM_AMOUNT", "-0.01", "Value length must equal or greater than 0")>
    <InlineData("NUM_AMOUNT", "100000000", "Value length must equal or less than 99999999.99")>
    <InlineData("NUM_AMOUNT", "0.0000000001", "Value is exceed precision 10")>
    <InlineData("NUM_AMOUNT", "1.250", "Value is exceed scale 2")>
    <InlineData("NUM_AMOUNT", "99999999.99", Nothing)>
    <InlineData("CLS_INSTITUTION", "First Bank", "Value First Bank is not exist in CLS_INSTITUTION possible value list by ID")>
    <InlineData("CLS_INSTITUTION", "002", Nothing)>
    <InlineData("CLS_PRODUCT", "CAR", "Value CAR is not exist in CLS_PRODUCT possible value list by NAME")>
    <InlineData("CLS_PRODUCT", "PERSONAL", Nothing)>
    <InlineData("CLS_REGION", "01", "Value 01 is not exist in CLS_REGION possible value list by ID+NAME")>
    <InlineData("CLS_REGION", "01 North", Nothing)>
    <InlineData("YESNO", "Yes", "Value Yes is not exist in YESNO possible value list")>
    <InlineData("YESNO", "N", Nothing)>
    Public Sub AppliesEachRuleBranch(ByVal ruleName As String, ByVal value As String, ByVal expectedMessage As String)
        Dim r As ValidationResult = Check(ruleName, value)
        Assert.Equal(ruleName, r.RuleName)
        ' Valid must be true exactly when no message is expected.
        Assert.Equal(expectedMessage Is Nothing, r.Valid)
        Assert.Equal(If(expectedMessage, ""), r.ErrorMessage)
    End Sub

    <Fact>
    Public Sub ChecksRoundedFormula()
        Dim v As Validator = JobTests.LoadVersion2()
        Dim evaluated As New Hashtable
        ' 300.499 rounded to 2 places is 300.50, so "300.50" passes. "abc" cannot be rounded and
        ' gets its own message; the results are read in call order.
        evaluated.Add("F8", "300.499")
        v.InitialFormulaEvaluateValue(evaluated)
        v.ValidateCell(8, "F", "300.50", "TOTAL")
        v.ValidateCell(8, "F", "abc", "TOTAL")
        Dim formulaResults As List(Of ValidationResult) = v.ValidationResult.Where(Function(r) r.RuleName = "SUM(F5:F7)").ToList
        Assert.True(formulaResults(0).Valid)
        Assert.Equal("Could not round value of abc and evaluated value 300.499 with round(2)", formulaResults(1).ErrorMessage)
    End Sub

    <Fact>
    Public Sub PassesFormulaCellWithoutEvaluatedValue()
        Dim v As Validator = JobTests.LoadVersion2()
        ' With no evaluated value for F8, the formula rule passes, and all three results remain.
        v.InitialFormulaEvaluateValue(New Hashtable)
        v.ValidateCell(8, "F", "12", "TOTAL")
        Assert.Empty(v.ValidationErrorResult)
        Assert.Equal(3, v.ValidationResult.Count)
    End Sub

    <Fact>
    Public Sub ChecksExactFormulaWithoutRoundDecimal()
        ' With no round in the rule, the test expects "1" to match the evaluated "1" but "1.0" to
        ' fail with the rule's own RULE_ERR_MSG.
        Dim v As Validator = LoadOwnTemplate("<HEADER/><STRUCTURE START_ROW=""2"" END_ROW=""*""><STRUCTURE_ITEM><NAME>N</NAME><COL>A</COL></STRUCTURE_ITEM></STRUCTURE>" &
            "<CELL_VALIDATION><CELL COL=""A"" ROW=""1""><VALIDATION_RULES><RULE TYPE=""FORMULA""><FORMULA>A2*2</FORMULA><RULE_ERR_MSG>Total is wrong</RULE_ERR_MSG></RULE></VALIDATION_RULES></CELL></CELL_VALIDATION>")
        Dim evaluated As New Hashtable
        evaluated.Add("A1", "1")
        v.InitialFormulaEvaluateValue(evaluated)
        v.ValidateCell(1, "A", "1", "TOTAL")
        v.ValidateCell(1, "A", "1.0", "TOTAL")
        Assert.Equal({True, False}, v.ValidationResult.Select(Function(r) r.Valid))
        Assert.Equal("Total is wrong", v.ValidationResult(1).ErrorMessage)
    End Sub

    <Theory>
    <InlineData(2023, 6, 30, 1S)>
    <InlineData(2023, 12, 31, 1S)>
    <InlineData(2020, 1, 31, 2S)>
    Public Sub ChoosesVersionForPeriod(ByVal year As Integer, ByVal month As Integer, ByVal day As Integer, ByVal expectedVersion As Short)
        Dim v As New Validator
        v.LoadValidationTemplate("LOAN_PORTFOLIO", New DateTime(year, month, day), "TEMPLATE.XML")
        Assert.Equal(expectedVersion, v.Template.Information.Version)
        Assert.Equal(1S, v.Template.ValidationRule.Information.Version)
    End Sub

    <Theory>
    <InlineData("", "Could not find element HEADER")>
    <InlineData("<HEADER><ITEM COL=""B"" ROW=""1""/></HEADER>", "Header child element require Name element")>
    <InlineData("<HEADER><ITEM ROW=""1""><NAME>X</NAME></ITEM></HEADER>", "Header child element require COL attribute")>
    <InlineData("<HEADER><ITEM COL=""B""><NAME>X</NAME></ITEM></HEADER>", "Header child element require ROW attribute")>
    <InlineData("<HEADER/>", "Could not find element STRUCTURE")>
    <InlineData("<HEADER/><STRUCTURE START_ROW=""A""/>", "START_ROW attribute must be numeric")>
    <InlineData("<HEADER/><STRUCTURE START_ROW=""1"" END_ROW=""last""/>", "END_ROW attribute must be numeric or *")>
    <InlineData("<HEADER/><STRUCTURE START_ROW=""1"" END_ROW=""*""/>", "Could not find element STRUCTURE_ITEM")>
    <InlineData("<HEADER/><STRUCTURE><STRUCTURE_ITEM><COL>A</COL></STRUCTURE_ITEM></STRUCTURE><CELL_VALIDATION><CELL ROW=""x""/></CELL_VALIDATION>", "ROW attribute must be numeric")>
    Public Sub RefusesMalformedTemplate(ByVal documentBody As String, ByVal expectedMessage As String)
        ' Assert.Throws needs the exact type, so a subclass of ApplicationException would fail the
        ' test.
        Dim ex As ApplicationException = Assert.Throws(Of ApplicationException)(Sub() LoadOwnTemplate(documentBody))
        Assert.Equal(expectedMessage, ex.Message)
    End Sub

    <Fact>
    Public Sub RefusesUnknownTemplateName()
        Dim v As New Validator
        ' An unknown NAME fails when no document matches, before any version is chosen.
        Dim ex As ApplicationException = Assert.Throws(Of ApplicationException)(Sub() v.LoadValidationTemplate("NO_SUCH", New DateTime(2024, 1, 31), "TEMPLATE.XML"))
        Assert.Equal("Could not get DOCUMENT element by NAME attribute", ex.Message)
    End Sub
End Class
