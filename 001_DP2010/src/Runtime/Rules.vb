' Evaluates an ordered list of conditional formatting rules against one row of a DataTable and
' applies the winning rule's actions to a PowerPoint text box or table cell. Apply reads the field
' named by each rule's condition, compares it by the column's data type, and stops at the first
' rule whose condition holds. If no rule matches, it uses the otherwise rule instead. It copies
' only the flagged actions (back color, fore color, visibility) into a fresh Design.Rule and
' passes that to ExecuteRule, which changes the shape. BlankOnSave applies the otherwise actions
' without testing conditions, and ApplyNow, ApplyDate and ApplyDateTime turn "=NOW()" and
' "=DATE()" expressions with offsets into dates.
Imports Microsoft.Office.Interop

Namespace Runtime
Public Class Rules
    ''' <summary>
    ''' Selects how ExecuteRule and BlankOnSave find the target: Textbox uses the shape passed in,
    ''' Table uses the cell at OptionalRow, OptionalColumn of that shape's table.
    ''' </summary>
    Public Enum enumRuleShapeType
        Textbox
        Table
    End Enum

   

    ''' <summary>
    ''' Rules are tested in list order and the first one met wins. When InDesign is True, every
    ''' visibility action is forced to Visible = True, so nothing is hidden in design mode.
    ''' RowNumber and StartAtRow are both one-based and combine into a zero-based row index.
    ''' </summary>
    Public Shared Sub Apply(ByRef InDesign As Boolean, ByRef RuleShapeType As enumRuleShapeType, ByRef Shape As PowerPoint.Shape, ByRef OptionalRow As Integer, _
                           ByRef OptionalColumn As Integer, _
                           ByRef Rules As List(Of Design.Rule), ByRef OtherwiseRule As Design.Rule, _
                            ByRef DataTable As DataTable, ByRef RowNumber As Double, _
                            Optional ByRef StartAtRow As Double = 1.0)


        ' Holds only the actions to apply, copied from whichever rule is chosen; it is replaced
        ' with a new instance each time a rule is picked.
        Dim DoRule As Design.Rule = New Design.Rule
        ' Shared across iterations; since the loop exits as soon as it turns True, each later rule
        ' starts testing with it False.
        Dim RuleMet As Boolean

        ' With an empty rule list no condition is read and the otherwise rule, if any, is applied
        ' directly in the outer Else branch.
        If Rules.Count > 0 Then

            For Each Rule As Design.Rule In Rules
                With Rule
                    Try
                        'Create the field, evaluate expression that might be 1+1 to 2
                        'Look for fields [Name] or create the Field expression based on grouping


                        'Data IO added 10/19/2017
                        Dim FieldString As String = ""
                        ' With no DataTable no condition is evaluated, RuleMet stays False for
                        ' every rule, and the otherwise rule is applied after the loop.
                        If DataTable IsNot Nothing Then

                            ' Zero-based index is RowNumber + StartAtRow - 2; for example
                            ' RowNumber 3 with StartAtRow 1 reads index 2, the third row, and with
                            ' a 10-row table RowNumber 11 gives index 10, which fails this test.
                            If RowNumber - 1 + StartAtRow - 1 <= DataTable.Rows.Count - 1 Then
                                ' Appending "" turns a DBNull cell into an empty string, so IsNull
                                ' and "is empty" comparisons below see "" for missing data.
                                FieldString = DataTable.Rows(RowNumber - 1 + StartAtRow - 1)(.RuleCondition.Column) & ""
                            Else
                                Dim S As Exception
                                Try
                                    ' The row lies past the end of the table, so the otherwise
                                    ' rule's flagged actions are copied the same way as for a
                                    ' matched rule.
                                    If OtherwiseRule IsNot Nothing Then
                                        DoRule = New Design.Rule
                                        With OtherwiseRule
                                            If .RuleAction.SetBackColor = True Then
                                                DoRule.RuleAction.SetBackColor = True
                                                DoRule.RuleAction.BackColor = .RuleAction.BackColor
                                            End If
                                            If .RuleAction.SetForeColor = True Then
                                                DoRule.RuleAction.SetForeColor = True
                                                DoRule.RuleAction.ForeColor = .RuleAction.ForeColor
                                            End If
                                            If .RuleAction.SetVisibility = True Then
                                                DoRule.RuleAction.SetVisibility = True
                                                If InDesign = True Then
                                                    DoRule.RuleAction.Visible = True
                                                Else
                                                    DoRule.RuleAction.Visible = .RuleAction.Visible
                                                End If
                                            End If
                                        End With
                                    End If
                                    ' Leaving the loop with RuleMet still False sends control to
                                    ' the otherwise branch after the loop, so rows beyond the
                                    ' table get the otherwise actions and no later rule is tested.
                                    Exit For
                                Catch ex As Exception
                                    S = ex
                                End Try
                            End If


                            ' The comparison style is picked from the condition column's type as
                            ' classified by Design.Rule.RuleDataType; the condition's Value is
                            ' then read as that same type.
                            Select Case Rule.RuleDataType(DataTable.Columns(.RuleCondition.Column))

                                Case Design.Rule.enumRuleDataType.Numeric
                                    Dim FieldValueNumeric As Double
                                    Dim RuleValueNumeric As Double

                                    ' A field that is not numeric, including an empty one, stays
                                    ' at 0, so for example "abc" Equals "0" is met.
                                    If IsNumeric(FieldString) = True Then
                                        FieldValueNumeric = FieldString 'Since field string was made based on datax convert
                                    End If

                                    ' An empty condition value leaves RuleValueNumeric at 0.
                                    If .RuleCondition.Value <> "" Then 'XML Remove Condition value?
                                        ' A value written as [ColumnName] compares against another
                                        ' column of the same row rather than a literal; all
                                        ' brackets are stripped, so "[Price]" looks up column
                                        ' "Price".
                                        If (.RuleCondition.Value.ToString.StartsWith("[") And .RuleCondition.Value.ToString.EndsWith("]")) Then
                                            Dim S As String = .RuleCondition.Value.ToString
                                            S = S.Replace("[", "")
                                            S = S.Replace("]", "")
                                            ' If the referenced column does not exist the rule
                                            ' value stays 0.
                                            If DataTable.Columns.Contains(S) = True Then
                                                Dim Sb As Double
                                                Sb = DataTable.Rows(RowNumber - 1 + StartAtRow - 1)(S) & ""
                                                If IsNumeric(Sb) = True Then
                                                    RuleValueNumeric = Sb
                                                End If
                                            End If
                                        Else
                                            If IsNumeric(.RuleCondition.Value) = True Then
                                                RuleValueNumeric = .RuleCondition.Value 'Possible error
                                            End If
                                        End If

                                    End If

                                    ' IsNull ignores the numeric conversion and tests the raw
                                    ' field text, so a non-numeric but non-empty field is not
                                    ' null.
                                    Select Case .RuleCondition.Comparison

                                        Case Design.Rule.enumRuleComparison.Equals
                                            RuleMet = (FieldValueNumeric = RuleValueNumeric)
                                        Case Design.Rule.enumRuleComparison.LessThan
                                            RuleMet = (FieldValueNumeric < RuleValueNumeric)
                                        Case Design.Rule.enumRuleComparison.GreaterThan
                                            RuleMet = (FieldValueNumeric > RuleValueNumeric)
                                        Case Design.Rule.enumRuleComparison.LessThanOrEqualTo
                                            RuleMet = (FieldValueNumeric <= RuleValueNumeric)
                                        Case Design.Rule.enumRuleComparison.GreaterThanOrEqualTo
                                            RuleMet = (FieldValueNumeric >= RuleValueNumeric)
                                        Case Design.Rule.enumRuleComparison.IsNull
                                            RuleMet = (FieldString = "") 'If field value is "" then condition is met
                                    End Select

                                ' String comparisons are case-insensitive because both sides are
                                ' upper-cased before comparing.
                                Case Design.Rule.enumRuleDataType.String
                                    Dim FieldValueString As String
                                    Dim RuleValueString As String

                                    FieldValueString = FieldString
                                    RuleValueString = .RuleCondition.Value & "" 'Possible error

                                    FieldValueString = FieldValueString.ToUpper
                                    RuleValueString = RuleValueString.ToUpper

                                    ' Upper-casing happens before the bracket check, so the column
                                    ' name is taken from the upper-cased text, e.g. "[city]" looks
                                    ' up "CITY".
                                    If (RuleValueString.StartsWith("[") And RuleValueString.EndsWith("]")) Then
                                        Dim S As String = RuleValueString
                                        S = S.Replace("[", "")
                                        S = S.Replace("]", "")
                                        If DataTable.Columns.Contains(S) = True Then
                                            Dim Sa As String = DataTable.Rows(RowNumber - 1 + StartAtRow - 1)(S) & ""
                                            RuleValueString = Sa.ToUpper 'XML Error
                                        End If
                                    End If

                                    ' Comparison codes here are plain numbers 1 to 5 (equals,
                                    ' contains, begins with, ends with, is empty); any other code
                                    ' leaves RuleMet False. An empty rule value makes Contains,
                                    ' StartsWith and EndsWith true for any field.
                                    Select Case .RuleCondition.Comparison
                                        Case 1 'Equals
                                            RuleMet = (FieldValueString = RuleValueString)
                                        Case 2 'Contains
                                            RuleMet = (FieldValueString.Contains(RuleValueString))
                                        Case 3 'Begins with
                                            RuleMet = (FieldValueString.StartsWith(RuleValueString))
                                        Case 4 'Ends with
                                            RuleMet = (FieldValueString.EndsWith(RuleValueString))
                                        Case 5 'Is empty
                                            RuleMet = (FieldValueString = "")
                                    End Select

                                ' Only Equals is handled for Boolean columns; any other comparison
                                ' leaves RuleMet False.
                                Case Design.Rule.enumRuleDataType.Boolean
                                    Dim FieldValueboolean As Boolean
                                    Dim RuleValueboolean As Boolean

                                    ' Implicit conversion of the field text; text that does not
                                    ' convert to Boolean, such as "", raises an exception that the
                                    ' Catch below logs before the loop moves on to the next rule.
                                    FieldValueboolean = FieldString

                                    If .RuleCondition.Value <> "" Then
                                        If (.RuleCondition.Value.ToString.StartsWith("[") And .RuleCondition.Value.ToString.EndsWith("]")) Then
                                            Dim S As String = .RuleCondition.Value.ToString
                                            S = S.Replace("[", "")
                                            S = S.Replace("]", "")
                                            If DataTable.Columns.Contains(S) = True Then
                                                Dim Sb As Boolean
                                                Sb = DataTable.Rows(RowNumber - 1 + StartAtRow - 1)(S) & ""
                                                RuleValueboolean = Sb
                                            End If
                                        Else
                                            RuleValueboolean = .RuleCondition.Value
                                        End If
                                    Else
                                        ' An empty condition value is converted the same way as
                                        ' the field, so a failed conversion is likewise logged and
                                        ' the rule skipped.
                                        RuleValueboolean = .RuleCondition.Value
                                    End If

                                    Select Case .RuleCondition.Comparison

                                        Case Design.Rule.enumRuleComparison.Equals
                                            RuleMet = (FieldValueboolean = RuleValueboolean)

                                    End Select

                                ' The rule value starts at the fixed default below and is replaced
                                ' only when the condition value is non-empty.
                                Case Design.Rule.enumRuleDataType.Date

                                    ' The field text is converted implicitly; text that does not
                                    ' parse as a date throws and is handled by the Catch below
                                    ' like any other failed rule.
                                    Dim FieldValueDate As Date = FieldString 'XML Error
                                    Dim RuleValueDate As Date = New Date(630822816000000000) '1/1/2000

                                    If .RuleCondition.Value <> "" Then
                                        If (.RuleCondition.Value.ToString.StartsWith("[") And .RuleCondition.Value.ToString.EndsWith("]")) Then
                                            Dim S As String = .RuleCondition.Value.ToString
                                            S = S.Replace("[", "")
                                            S = S.Replace("]", "")
                                            If DataTable.Columns.Contains(S) = True Then
                                                Dim Sb As Date
                                                Sb = DataTable.Rows(RowNumber - 1 + StartAtRow - 1)(S) & ""
                                                RuleValueDate = Sb
                                            End If
                                        ' Prefix tests are case-insensitive; "=now()+5D" reaches
                                        ' ApplyNow, which applies the offset after the prefix.
                                        ElseIf .RuleCondition.Value.ToString.ToUpper.StartsWith("=NOW()") = True Then
                                            RuleValueDate = ApplyNow(.RuleCondition.Value.ToString)
                                        ElseIf .RuleCondition.Value.ToString.ToUpper.StartsWith("=DATE()") = True Then
                                            RuleValueDate = ApplyDate(.RuleCondition.Value.ToString)
                                        Else
                                            ' Any other text is converted implicitly as a literal
                                            ' date using the current culture's rules.
                                            RuleValueDate = (.RuleCondition.Value & "")
                                        End If

                                    End If


                                    ' Comparison uses the full Date value including time, so
                                    ' =NOW() based rules compare to the second while =DATE() based
                                    ' ones start at midnight.
                                    Select Case .RuleCondition.Comparison

                                        Case Design.Rule.enumRuleComparison.Equals
                                            RuleMet = FieldValueDate = RuleValueDate 'XML Error
                                        Case Design.Rule.enumRuleComparison.LessThan
                                            RuleMet = FieldValueDate < RuleValueDate 'XML Error
                                        Case Design.Rule.enumRuleComparison.GreaterThan
                                            RuleMet = FieldValueDate > RuleValueDate 'XML Error
                                        Case Design.Rule.enumRuleComparison.LessThanOrEqualTo
                                            RuleMet = FieldValueDate <= RuleValueDate 'XML Error
                                        Case Design.Rule.enumRuleComparison.GreaterThanOrEqualTo
                                            RuleMet = FieldValueDate >= RuleValueDate 'XML Error
                                        Case Design.Rule.enumRuleComparison.IsNull
                                            RuleMet = IsDBNull(FieldValueDate) 'XML Error
                                    End Select

                            End Select
                        End If

                        ' Only the actions whose Set flag is True are copied, so actions the
                        ' matched rule does not set leave the shape's current formatting alone.
                        If RuleMet = True Then
                            DoRule = New Design.Rule
                            With Rule
                                If .RuleAction.SetBackColor = True Then
                                    DoRule.RuleAction.SetBackColor = True
                                    DoRule.RuleAction.BackColor = .RuleAction.BackColor
                                End If
                                If .RuleAction.SetForeColor = True Then
                                    DoRule.RuleAction.SetForeColor = True
                                    DoRule.RuleAction.ForeColor = .RuleAction.ForeColor
                                End If
                                If .RuleAction.SetVisibility = True Then
                                    DoRule.RuleAction.SetVisibility = True
                                    If InDesign = True Then
                                        DoRule.RuleAction.Visible = True
                                    Else
                                        DoRule.RuleAction.Visible = .RuleAction.Visible
                                    End If
                                End If
                            End With
                        End If

                        ' First match wins: later rules in the list are not evaluated once one
                        ' condition holds.
                        If RuleMet = True Then Exit For

                    Catch ex As Exception
                        ' A rule that throws is logged and skipped; the loop continues with the
                        ' next rule, and RuleMet keeps its prior value.
                        LogMessageToFile("Warning error on rule (1): " & ex.Message)
                    End Try


                End With
            Next

            ' DoRule here holds the copy made from the matched rule; ExecuteRule receives only the
            ' action flags and values.
            If RuleMet = True Then
                ExecuteRule(DoRule, RuleShapeType, Shape, OptionalRow, OptionalColumn)
            Else
                ' No rule matched, the row was past the table, or every rule failed, so the
                ' otherwise rule's flagged actions are copied and applied.
                If OtherwiseRule IsNot Nothing Then
                    DoRule = New Design.Rule
                    With OtherwiseRule
                        If .RuleAction.SetBackColor = True Then
                            DoRule.RuleAction.SetBackColor = True
                            DoRule.RuleAction.BackColor = .RuleAction.BackColor
                        End If
                        If .RuleAction.SetForeColor = True Then
                            DoRule.RuleAction.SetForeColor = True
                            DoRule.RuleAction.ForeColor = .RuleAction.ForeColor
                        End If
                        If .RuleAction.SetVisibility = True Then
                            DoRule.RuleAction.SetVisibility = True
                            If InDesign = True Then
                                DoRule.RuleAction.Visible = True
                            Else
                                DoRule.RuleAction.Visible = .RuleAction.Visible
                            End If
                        End If
                    End With

                    ExecuteRule(DoRule, RuleShapeType, Shape, OptionalRow, OptionalColumn)

                End If

            End If
        Else 'No more rules perform otherwise rule if it exists

            ' Same copying as after the loop; with no otherwise rule and no rules the shape is
            ' left untouched.
            If OtherwiseRule IsNot Nothing Then
                DoRule = New Design.Rule
                With OtherwiseRule
                    If .RuleAction.SetBackColor = True Then
                        DoRule.RuleAction.SetBackColor = True
                        DoRule.RuleAction.BackColor = .RuleAction.BackColor
                    End If
                    If .RuleAction.SetForeColor = True Then
                        DoRule.RuleAction.SetForeColor = True
                        DoRule.RuleAction.ForeColor = .RuleAction.ForeColor
                    End If
                    If .RuleAction.SetVisibility = True Then
                        DoRule.RuleAction.SetVisibility = True
                        If InDesign = True Then
                            DoRule.RuleAction.Visible = True
                        Else
                            DoRule.RuleAction.Visible = .RuleAction.Visible
                        End If
                    End If
                End With

                ExecuteRule(DoRule, RuleShapeType, Shape, OptionalRow, OptionalColumn)

            End If
        End If

    End Sub
    ''' <summary>
    ''' Applies a rule's flagged actions to the target shape; any exception from the COM calls is
    ''' logged rather than passed to the caller.
    ''' </summary>
    Public Shared Sub ExecuteRule(ByRef DoRule As Design.Rule, ByRef RuleShapeType As enumRuleShapeType, ByRef Shape As PowerPoint.Shape, ByRef OptionalRow As Integer, ByRef OptionalColumn As Integer)

        With DoRule.RuleAction
            Try
                Dim NewShape As PowerPoint.Shape

                ' For Table the target is the cell's shape, so Cell(row, column) uses the
                ' one-based indexes the caller supplied.
                Select Case RuleShapeType
                    Case enumRuleShapeType.Textbox
                        NewShape = Shape
                    Case enumRuleShapeType.Table
                        NewShape = Shape.Table.Cell(OptionalRow, OptionalColumn).Shape
                End Select

                Dim Text As String = NewShape.TextFrame.TextRange.Text

                ' Evaluates as (NewShape Is Nothing) = False, i.e. proceed only when a target
                ' shape was found.
                If NewShape Is Nothing = False Then
                    If .SetBackColor = True Then
                        ' FromArgb unpacks the stored integer as ARGB; only R, G and B are used,
                        ' so any alpha part is dropped.
                        Dim objColor As System.Drawing.Color = System.Drawing.Color.FromArgb(.BackColor)
                        With NewShape
                            .Fill.Solid()
                            ' Fill.Solid is called first so the fill has a single color that the
                            ' RGB assignment below can set.
                            If .Fill.Visible <> Microsoft.Office.Core.MsoTriState.msoTrue Then .Fill.Visible = Microsoft.Office.Core.MsoTriState.msoTrue
                            ' RGB builds the Office color integer from the components (red +
                            ' green*256 + blue*65536); the value is written only when it differs
                            ' from the current one.
                            If .Fill.ForeColor.RGB <> RGB(objColor.R, objColor.G, objColor.B) Then .Fill.ForeColor.RGB = RGB(objColor.R, objColor.G, objColor.B)
                        End With
                    End If
                    ' Recolors the whole text range, so every run of text in the shape or cell
                    ' gets the same font color.
                    If .SetForeColor = True Then
                        Dim objColor As System.Drawing.Color = System.Drawing.Color.FromArgb(.ForeColor)
                        With NewShape
                            If .TextFrame.TextRange.Font.Color.RGB <> RGB(objColor.R, objColor.G, objColor.B) Then .TextFrame.TextRange.Font.Color.RGB = RGB(objColor.R, objColor.G, objColor.B)
                        End With
                    End If
                    If .SetVisibility = True Then

                        With NewShape
                            Try
                                ' The type is checked on the shape passed in, not on the cell; for
                                ' a table, hiding means blanking the cell text, and Visible = True
                                ' does not restore it.
                                If Shape.Type <> Microsoft.Office.Core.MsoShapeType.msoTable Then
                                    If .Visible <> DoRule.RuleAction.Visible Then .Visible = DoRule.RuleAction.Visible
                                ElseIf DoRule.RuleAction.Visible = False And Not .TextFrame.TextRange.Text = "" Then
                                    .TextFrame.TextRange.Text = ""
                                End If
                            Catch ex As NotImplementedException
                                ' When setting Visible is not supported, hiding falls back to
                                ' clearing the text; any other exception from the visibility step
                                ' is silently ignored.
                                If DoRule.RuleAction.Visible = False And Not .TextFrame.TextRange.Text = "" Then
                                    .TextFrame.TextRange.Text = ""
                                End If
                            Catch ex As Exception
                            End Try

                           
                        End With
                    End If
                End If
            Catch ex As Exception
                ' The same message as Apply uses, so failures from both methods look alike in the
                ' log file.
                LogMessageToFile("Warning error on rule (1): " & ex.Message)
            End Try

        End With


    End Sub

    ''' <summary>
    ''' Applies the otherwise rule's actions without testing any condition; DataTable and RowNumber
    ''' are not read. Unlike Apply, nothing at all is done when the rule list is empty, and
    ''' exceptions are not caught here.
    ''' </summary>
    Public Shared Sub BlankOnSave(ByVal InDesign As Boolean, ByVal RuleShapeType As enumRuleShapeType, ByVal Shape As PowerPoint.Shape, ByVal OptionalRow As Integer, _
                                  ByVal OptionalColumn As Integer, _
                                  ByVal Rules As List(Of Design.Rule), ByVal OtherwiseRule As Design.Rule, _
                                   ByRef DataTable As DataTable, ByVal RowNumber As Double)

        Dim DoRule As Design.Rule = New Design.Rule


        If Rules.Count > 0 Then

            ' The loop body ignores the current rule, so each pass rebuilds the same copy of the
            ' otherwise rule; the rule count only decides whether this runs.
            For Each Rule As Design.Rule In Rules

                ' With no otherwise rule DoRule stays the fresh Design.Rule created above, so the
                ' actions applied depend on that class's default flags.
                If OtherwiseRule IsNot Nothing Then
                    DoRule = New Design.Rule
                    With OtherwiseRule
                        If .RuleAction.SetBackColor = True Then
                            DoRule.RuleAction.SetBackColor = True
                            DoRule.RuleAction.BackColor = .RuleAction.BackColor
                        End If
                        If .RuleAction.SetForeColor = True Then
                            DoRule.RuleAction.SetForeColor = True
                            DoRule.RuleAction.ForeColor = .RuleAction.ForeColor
                        End If
                        If .RuleAction.SetVisibility = True Then
                            DoRule.RuleAction.SetVisibility = True
                            If InDesign = True Then
                                DoRule.RuleAction.Visible = True
                            Else
                                DoRule.RuleAction.Visible = .RuleAction.Visible
                            End If
                        End If
                    End With
                End If

            Next

            ' Same steps as ExecuteRule, except visibility is set directly for every shape type
            ' instead of blanking table text.
            With DoRule.RuleAction
                Dim NewShape As PowerPoint.Shape

                Select Case RuleShapeType
                    Case enumRuleShapeType.Textbox
                        NewShape = Shape
                    Case enumRuleShapeType.Table
                        NewShape = Shape.Table.Cell(OptionalRow, OptionalColumn).Shape
                End Select

                If NewShape Is Nothing = False Then

                    If .SetBackColor = True Then
                        Dim objColor As System.Drawing.Color = System.Drawing.Color.FromArgb(.BackColor)
                        With NewShape
                            .Fill.Solid()
                            If .Fill.Visible <> Microsoft.Office.Core.MsoTriState.msoTrue Then .Fill.Visible = Microsoft.Office.Core.MsoTriState.msoTrue
                            If .Fill.ForeColor.RGB <> RGB(objColor.R, objColor.G, objColor.B) Then .Fill.ForeColor.RGB = RGB(objColor.R, objColor.G, objColor.B)
                        End With
                    End If

                    If .SetForeColor = True Then
                        Dim objColor As System.Drawing.Color = System.Drawing.Color.FromArgb(.ForeColor)
                        With NewShape
                            If .TextFrame.TextRange.Font.Color.RGB <> RGB(objColor.R, objColor.G, objColor.B) Then .TextFrame.TextRange.Font.Color.RGB = RGB(objColor.R, objColor.G, objColor.B)
                        End With
                    End If

                    If .SetVisibility = True Then

                        With NewShape
                            Try
                                ' A table cell shape that cannot take Visible falls into the
                                ' NotImplementedException handler, which clears the text when
                                ' hiding.
                                If .Visible <> DoRule.RuleAction.Visible Then .Visible = DoRule.RuleAction.Visible
                            Catch ex As NotImplementedException
                                If DoRule.RuleAction.Visible = False And Not .TextFrame.TextRange.Text = "" Then
                                    .TextFrame.TextRange.Text = ""
                                End If
                            Catch ex As Exception
                            End Try
                        End With
                    End If

                End If

            End With

        End If


    End Sub

    ''' <summary>
    ''' Parses an offset like "+3D" after a prefix of the given length and adds it to d. Units are D
    ''' days, M months, Y years, H hours, N minutes, S seconds. Any text that does not fit this form
    ''' falls off the end and returns the default Date value.
    ''' </summary>
    Private Shared Function ApplyDateTime(ByVal t As String, ByVal d As DateTime, ByVal length As Integer) As Date

        ' The text must be longer than the prefix, so "=NOW()+" with no amount returns the default
        ' Date.
        If t.Length > length Then
            ' The sign is the last character of the prefix; for "=NOW()+3D" with length 7,
            ' Substring(6, 1) gives "+".
            Dim S As String = t.Substring(length - 1, 1)
            ' Drops the whole prefix, so "=NOW()+3D" leaves "3D" and "=DATE()-2M" (length 8)
            ' leaves "2M".
            Dim D1 As String = t.Remove(0, length)

            Dim isDay As Boolean
            Dim isMonth As Boolean
            Dim isYear As Boolean
            Dim isHour As Boolean
            Dim isMin As Boolean
            Dim isSeconds As Boolean

            ' Only the last character picks the unit, and N stands for minutes because M is
            ' already taken by months.
            If D1.EndsWith("D") = True Then
                isDay = True
            ElseIf D1.EndsWith("M") = True Then
                isMonth = True
            ElseIf D1.EndsWith("Y") = True Then
                isYear = True
            ElseIf D1.EndsWith("H") = True Then
                isHour = True
            ElseIf D1.EndsWith("N") = True Then
                isMin = True
            ElseIf D1.EndsWith("S") = True Then
                isSeconds = True
            End If

            ' DV is the amount without its unit letter, e.g. "3" from "3D"; decimals such as
            ' "1.5H" pass IsNumeric too.
            If isDay = True Or isMonth = True Or isYear = True Or isHour = True Or isMin = True Or isSeconds = True Then
                Dim DV As String = D1.Substring(0, D1.Length - 1)

                If IsNumeric(DV) = True Then
                    Dim N As Double = Convert.ToDouble(DV)

                    ' For "=NOW()-2M" the sign is "-", so N becomes -2 and the result is two
                    ' months earlier.
                    If S = "-" Then N = -N 'Negative

                    ' Any other character in the sign position returns the default Date instead of
                    ' an offset date.
                    If S = "+" Or S = "-" Then
                        If isDay = True Then
                            Return d.AddDays(N)  'This is to be added post load image to PPT then replace with new date/time
                        ElseIf isMonth = True Then
                            Return d.AddMonths(N)  'This is to be added post load image to PPT then replace with new date/time
                        ElseIf isYear = True Then
                            Return d.AddYears(N)  'This is to be added post load image to PPT then replace with new date/time
                        ElseIf isHour = True Then
                            Return d.AddHours(N)  'This is to be added post load image to PPT then replace with new date/time
                        ElseIf isMin = True Then
                            Return d.AddMinutes(N)  'This is to be added post load image to PPT then replace with new date/time
                        ElseIf isSeconds = True Then
                            Return d.AddSeconds(N)  'This is to be added post load image to PPT then replace with new date/time
                        End If
                    End If
                End If
            End If
        End If

    End Function

    ''' <summary>
    ''' Returns the current date and time, shifted when an offset follows; any exception, such as a
    ''' date pushed out of range, returns the default Date value.
    ''' </summary>
    Private Shared Function ApplyNow(ByVal t As String) As Date
        Try
            t = t.ToUpper

            ' Matching is done on the upper-cased text, so "=now()" behaves the same as "=NOW()".
            If t = "=NOW()" Then
                Return Now()
            Else
                ' Len("=NOW()+") is 7, so the sign is read at index 6 and the amount plus unit
                ' start at index 7.
                Return ApplyDateTime(t, Now, Len("=NOW()+"))
            End If

        Catch ex As Exception

        End Try

    End Function
    ''' <summary>
    ''' Like ApplyNow but based on today at midnight, so offsets of days, months or years give dates
    ''' with no time part.
    ''' </summary>
    Private Shared Function ApplyDate(ByVal t As String) As Date
        Try

            t = t.ToUpper

            If t = "=DATE()" Then
                Return Now().Date
            Else
                ' Len("=DATE()+") is 8; for "=DATE()+1D" the result is tomorrow at midnight, and
                ' hour, minute or second offsets count from midnight.
                Return ApplyDateTime(t, Now.Date, Len("=DATE()+"))
            End If


        Catch ex As Exception

        End Try
    End Function


End Class
End Namespace
