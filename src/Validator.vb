' Validates spreadsheet-style cell values against rules read from two XML files: a template file
' holding versioned documents by name, and a fixed rules file in the working directory.
' LoadValidationTemplate must run first. It loads both files, and ReadTemplate fills the shared
' Template object with header items, structure columns, per-cell overrides and named rule
' definitions, each version picked by the measurement period. Callers then pass values through
' ValidateHeader, ValidateRow or ValidateCell. These look up the applicable rules, check each
' value with ValidateWithRule or ValidateWithFormulaRule, and append one ValidationResult per
' check to a list that lasts until Clear. Formula checks compare against precomputed values
' supplied through InitialFormulaEvaluateValue, and the loading steps log to a trace buffer that
' TraceLog returns.
Imports System.Text
Imports System.Text.RegularExpressions
Imports CommonUtility

Public Class Validator
    ''' <summary>
    ''' Raw template XML, set by LoadValidationTemplate and queried by ReadTemplateDocument.
    ''' </summary>
    Private _templateDoc As XDocument
    ''' <summary>
    ''' Raw rules XML, set by LoadValidationTemplate and queried by ReadValidationDocument.
    ''' </summary>
    Private _validationDoc As XDocument
    Private _templateName As String
    Private _measurementPeriod As DateTime
    ''' <summary>
    ''' Accumulates every WriteTrace line for the lifetime of the instance; Clear does not reset it,
    ''' so TraceLog grows across loads.
    ''' </summary>
    Private _sbTrace As New StringBuilder
    ''' <summary>
    ''' Filled in place by ReadTemplate and created once with the instance, so a second
    ''' LoadValidationTemplate call adds to the same lists instead of replacing them.
    ''' </summary>
    Private _template As New Template
    ''' <summary>
    ''' Every validate call appends here, and entries stay until Clear, so results from several rows
    ''' or cells accumulate in call order.
    ''' </summary>
    Private _validationResult As New List(Of ValidationResult)
    ''' <summary>
    ''' Maps a cell reference such as "C10" (column letter plus row) to the expected value for
    ''' formula rules. It starts empty, so formula rules pass until InitialFormulaEvaluateValue
    ''' supplies a table.
    ''' </summary>
    Private _formulaEvaluateValue As New Hashtable

#Region "constructor"
    Public Sub New()

    End Sub
#End Region

#Region "properties"
    Public ReadOnly Property Template() As Template
        Get
            Return _template
        End Get
    End Property

    ''' <summary>
    ''' Returns the live list, so callers see later additions and can change its contents.
    ''' </summary>
    Public ReadOnly Property ValidationResult() As List(Of ValidationResult)
        Get
            Return _validationResult
        End Get
    End Property

    Public ReadOnly Property ValidationErrorResult() As List(Of ValidationResult)
        Get
            ' Builds a new list on each read, holding only the failed checks in the order they
            ' were recorded.
            Return (From r In _validationResult Where r.Valid = False).ToList
        End Get
    End Property
#End Region

#Region "public function"

    ''' <summary>
    ''' Entry point that must run before any validation. The template file is resolved under
    ''' TemplateLoader.WorkingDirectory, while the rules file name is fixed. XDocument.Load throws
    ''' if either file is missing or malformed, and ReadTemplate throws on structural problems,
    ''' which can leave the template partly filled.
    ''' </summary>
    Public Sub LoadValidationTemplate(ByVal templateName As String, ByVal measurementPeriod As DateTime, ByVal templateFileName As String)
        WriteTrace("LoadValidationTemplate begin")
        WriteTrace("templateName", templateName)
        WriteTrace("measurementPeriod", measurementPeriod)
        WriteTrace("templateFileName", templateFileName)

        Dim tmpPath As String = IO.Path.Combine(TemplateLoader.WorkingDirectory, templateFileName)
        Dim valiRulePath As String = IO.Path.Combine(TemplateLoader.WorkingDirectory, "CPD_VALIDATION_RULES.XML")
        WriteTrace("templatePath", tmpPath)
        WriteTrace("validationRulesPath", valiRulePath)

        _templateDoc = XDocument.Load(tmpPath)
        WriteTrace("Read template file complete")
        _validationDoc = XDocument.Load(valiRulePath)
        WriteTrace("Read validation file complete")

        ' Must follow both loads, because ReadTemplate reads _templateDoc and _validationDoc.
        ReadTemplate(templateName, measurementPeriod)

        WriteTrace("LoadValidationTemplate end")
    End Sub

    ''' <summary>
    ''' Only the result list is reset; the loaded template, the formula table and the trace text are
    ''' kept, so the same instance can validate another batch.
    ''' </summary>
    Public Sub Clear()
        _validationResult.Clear()
    End Sub


#End Region

#Region "validate function"
    ''' <summary>
    ''' Checks one header value against rule names given by the caller, not those stored on the
    ''' template's header items. Names not found in the loaded rule set are skipped without a
    ''' result, so when none match nothing is recorded, unlike PerformCellValidate, which records a
    ''' passing entry.
    ''' </summary>
    Public Sub ValidateHeader(ByVal row As String, ByVal colLetter As String, ByVal value As String, ByVal itemName As String, ByVal ruleList As List(Of String))
        For Each rule As String In ruleList
            ' Takes the first loaded rule with exactly this name; the lookup is repeated on every
            ' call.
            Dim r As ValidationRule = (From rl In _template.ValidationRule.Rules Where rl.Name = rule).FirstOrDefault
            If r IsNot Nothing Then
                Dim errMsg As String = String.Empty
                Dim valResult As Boolean = ValidateWithRule(value, r, errMsg)
                Dim vr As New ValidationResult
                vr.Row = row
                vr.Col = colLetter
                vr.ItemName = itemName
                vr.RuleName = r.Name
                vr.Valid = valResult
                vr.ErrorMessage = errMsg
                _validationResult.Add(vr)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Validates one data row across the structure's column span. val is positional: val(0) belongs
    ''' to StartColumnNumber, val(1) to the next column, and so on. Rules come from
    ''' GetValidationRule, so a cell-level override replaces the column's structure rules.
    ''' </summary>
    Public Sub ValidateRow(ByVal row As Integer, ByVal val() As String)
        Dim startColNumber As Integer = _template.Structure.StartColumnNumber
        Dim endColNumber As Integer = _template.Structure.EndColumnNumber
        Dim index As Integer = 0

        For colNumber As Integer = startColNumber To endColNumber
            Dim ruleList As List(Of ValidationRule) = GetValidationRule(row, colNumber)
            Dim formulaRuleList As List(Of FormulaRule) = GetCellValidationFormula(row, colNumber)
            Dim value As String
            ' A short or missing array yields an empty value instead of an exception. For example,
            ' with columns 2 to 4 and two values, column D is validated as empty, which a
            ' mandatory rule then reports.
            Try
                value = val(index)
            Catch ex As Exception
                value = ""
            End Try

            PerformCellValidate(row, colNumber, value, ruleList, formulaRuleList, GetItemNameByColumnNumber(colNumber))

            index += 1
        Next
    End Sub

    ''' <summary>
    ''' Validates a single addressed cell. Unlike ValidateRow, it uses only cell-level plain rules
    ''' from GetCellValidationRule, with no fallback to the column's structure rules, and the caller
    ''' supplies the item name.
    ''' </summary>
    Public Sub ValidateCell(ByVal row As Integer, ByVal columnLetter As String, ByVal value As String, ByVal cellName As String)
        ' Letters map to 1-based numbers, so "AB" gives 28, matching GetExcelColumnLetter.
        Dim col As Integer = GetExcelColumnIndex(columnLetter)

        Dim ruleList As List(Of ValidationRule) = GetCellValidationRule(row, col)
        Dim formulaRuleList As List(Of FormulaRule) = GetCellValidationFormula(row, col)

        PerformCellValidate(row, col, value, ruleList, formulaRuleList, cellName)
    End Sub

    ''' <summary>
    ''' A column with no structure item gets an empty item name.
    ''' </summary>
    Private Function GetItemNameByColumnNumber(ByVal colNumber As Integer) As String
        ' Matches on the ColumnNumber that ReadTemplate computed from each item's COL text.
        Dim item As StructureItem = (From i In _template.Structure.Items Where i.ColumnNumber = colNumber).FirstOrDefault
        If item IsNot Nothing Then
            Return item.Name
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Records one ValidationResult per rule checked, plain rules first and formula rules after,
    ''' all against the same value. Each result carries the column as letters rebuilt from col, and
    ''' RuleName holds the rule name or, for formula rules, the formula text.
    ''' </summary>
    Private Sub PerformCellValidate(ByVal row As Integer, ByVal col As Integer, ByVal value As String, ByVal ruleList As List(Of ValidationRule), ByVal formulaRuleList As List(Of FormulaRule), ByVal itemName As String)


        ' AndAlso binds tighter than OrElse, so this reads as (plain rules present) OrElse
        ' (formula rules present). A cell with neither still gets a single passing entry with an
        ' empty RuleName, so every visited cell appears in the results.
        If ruleList IsNot Nothing AndAlso ruleList.Count > 0 OrElse formulaRuleList IsNot Nothing AndAlso formulaRuleList.Count > 0 Then


            If ruleList IsNot Nothing Then

                For Each rule As ValidationRule In ruleList
                    Dim errMsg As String = String.Empty
                    Dim result As Boolean = ValidateWithRule(value, rule, errMsg)

                    Dim vr As New ValidationResult
                    vr.Row = row
                    vr.Col = GetExcelColumnLetter(col)
                    vr.ItemName = itemName
                    vr.RuleName = rule.Name
                    vr.Valid = result
                    vr.ErrorMessage = errMsg
                    _validationResult.Add(vr)
                Next

            End If

            If formulaRuleList IsNot Nothing Then
                For Each rule As FormulaRule In formulaRuleList
                    Dim errMsg As String = String.Empty
                    Dim result As Boolean = ValidateWithFormulaRule(row, col, value, rule, errMsg)

                    Dim vr As New ValidationResult
                    vr.Row = row
                    vr.Col = GetExcelColumnLetter(col)
                    vr.ItemName = itemName
                    vr.RuleName = rule.Formula
                    vr.Valid = result
                    vr.ErrorMessage = errMsg
                    _validationResult.Add(vr)
                Next
            End If

        Else
            'No Validation performed

            Dim vr As New ValidationResult
            vr.Row = row
            vr.Col = GetExcelColumnLetter(col)
            vr.ItemName = itemName
            vr.RuleName = String.Empty
            vr.Valid = True
            vr.ErrorMessage = String.Empty
            _validationResult.Add(vr)
        End If
    End Sub

    ''' <summary>
    ''' Stores the caller's table itself, not a copy, so later changes the caller makes to it are
    ''' seen by formula checks. Call this before validating if formula rules are to compare
    ''' anything.
    ''' </summary>
    Public Sub InitialFormulaEvaluateValue(ByVal evaluateHash As Hashtable)
        _formulaEvaluateValue = evaluateHash
    End Sub

    ''' <summary>
    ''' Compares the entered value with the precomputed value for this cell. The rule passes when
    ''' its formula is empty or when the table holds no entry for the cell, so a missing evaluation
    ''' never fails a cell.
    ''' </summary>
    Private Function ValidateWithFormulaRule(ByVal row As Integer, ByVal col As Integer, ByVal value As String, ByVal rule As FormulaRule, ByRef outErrMsg As String) As Boolean
        If rule.Formula <> "" Then
            ' The key is the column letter followed by the row, so col 3 and row 10 give "C10";
            ' the table's keys must use the same form.
            Dim key As String = String.Concat(GetExcelColumnLetter(col), row.ToString)
            If _formulaEvaluateValue.ContainsKey(key) Then
                ' CStr turns whatever the table holds into text, so numeric entries are compared
                ' in their string form.
                Dim evaluatedValue As String = CStr(_formulaEvaluateValue.Item(key))
                ' Without a rounding setting the comparison is an exact string match, so "5" and
                ' "5.0" count as different.
                If rule.DecimalRound = "" Then
                    If value <> evaluatedValue Then
                        If rule.RuleErrorMessage <> "" Then
                            outErrMsg = rule.RuleErrorMessage
                        Else
                            outErrMsg = "Value " & value & " is not match formula " & rule.Formula & " value " & evaluatedValue
                        End If
                        Return False
                    End If
                Else
                    ' Rounding needs all three strings to be numeric; a non-numeric DecimalRound
                    ' or value fails the check instead of falling back to an exact comparison.
                    If IsNumeric(value) AndAlso IsNumeric(evaluatedValue) And IsNumeric(rule.DecimalRound) Then
                        Try
                            ' Math.Round on Decimal rounds half to even by default. With
                            ' DecimalRound "2", value "12.344" and evaluated "12.341" both become
                            ' 12.34 and pass.
                            Dim v1 As Decimal = Math.Round(CDec(value), CInt(rule.DecimalRound))
                            Dim v2 As Decimal = Math.Round(CDec(evaluatedValue), CInt(rule.DecimalRound))


                            If v1 = v2 Then
                                Return True
                            Else

                                If rule.RuleErrorMessage <> "" Then
                                    outErrMsg = rule.RuleErrorMessage
                                Else
                                    outErrMsg = "Value " & v1 & " is not match formula " & rule.Formula & " v2 " & evaluatedValue & " round(" & rule.DecimalRound & ")"
                                End If
                                Return False
                            End If
                        Catch ex As Exception
                            If rule.RuleErrorMessage <> "" Then
                                outErrMsg = rule.RuleErrorMessage
                            Else
                                outErrMsg = "Could not round value of " & value & " and evaluated value " & evaluatedValue & " with round(" & rule.DecimalRound & ")"
                            End If
                            Return False
                        End Try


                    Else
                        If rule.RuleErrorMessage <> "" Then
                            outErrMsg = rule.RuleErrorMessage
                        Else
                            outErrMsg = "Could not round value of " & value & " and evaluated value " & evaluatedValue & " with round(" & rule.DecimalRound & ")"
                        End If
                        Return False
                    End If

                End If
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' Checks one value against one named rule and writes outErrMsg only on failure, with the
    ''' rule's own RULE_ERR_MSG taking priority over the built-in text. The first failing check
    ''' returns False, so later checks in the same rule are not reported.
    ''' </summary>
    Private Function ValidateWithRule(ByVal value As String, ByVal rule As ValidationRule, ByRef outErrMsg As String) As Boolean

        ' These two rule names are handled by name, not by data type: an empty value fails
        ' VLD_MANDATORY and passes VLD_OPTIONAL. Every data-type branch below requires a non-empty
        ' value, so an empty value under any other rule falls through to the final Else and
        ' passes.
        If rule.Name = "VLD_MANDATORY" And value = "" Then
            If rule.RuleErrorMessage <> "" Then
                outErrMsg = rule.RuleErrorMessage
            Else
                outErrMsg = "Value is mandatory"
            End If

            Return False
        ElseIf rule.Name = "VLD_OPTIONAL" And value = "" Then
            Return True
        End If


        ' Date checks run in this order: regex, minimum, maximum, then end of month. The regex is
        ' applied to the raw text before any conversion.
        If rule.DataType = "DATE" And value <> "" Then
            If rule.RegularExpression <> "" Then
                If Not ValidateRegEx(value, rule.RegularExpression) Then
                    If rule.RuleErrorMessage <> "" Then
                        outErrMsg = rule.RuleErrorMessage
                    Else
                        outErrMsg = "Value is not match regular expression " & rule.RegularExpression
                    End If
                    Return False
                End If
            End If

            ' Bounds are compared as integers. The value goes through
            ' FormatUtility.ConvertToYYYYMMDD and Val, while MinValue and MaxValue are read
            ' directly with Val, so the rules file must store bounds in the same converted form.
            If rule.MinValue <> "" Then
                Dim value_int As Integer = Val(FormatUtility.ConvertToYYYYMMDD(value))
                Dim minValue_int As Integer = Val(rule.MinValue)
                If value_int < minValue_int Then
                    If rule.RuleErrorMessage <> "" Then
                        outErrMsg = rule.RuleErrorMessage
                    Else
                        outErrMsg = "Value must equal or greater than " & FormatUtility.ConvertToDDMMYYYY(rule.MinValue)
                    End If

                    Return False
                End If
            End If

            If rule.MaxValue <> "" Then
                Dim value_int As Integer = Val(FormatUtility.ConvertToYYYYMMDD(value))
                Dim maxValue_int As Integer = Val(rule.MaxValue)
                If value_int > maxValue_int Then
                    If rule.RuleErrorMessage <> "" Then
                        outErrMsg = rule.RuleErrorMessage
                    Else
                        outErrMsg = "Value must equal or less than " & FormatUtility.ConvertToDDMMYYYY(rule.MaxValue)
                    End If

                    Return False
                End If
            End If

            ' The value is parsed with FormatUtility.ConvertDDMMYYYYToDate and must equal the last
            ' day of its own month from DateTime.DaysInMonth; in a leap year, February requires
            ' day 29.
            If rule.EndOfMonth = True Then
                Dim date_v As DateTime = FormatUtility.ConvertDDMMYYYYToDate(value)
                Dim eomDate As New DateTime(date_v.Year, date_v.Month, DateTime.DaysInMonth(date_v.Year, date_v.Month))
                If date_v <> eomDate Then
                    If rule.RuleErrorMessage <> "" Then
                        outErrMsg = rule.RuleErrorMessage
                    Else
                        outErrMsg = "Value must be end of month"
                    End If

                    Return False
                End If
            End If

            Return True

        ElseIf rule.DataType = "TEXT" And value <> "" Then
            ' Text rules check the pattern, then the character length. MinLength and MaxLength are
            ' read with Val, so a non-numeric setting becomes 0.
            If rule.RegularExpression <> "" Then
                If Not ValidateRegEx(value, rule.RegularExpression) Then
                    If rule.RuleErrorMessage <> "" Then
                        outErrMsg = rule.RuleErrorMessage
                    Else
                        outErrMsg = "Value is not match regular expression " & rule.RegularExpression
                    End If
                    Return False
                End If
            End If

            If rule.MinLength <> "" Then
                Dim value_int As Integer = Len(value)
                Dim minValue_int As Integer = Val(rule.MinLength)
                If value_int < minValue_int Then
                    If rule.RuleErrorMessage <> "" Then
                        outErrMsg = rule.RuleErrorMessage
                    Else
                        outErrMsg = "Value length must equal or greater than " & rule.MinLength
                    End If

                    Return False
                End If
            End If

            If rule.MaxLength <> "" Then
                Dim value_int As Integer = Len(value)
                Dim maxValue_int As Integer = Val(rule.MaxLength)
                If value_int > maxValue_int Then
                    If rule.RuleErrorMessage <> "" Then
                        outErrMsg = rule.RuleErrorMessage
                    Else
                        outErrMsg = "Value length must equal or less than " & rule.MaxLength
                    End If

                    Return False
                End If
            End If

            Return True
        ElseIf rule.DataType = "NUMBER" And value <> "" Then

            ' The regex runs before IsNumeric, so a pattern can reject strings that IsNumeric
            ' would accept.
            If rule.RegularExpression <> "" Then
                If Not ValidateRegEx(value, rule.RegularExpression) Then
                    If rule.RuleErrorMessage <> "" Then
                        outErrMsg = rule.RuleErrorMessage
                    Else
                        outErrMsg = "Value is not match regular expression " & rule.RegularExpression
                    End If
                    Return False
                End If
            End If

            ' IsNumeric and CDbl follow the current culture, while the bounds are read with the
            ' culture-independent Val.
            If Not IsNumeric(value) Then
                If rule.RuleErrorMessage <> "" Then
                    outErrMsg = rule.RuleErrorMessage
                Else
                    outErrMsg = "Value must be numeric"
                End If
                Return False
            Else

                If rule.MinValue <> "" Then
                    Dim value_db As Double = CDbl(value)
                    Dim minValue_db As Double = Val(rule.MinValue)
                    If value_db < minValue_db Then
                        If rule.RuleErrorMessage <> "" Then
                            outErrMsg = rule.RuleErrorMessage
                        Else
                            outErrMsg = "Value length must equal or greater than " & rule.MinValue
                        End If

                        Return False
                    End If
                End If

                If rule.MaxValue <> "" Then
                    Dim value_db As Double = CDbl(value)
                    Dim maxValue_db As Double = Val(rule.MaxValue)
                    If value_db > maxValue_db Then
                        If rule.RuleErrorMessage <> "" Then
                            outErrMsg = rule.RuleErrorMessage
                        Else
                            outErrMsg = "Value length must equal or less than " & rule.MaxValue
                        End If

                        Return False
                    End If
                End If

                ' Precision counts every character left after removing dots, signs included. For
                ' example, "-123.45" becomes "-12345", length 6, so precision 5 fails.
                If rule.Precision <> "" Then
                    Dim tmp As String = Replace(value, ".", "")
                    If Len(tmp) > CDbl(rule.Precision) Then

                        If rule.RuleErrorMessage <> "" Then
                            outErrMsg = rule.RuleErrorMessage
                        Else
                            outErrMsg = "Value is exceed precision " & rule.Precision
                        End If
                        Return False
                    End If
                End If

                ' Scale counts the characters after the last dot. "1.234" has 3, so scale 2 fails,
                ' while a value without a dot always passes this check.
                If rule.Scale <> "" Then
                    If value.Contains("."c) Then
                        Dim arrStr() As String = Split(value, ".")
                        If arrStr IsNot Nothing AndAlso arrStr.Length > 0 Then
                            If Len(arrStr(arrStr.Length - 1)) > CDbl(rule.Scale) Then
                                If rule.RuleErrorMessage <> "" Then
                                    outErrMsg = rule.RuleErrorMessage
                                Else
                                    outErrMsg = "Value is exceed scale " & rule.Scale
                                End If
                                Return False
                            End If
                        End If


                    End If
                End If
                Return True
            End If
        ElseIf rule.DataType = "CLASSIFICATION" And value <> "" Then
            If rule.RegularExpression <> "" Then
                If Not ValidateRegEx(value, rule.RegularExpression) Then
                    If rule.RuleErrorMessage <> "" Then
                        outErrMsg = rule.RuleErrorMessage
                    Else
                        outErrMsg = "Value is not match regular expression " & rule.RegularExpression
                    End If
                    Return False
                End If
            End If

            ' Classification values are matched against the rule's VAL list by the mode in
            ' VALIDATE_ATTRIBUTE: ID, NAME, or ID+NAME, the last being id, one space, then name,
            ' as in "01 Cash". Matching is exact. An empty list or any other mode passes once the
            ' regex check has passed.
            If rule.ValueList IsNot Nothing AndAlso rule.ValueList.Count > 0 Then
                'id+" "+name
                'name
                'id

                If rule.ValidateAttribute = "ID" Then
                    Dim vals As List(Of PossibleValue) = (From val As PossibleValue In rule.ValueList Where val.Id = value).ToList
                    If vals Is Nothing OrElse vals.Count = 0 Then
                        If rule.RuleErrorMessage <> "" Then
                            outErrMsg = rule.RuleErrorMessage
                        Else
                            outErrMsg = "Value " & value & " is not exist in " & rule.Name & " possible value list by " & rule.ValidateAttribute
                        End If
                        Return False
                    End If
                End If

                If rule.ValidateAttribute = "NAME" Then
                    Dim vals As List(Of PossibleValue) = (From val As PossibleValue In rule.ValueList Where val.Name = value).ToList
                    If vals Is Nothing OrElse vals.Count = 0 Then
                        If rule.RuleErrorMessage <> "" Then
                            outErrMsg = rule.RuleErrorMessage
                        Else
                            outErrMsg = "Value " & value & " is not exist in " & rule.Name & " possible value list by " & rule.ValidateAttribute
                        End If
                        Return False
                    End If
                End If

                If rule.ValidateAttribute = "ID+NAME" Then
                    Dim vals As List(Of PossibleValue) = (From val As PossibleValue In rule.ValueList Where val.Id & " " & val.Name = value).ToList
                    If vals Is Nothing OrElse vals.Count = 0 Then
                        If rule.RuleErrorMessage <> "" Then
                            outErrMsg = rule.RuleErrorMessage
                        Else
                            outErrMsg = "Value " & value & " is not exist in " & rule.Name & " possible value list by " & rule.ValidateAttribute
                        End If
                        Return False
                    End If
                End If
            End If

            Return True
        ElseIf rule.DataType = "YESNO" And value <> "" Then


            ' Yes/no values match on Id only, which for plain-text VAL entries equals the text; a
            ' rule with no VAL entries rejects every non-empty value.
            Dim vals As List(Of PossibleValue) = (From val As PossibleValue In rule.ValueList Where val.Id = value).ToList
            If vals Is Nothing OrElse vals.Count = 0 Then
                If rule.RuleErrorMessage <> "" Then
                    outErrMsg = rule.RuleErrorMessage
                Else
                    outErrMsg = "Value " & value & " is not exist in " & rule.Name & " possible value list"
                End If
                Return False
            Else
                Return True
            End If
        Else
            ' Unknown data types, and empty values for all types, reach here and pass.
            Return True

        End If
    End Function


    ''' <summary>
    ''' Regex.Match succeeds on a match anywhere in the string, so a pattern must use ^ and $ to
    ''' constrain the whole value. Appending "" turns a Nothing value into an empty string. The
    ''' pattern is built on every call, and an invalid pattern throws ArgumentException to the
    ''' caller.
    ''' </summary>
    Private Function ValidateRegEx(ByVal value As String, ByVal regEx As String) As Boolean
        Dim expr As Regex
        expr = New Regex(regEx)
        Dim regMatch As Match = expr.Match(value & "")
        Return regMatch.Success
    End Function
#End Region

#Region "private function"
    ''' <summary>
    ''' Used by ValidateRow. A CELL_VALIDATION entry for this exact row and column that lists plain
    ''' rules takes precedence; otherwise the rules of the structure item whose COL text equals the
    ''' letter apply. A cell entry carrying only formula rules does not block this fallback. Rule
    ''' names absent from the loaded rule set are dropped, and an empty list means no plain rules.
    ''' </summary>
    Private Function GetValidationRule(ByVal row As Integer, ByVal col As Integer) As List(Of ValidationRule)
        Dim colLetter As String = GetExcelColumnLetter(col)

        Dim ruleList As New List(Of ValidationRule)

        Dim cellVal As CellValidation = (From cv As CellValidation In _template.Structure.CellValidation Where cv.Column = colLetter And cv.Row = row).FirstOrDefault
        If cellVal IsNot Nothing AndAlso cellVal.ValidationRules IsNot Nothing AndAlso cellVal.ValidationRules.Count > 0 Then

            For Each rule As String In cellVal.ValidationRules
                'Get CELL_VALIDATION

                Dim vRule As ValidationRule = (From r In _template.ValidationRule.Rules Where r.Name = rule).FirstOrDefault
                If vRule IsNot Nothing Then
                    ruleList.Add(vRule)
                End If
            Next

            Return ruleList
        Else
            ' Get structure level
            Dim item As StructureItem = (From i In _template.Structure.Items Where i.Column = colLetter).FirstOrDefault
            If item IsNot Nothing Then
                If item.ValidationRules IsNot Nothing AndAlso item.ValidationRules.Count > 0 Then
                    For Each rule As String In item.ValidationRules
                        Dim vRule As ValidationRule = (From r In _template.ValidationRule.Rules Where r.Name = rule).FirstOrDefault
                        If vRule IsNot Nothing Then
                            ruleList.Add(vRule)
                        End If
                    Next

                End If
            End If

            Return ruleList
        End If
    End Function

    ''' <summary>
    ''' Used by ValidateCell. It does the same cell lookup as GetValidationRule but has no
    ''' structure-level fallback, so a cell without its own plain rules returns an empty list.
    ''' </summary>
    Private Function GetCellValidationRule(ByVal row As Integer, ByVal col As Integer) As List(Of ValidationRule)
        Dim colLetter As String = GetExcelColumnLetter(col)

        Dim ruleList As New List(Of ValidationRule)

        Dim cellVal As CellValidation = (From cv As CellValidation In _template.Structure.CellValidation Where cv.Column = colLetter And cv.Row = row).FirstOrDefault
        If cellVal IsNot Nothing AndAlso cellVal.ValidationRules IsNot Nothing AndAlso cellVal.ValidationRules.Count > 0 Then

            For Each rule As String In cellVal.ValidationRules
                'Get CELL_VALIDATION

                Dim vRule As ValidationRule = (From r In _template.ValidationRule.Rules Where r.Name = rule).FirstOrDefault
                If vRule IsNot Nothing Then
                    ruleList.Add(vRule)
                End If
            Next

        End If
        Return ruleList

    End Function

    ''' <summary>
    ''' Returns a fresh list holding the cell's formula rules, or an empty one; formula rules exist
    ''' only at cell level.
    ''' </summary>
    Private Function GetCellValidationFormula(ByVal row As Integer, ByVal col As Integer) As List(Of FormulaRule)
        Dim colLetter As String = GetExcelColumnLetter(col)

        Dim ruleList As New List(Of FormulaRule)

        Dim cellVal As CellValidation = (From cv As CellValidation In _template.Structure.CellValidation Where cv.Column = colLetter And cv.Row = row).FirstOrDefault
        If cellVal IsNot Nothing AndAlso cellVal.FormularValidateRules IsNot Nothing AndAlso cellVal.FormularValidateRules.Count > 0 Then


            For Each rule As FormulaRule In cellVal.FormularValidateRules
                ruleList.Add(rule)
            Next

            Return ruleList

        End If
        Return ruleList

    End Function

    ''' <summary>
    ''' Builds _template from the selected DOCUMENT and VALIDATION_RULES elements. Required
    ''' attributes are read with .Value directly, so a missing NAME, VERSION, EFFECTIVE_DATE or
    ''' END_DATE raises NullReferenceException. Dates must be exactly dd/MM/yyyy or ParseExact
    ''' throws; END_DATE may be empty, EFFECTIVE_DATE may not.
    ''' </summary>
    Private Sub ReadTemplate(ByVal templateName As String, ByVal measurementPeriod As DateTime)
        WriteTrace("ReadTemplate begin")

        Dim templateDocument As XElement = ReadTemplateDocument(templateName, measurementPeriod)
        _template.Information.Name = templateDocument.Attribute("NAME").Value
        _template.Information.Version = templateDocument.Attribute("VERSION").Value
        _template.Information.EffectiveDate = DateTime.ParseExact(templateDocument.Attribute("EFFECTIVE_DATE").Value, "dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture)
        If templateDocument.Attribute("END_DATE").Value <> "" Then
            _template.Information.EndDate = DateTime.ParseExact(templateDocument.Attribute("END_DATE").Value, "dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture)
        End If

        'Read Header
        Dim headerItems As XElement = (From d In templateDocument.Elements("HEADER")).FirstOrDefault
        ' Only the first HEADER element is read. Each child must have a NAME element and COL and
        ' ROW attributes, otherwise loading stops with ApplicationException.
        If headerItems Is Nothing Then
            Throw New ApplicationException("Could not find element HEADER")
        End If
        For Each headerItem As XElement In headerItems.Elements
            Dim hi As New Header
            If (From d In headerItem.Elements("NAME")).FirstOrDefault IsNot Nothing Then
                hi.ItemName = (From d In headerItem.Elements("NAME")).FirstOrDefault.Value
                WriteTrace("Header Item Name: " & (From d In headerItem.Elements("NAME")).FirstOrDefault.Value)
            Else
                Throw New ApplicationException("Header child element require Name element")
            End If
            If headerItem.Attribute("COL") IsNot Nothing Then
                hi.Position.Column = headerItem.Attribute("COL").Value
                WriteTrace("COL:" & headerItem.Attribute("COL").Value)
            Else
                Throw New ApplicationException("Header child element require COL attribute")
            End If
            If headerItem.Attribute("ROW") IsNot Nothing Then
                hi.Position.Row = headerItem.Attribute("ROW").Value
                WriteTrace("ROW:" & headerItem.Attribute("ROW").Value)
            Else
                Throw New ApplicationException("Header child element require ROW attribute")
            End If

            ' Header rules are stored as names only, without checking that they exist in the rule
            ' set.
            Dim validationRules As XElement = (From d In headerItem.Elements("VALIDATION_RULES")).FirstOrDefault
            If validationRules IsNot Nothing Then
                Dim rules As List(Of XElement) = validationRules.Elements("RULE").ToList
                For Each r As XElement In rules
                    hi.ValidationRules.Add(r.Value)
                    WriteTrace("Header Item Validation Rule: " & r.Value)
                Next
            End If

            _template.Header.Items.Add(hi)
        Next

        Dim [structure] As XElement = (From d In templateDocument.Elements("STRUCTURE")).FirstOrDefault
        ' START_ROW must be numeric and END_ROW numeric or "*". Both are optional and stored as
        ' text.
        If [structure] Is Nothing Then
            Throw New ApplicationException("Could not find element STRUCTURE")
        End If
        If [structure].Attribute("START_ROW") IsNot Nothing Then
            _template.Structure.RowStart = [structure].Attribute("START_ROW").Value
            WriteTrace("Structure.RowStart", _template.Structure.RowStart)
            If Not IsNumeric(_template.Structure.RowStart) Then
                Throw New ApplicationException("START_ROW attribute must be numeric")
            End If
        End If
        If [structure].Attribute("END_ROW") IsNot Nothing Then
            _template.Structure.RowEnd = [structure].Attribute("END_ROW").Value
            WriteTrace("Structure.RowEnd", _template.Structure.RowEnd)
            If (_template.Structure.RowEnd <> "*" AndAlso Not IsNumeric(_template.Structure.RowEnd)) Then
                Throw New ApplicationException("END_ROW attribute must be numeric or *")
            End If
        End If
        Dim items As List(Of XElement) = (From d In [structure].Elements("STRUCTURE_ITEM")).ToList()
        ' At least one STRUCTURE_ITEM is required.
        If items Is Nothing OrElse items.Count = 0 Then
            Throw New ApplicationException("Could not find element STRUCTURE_ITEM")
        End If

        WriteTrace("Structure Item")
        For Each i As XElement In items
            Dim itm As New StructureItem
            'Get Name
            If Not (From d In i.Elements("NAME")).FirstOrDefault Is Nothing Then
                ' i.<NAME>.Value is the text of the first NAME child.
                itm.Name = i.<NAME>.Value
                WriteTrace("Item Name", itm.Name)
            End If
            'Get Column
            If Not (From d In i.Elements("COL")).FirstOrDefault Is Nothing Then
                itm.Column = i.<COL>.Value
                ' GetItemNameByColumnNumber matches on ColumnNumber, while GetValidationRule
                ' matches on the Column letter text.
                itm.ColumnNumber = GetExcelColumnIndex(itm.Column)
                WriteTrace("Item Column", itm.Column)
                WriteTrace("Item ColumnNumber", itm.ColumnNumber)
            End If

            Dim ruleList As List(Of XElement) = (From v In i.Elements("VALIDATION_RULES").Elements("RULE")).ToList
            If ruleList IsNot Nothing AndAlso ruleList.Count > 0 Then
                For Each r In ruleList
                    itm.ValidationRules.Add(r.Value)
                    WriteTrace("Rule", r.Value)
                Next
            End If

            WriteTrace("")
            _template.Structure.Items.Add(itm)
        Next


        'Read Cell Validation
        Dim cellList As List(Of XElement) = (From d In templateDocument.Elements("CELL_VALIDATION").Elements("CELL")).ToList
        ' CELL_VALIDATION is optional. A CELL with a ROW must have a numeric one, and its rules
        ' are split into formula rules (TYPE="FORMULA") and plain rule names.
        If cellList IsNot Nothing AndAlso cellList.Count > 0 Then
            WriteTrace("Cell Validation")

            For Each c As XElement In cellList
                Dim cell As New CellValidation

                If Not (From d In c.Elements("NAME")).FirstOrDefault Is Nothing Then
                    cell.Name = c.<NAME>.Value
                    WriteTrace("Cell Name", cell.Name)
                End If

                If c.Attribute("ROW") IsNot Nothing Then
                    cell.Row = c.Attribute("ROW").Value
                    WriteTrace("Cell Row", cell.Row)
                    If Not IsNumeric(cell.Row) Then
                        Throw New ApplicationException("ROW attribute must be numeric")
                    End If

                End If
                If c.Attribute("COL") IsNot Nothing Then
                    cell.Column = c.Attribute("COL").Value
                    WriteTrace("Cell Column", cell.Column)
                End If

                Dim ruleList As List(Of XElement) = (From v In c.Elements("VALIDATION_RULES").Elements("RULE")).ToList
                If ruleList IsNot Nothing AndAlso ruleList.Count > 0 Then
                    For Each r In ruleList
                        ' A formula RULE takes its settings from its FORMULA, ROUND_DECIMAL and
                        ' RULE_ERR_MSG children. A missing child yields Nothing from the axis
                        ' property, which VB string comparison treats as empty, so
                        ' ValidateWithFormulaRule skips a rule with no FORMULA and compares
                        ' exactly when ROUND_DECIMAL is absent.
                        If r.Attribute("TYPE") IsNot Nothing AndAlso r.Attribute("TYPE").Value = "FORMULA" Then
                            Dim fr As New FormulaRule
                            If r.Elements("FORMULA") IsNot Nothing Then
                                fr.Formula = r.<FORMULA>.Value
                            End If
                            If r.Elements("ROUND_DECIMAL") IsNot Nothing Then
                                fr.DecimalRound = r.<ROUND_DECIMAL>.Value
                            End If
                            If r.Elements("RULE_ERR_MSG") IsNot Nothing Then
                                fr.RuleErrorMessage = r.<RULE_ERR_MSG>.Value
                            End If
                            cell.FormularValidateRules.Add(fr)


                        Else
                            ' A non-formula rule keeps only its element text, which is the rule
                            ' name.
                            cell.ValidationRules.Add(r.Value)
                            WriteTrace("Cell Rule", r.Value)

                        End If
                    Next
                End If


                _template.Structure.CellValidation.Add(cell)

                WriteTrace("")

            Next
        End If


        ' Rule definitions come from the rules version selected for the same measurement period,
        ' independent of which template version was chosen.
        Dim validationDoc As XElement = ReadValidationDocument(measurementPeriod)
        _template.ValidationRule.Information.Version = validationDoc.Attribute("VERSION").Value
        If validationDoc.Attribute("EFFECTIVE_DATE").Value <> "" Then
            _template.ValidationRule.Information.EffectiveDate = DateTime.ParseExact(validationDoc.Attribute("EFFECTIVE_DATE").Value, "dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture)
        End If
        If validationDoc.Attribute("END_DATE").Value <> "" Then
            _template.ValidationRule.Information.EndDate = DateTime.ParseExact(validationDoc.Attribute("END_DATE").Value, "dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture)
        End If

        ' Only direct RULE children of the selected VALIDATION_RULES element are read; absent
        ' attributes and children leave the rule's defaults in place.
        Dim validationRuleList As List(Of XElement) = (From d In validationDoc.Elements("RULE")).ToList
        If validationRuleList IsNot Nothing AndAlso validationRuleList.Count > 0 Then
            For Each re In validationRuleList
                Dim r As New ValidationRule
                If re.Attribute("NAME") IsNot Nothing Then
                    r.Name = re.Attribute("NAME").Value
                    WriteTrace("rule.Name: " & r.Name)
                End If

                If re.Attribute("DATA_TYPE") IsNot Nothing Then
                    r.DataType = re.Attribute("DATA_TYPE").Value
                    WriteTrace("rule.DataType: " & r.DataType)
                End If
                If re.Attribute("VALIDATE_ATTRIBUTE") IsNot Nothing Then
                    r.ValidateAttribute = re.Attribute("VALIDATE_ATTRIBUTE").Value
                End If
                If (From d In re.Elements("REGULAR_EXPRESSION")).FirstOrDefault IsNot Nothing Then
                    r.RegularExpression = (From d In re.Elements("REGULAR_EXPRESSION")).FirstOrDefault.Value
                    WriteTrace("rule.RegularExpression: " & r.RegularExpression)
                End If
                If (From d In re.Elements("RULE_ERR_MSG")).FirstOrDefault IsNot Nothing Then
                    r.RuleErrorMessage = (From d In re.Elements("RULE_ERR_MSG")).FirstOrDefault.Value
                    WriteTrace("rule.RuleErrorMessage: " & r.RuleErrorMessage)
                End If
                'MIN_VALUE
                If (From d In re.Elements("MIN_VALUE")).FirstOrDefault IsNot Nothing Then
                    r.MinValue = (From d In re.Elements("MIN_VALUE")).FirstOrDefault.Value
                    WriteTrace("rule.MinValue: " & r.MinValue)
                End If
                If (From d In re.Elements("MAX_VALUE")).FirstOrDefault IsNot Nothing Then
                    r.MaxValue = (From d In re.Elements("MAX_VALUE")).FirstOrDefault.Value
                    WriteTrace("rule.MaxValue: " & r.MaxValue)
                End If
                If (From d In re.Elements("MIN_LENGTH")).FirstOrDefault IsNot Nothing Then
                    r.MinLength = (From d In re.Elements("MIN_LENGTH")).FirstOrDefault.Value
                    WriteTrace("rule.MinLength: " & r.MinLength)
                End If
                If (From d In re.Elements("MAX_LENGTH")).FirstOrDefault IsNot Nothing Then
                    r.MaxLength = (From d In re.Elements("MAX_LENGTH")).FirstOrDefault.Value
                    WriteTrace("rule.MaxLength: " & r.MaxLength)
                End If
                If (From d In re.Elements("PRECISION")).FirstOrDefault IsNot Nothing Then
                    r.Precision = (From d In re.Elements("PRECISION")).FirstOrDefault.Value
                    WriteTrace("rule.Precision: " & r.Precision)
                End If
                If (From d In re.Elements("SCALE")).FirstOrDefault IsNot Nothing Then
                    r.Scale = (From d In re.Elements("SCALE")).FirstOrDefault.Value
                    WriteTrace("rule.Scale: " & r.Scale)
                End If

                If (From d In re.Elements("END_OF_MTH")).FirstOrDefault IsNot Nothing Then
                    ' END_OF_MTH is enabled only by the text "true" in any letter case; any other
                    ' text leaves it off.
                    If LCase((From d In re.Elements("END_OF_MTH")).FirstOrDefault.Value) = "true" Then
                        r.EndOfMonth = True
                    End If

                End If


                ' A VAL with both ID and NAME attributes gives a separate id and name. Otherwise
                ' its non-empty element text serves as both, so ID and NAME modes each match it. A
                ' VAL with neither is ignored.
                Dim valueList As List(Of XElement) = (From d In re.Elements("VAL")).ToList
                If valueList IsNot Nothing AndAlso valueList.Count > 0 Then
                    'ValidateAttribute
                    '<RULE NAME="R001" 
                    'VALIDATE_ATTRIBUTE="ID|NAME|ID+NAME">

                    For Each v As XElement In valueList
                        If v.Attribute("ID") IsNot Nothing AndAlso v.Attribute("NAME") IsNot Nothing Then
                            Dim pv As New PossibleValue
                            pv.Id = v.Attribute("ID").Value
                            pv.Name = v.Attribute("NAME").Value
                            r.ValueList.Add(pv)

                            WriteTrace("ValueList " & pv.Id & " " & pv.Name)
                        ElseIf v.Value <> "" Then
                            Dim pv As New PossibleValue
                            pv.Id = v.Value
                            pv.Name = v.Value
                            r.ValueList.Add(pv)
                            WriteTrace("ValueList " & pv.Id & " " & pv.Name)
                        End If
                    Next


                End If

                ' Rules are appended in file order, and lookups use FirstOrDefault by name, so
                ' when two rules share a name the first one applies.
                _template.ValidationRule.Rules.Add(r)

                WriteTrace("")
            Next
        End If

        WriteTrace("ReadTemplate end")

    End Sub

    ''' <summary>
    ''' Picks the template version for the measurement period. Candidates are the DOCUMENT elements
    ''' with the given NAME, sorted by Val(VERSION) descending, so "10" sorts above "9". If none
    ''' covers the period, the first in that order, the highest version, is used.
    ''' </summary>
    Private Function ReadTemplateDocument(ByVal templateName As String, ByVal measurementPeriod As DateTime) As XElement
        WriteTrace("ReadTemplateDocument begin")
        ' A DOCUMENT without a NAME or VERSION attribute throws while this query runs.
        Dim documents As List(Of XElement) = (From d In _templateDoc.Elements("DOCUMENTS").Elements("DOCUMENT") _
        Where d.Attribute("NAME").Value = templateName _
        Order By Val(d.Attribute("VERSION").Value) Descending).ToList

        If documents Is Nothing OrElse documents.Count = 0 Then
            Throw New ApplicationException("Could not get DOCUMENT element by NAME attribute")
        End If

        ' => Measurement Period >= effectivedate and enddate >= Measurementperiod
        ' Else latest
        Dim tmp As XElement = Nothing
        ' A document covers the period when the period is on or after EFFECTIVE_DATE and END_DATE
        ' is empty or on or after the period. An empty EFFECTIVE_DATE counts as today's date, so
        ' such a document covers only periods from today onward. Each covering document replaces
        ' the previous choice as the loop proceeds.
        For Each document As XElement In documents
            Dim effDateX As String = document.Attribute("EFFECTIVE_DATE").Value
            WriteTrace("effDateX", effDateX)
            Dim endDateX As String = document.Attribute("END_DATE").Value
            WriteTrace("endDateX", endDateX)

            Dim effDate As DateTime
            If effDateX <> "" Then
                effDate = DateTime.ParseExact(effDateX, "dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture)
            Else
                effDate = New DateTime(Now.Year, Now.Month, Now.Day)
            End If

            WriteTrace("effDate", effDate)
            If measurementPeriod >= effDate Then
                If endDateX = "" Then
                    tmp = document
                Else
                    Dim endDate As DateTime = DateTime.ParseExact(endDateX, "dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture)
                    If endDate >= measurementPeriod Then
                        tmp = document
                    End If
                End If
            End If
        Next

        If tmp Is Nothing Then
            WriteTrace("Could not get DOCUMENT element by EFFECTIVE_DATE and END_DATE, latest version will be applied")
            tmp = documents.Item(0)
        End If

        WriteTrace("Selected template is ")
        WriteTrace("NAME", tmp.Attribute("NAME").Value)
        WriteTrace("EFFECTIVE_DATE: ", tmp.Attribute("EFFECTIVE_DATE").Value)
        WriteTrace("END_DATE: ", tmp.Attribute("END_DATE").Value)
        WriteTrace("VERSION: ", tmp.Attribute("VERSION").Value)

        WriteTrace("ReadTemplateDocument end")
        Return tmp
    End Function

    ''' <summary>
    ''' Applies the same selection rule as ReadTemplateDocument to every VALIDATION_RULES element at
    ''' any depth of the rules file, with no filtering by name.
    ''' </summary>
    Private Function ReadValidationDocument(ByVal measurementPeriod As DateTime) As XElement
        WriteTrace("ReadValidationDocument begin")
        Dim documents As List(Of XElement) = (From d In _validationDoc.Descendants("VALIDATION_RULES") Order By Val(d.Attribute("VERSION").Value) Descending).ToList
        If documents Is Nothing OrElse documents.Count = 0 Then
            Throw New ApplicationException("Could not get <VALIDATION_RULES> element")
        End If

        Dim tmp As XElement = Nothing
        For Each document As XElement In documents
            Dim effDateX As String = document.Attribute("EFFECTIVE_DATE").Value
            WriteTrace("effDateX", effDateX)
            Dim endDateX As String = document.Attribute("END_DATE").Value
            WriteTrace("endDateX", endDateX)

            Dim effDate As DateTime
            If effDateX <> "" Then
                effDate = DateTime.ParseExact(effDateX, "dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture)
            Else
                effDate = New DateTime(Now.Year, Now.Month, Now.Day)
            End If

            WriteTrace("effDate", effDate)
            If measurementPeriod >= effDate Then
                If endDateX = "" Then
                    tmp = document
                Else
                    Dim endDate As DateTime = DateTime.ParseExact(endDateX, "dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture)
                    If endDate >= measurementPeriod Then
                        tmp = document
                    End If
                End If
            End If
        Next

        If tmp Is Nothing Then
            WriteTrace("Could not get VALIDATION_RULES element by EFFECTIVE_DATE and END_DATE, latest version will be applied")
            tmp = documents.Item(0)
        End If


        WriteTrace("ReadValidationDocument end")
        Return tmp
    End Function

#End Region

#Region "trace"

    ''' <summary>
    ''' Appends a line to the in-memory trace; nothing is written to disk or any output.
    ''' </summary>
    Private Sub WriteTrace(ByVal message As String)
        _sbTrace.AppendLine(message)
    End Sub

    ''' <summary>
    ''' Writes "key : value"; callers also pass dates and numbers, which are turned into text on the
    ''' way in.
    ''' </summary>
    Private Sub WriteTrace(ByVal key As String, ByVal value As String)
        _sbTrace.AppendLine(key & " : " & value)
    End Sub

    ''' <summary>
    ''' Returns the full trace gathered since the instance was created.
    ''' </summary>
    Public ReadOnly Property TraceLog() As String
        Get
            Return _sbTrace.ToString
        End Get
    End Property
#End Region

#Region "utility"
    ''' <summary>
    ''' Converts a 1-based column number to letters in bijective base 26. For 28, modulo 1 gives
    ''' "B", then dividend 1 gives modulo 0 and "A", producing "AB". Zero or negative input returns
    ''' an empty string.
    ''' </summary>
    Public Function GetExcelColumnLetter(ByVal columnNumber As Integer) As String
        Dim dividend As Integer = columnNumber
        Dim columnName As String = String.Empty
        Dim modulo As Integer
        While dividend > 0
            modulo = (dividend - 1) Mod 26
            columnName = Convert.ToChar(65 + modulo).ToString + columnName
            ' dividend minus modulo always leaves a fraction of 1/26 after dividing by 26, which
            ' CInt rounds down; for 28 this is 27/26, which becomes 1.
            dividend = CInt((dividend - modulo) / 26)
        End While
        Return columnName
    End Function

    ''' <summary>
    ''' Inverse of GetExcelColumnLetter, reading the letters left to right as base-26 digits with A
    ''' = 1: "AB" gives 1, then 1 * 26 + 2 = 28. The input is upper-cased first. An empty string
    ''' gives 0, and characters outside A to Z are not rejected but produce numbers that match no
    ''' column.
    ''' </summary>
    Public Function GetExcelColumnIndex(ByVal colLetter As String) As Integer
        colLetter = colLetter.ToUpper
        Dim sum As Integer = 0
        For i As Integer = 0 To colLetter.Length - 1
            sum *= 26
            Dim a As Integer = Asc("A") 'Make sure we subtract off the power of this value from the ascii code to get the index into value
            Dim asc_colletter As Integer = Asc(colLetter(i)) 'Get ascii for this specific letter
            sum += (asc_colletter - a) + 1
        Next

        Return sum
    End Function
#End Region

End Class
