''' <summary>
''' The rules editor of the table dialog: a list of rules (checked = enabled), each a condition on
''' a column of the connection's data and what it changes (text color, fill color, visibility).
''' Rules is what the dialog reads and writes; Columns are the columns a condition can test.
''' </summary>
Public Class Rules

    ''' <summary>
    ''' The getter hands out this list itself, so the caller sees every edit at once, with no copy
    ''' to take back.
    ''' </summary>
    Private _Rules As New List(Of Design.Rule)
    ''' <summary>
    ''' True while code fills the controls, so the change events this raises do not write
    ''' half-filled values back into a rule.
    ''' </summary>
    Private _Loading As Boolean = False

    Public Property Rules() As List(Of Design.Rule)
        Get
            Return _Rules
        End Get
        Set(value As List(Of Design.Rule))
            ' The designer's resources hold no list, so Nothing stands for no rules.
            _Rules = If(value, New List(Of Design.Rule))
            ShowRules()
        End Set
    End Property

    ''' <summary>
    ''' Changing the columns calls ShowRule, which adds the selected rule's column back if the new
    ''' list lacks it.
    ''' </summary>
    Public WriteOnly Property Columns() As List(Of DataColumn)
        Set(value As List(Of DataColumn))
            ComboBoxColumn.Items.Clear()
            If value IsNot Nothing Then
                For Each c As DataColumn In value
                    ComboBoxColumn.Items.Add(c.ColumnName)
                Next
            End If
            ShowRule()
        End Set
    End Property

    Private Function SelectedRule() As Design.Rule
        ' Both ends are checked, so a list box out of step with _Rules yields Nothing rather than
        ' an index error.
        If ListBoxRules.SelectedIndex < 0 OrElse ListBoxRules.SelectedIndex >= _Rules.Count Then Return Nothing
        Return _Rules(ListBoxRules.SelectedIndex)
    End Function

    Private Function RuleText(ByVal Rule As Design.Rule) As String
        If Rule.Name <> "" Then Return Rule.Name
        ' An unnamed rule shows its 1-based place, so the third rule reads "Rule 3", and its label
        ' changes when it is moved.
        Return "Rule " & (_Rules.IndexOf(Rule) + 1)
    End Function

    Private Sub ShowRules(Optional ByVal Selected As Integer = 0)
        _Loading = True
        ListBoxRules.Items.Clear()
        For Each Rule As Design.Rule In _Rules
            ListBoxRules.Items.Add(RuleText(Rule), Rule.Enabled)
        Next
        ' The requested index is clamped: 5 with three rules selects index 2 and a negative one
        ' selects 0; with no rules nothing is selected and ShowRule turns the controls off.
        If ListBoxRules.Items.Count > 0 Then ListBoxRules.SelectedIndex = Math.Min(Math.Max(0, Selected), ListBoxRules.Items.Count - 1)
        _Loading = False
        ShowRule()
    End Sub

    ''' <summary>
    ''' Puts the selected rule into the controls; with none, the controls are off.
    ''' </summary>
    Private Sub ShowRule()
        Dim Rule As Design.Rule = SelectedRule()
        GroupBoxRule.Enabled = Rule IsNot Nothing
        ButtonRemove.Enabled = Rule IsNot Nothing
        If Rule Is Nothing Then Exit Sub
        _Loading = True
        TextBoxName.Text = Rule.Name
        CheckBoxOtherwise.Checked = Rule.Otherwise
        With Rule.RuleCondition
            ' A stored column that is not in the current list is added, so selecting it cannot
            ' fail and the rule keeps its column.
            If .Column <> "" AndAlso Not ComboBoxColumn.Items.Contains(.Column) Then ComboBoxColumn.Items.Add(.Column)
            ComboBoxColumn.SelectedItem = .Column
            ' The list follows Design.Rule.enumRuleComparison, which counts from 1.
            ComboBoxComparison.SelectedIndex = If(.Comparison >= 1 And .Comparison <= ComboBoxComparison.Items.Count, .Comparison - 1, 0)
            TextBoxValue.Text = If(.Value Is Nothing, "", .Value.ToString)
        End With
        With Rule.RuleAction
            CheckBoxSetForeColor.Checked = .SetForeColor
            ' -1 stands for no color; the button then shows the plain control color.
            ButtonForeColor.BackColor = If(.ForeColor = -1, SystemColors.Control, ColorTranslator.FromOle(.ForeColor))
            CheckBoxSetBackColor.Checked = .SetBackColor
            ButtonBackColor.BackColor = If(.BackColor = -1, SystemColors.Control, ColorTranslator.FromOle(.BackColor))
            CheckBoxSetVisibility.Checked = .SetVisibility
            CheckBoxVisible.Checked = .Visible
        End With
        _Loading = False
    End Sub

    ''' <summary>
    ''' Takes the controls' values into the selected rule.
    ''' </summary>
    Private Sub ReadRule()
        Dim Rule As Design.Rule = SelectedRule()
        ' Colors are not read here; ButtonColor_Click writes them straight into the rule.
        If _Loading OrElse Rule Is Nothing Then Exit Sub
        Rule.Name = TextBoxName.Text
        Rule.Otherwise = CheckBoxOtherwise.Checked
        With Rule.RuleCondition
            .Column = If(ComboBoxColumn.SelectedItem Is Nothing, "", ComboBoxColumn.SelectedItem.ToString)
            ' The inverse of the mapping in ShowRule: list index 0 is stored as comparison 1.
            .Comparison = ComboBoxComparison.SelectedIndex + 1
            .Value = TextBoxValue.Text
        End With
        With Rule.RuleAction
            .SetForeColor = CheckBoxSetForeColor.Checked
            .SetBackColor = CheckBoxSetBackColor.Checked
            .SetVisibility = CheckBoxSetVisibility.Checked
            .Visible = CheckBoxVisible.Checked
        End With
        ' _Loading is raised around the text update, so list events it may raise do not refill the
        ' controls during an edit.
        _Loading = True
        ListBoxRules.Items(ListBoxRules.SelectedIndex) = RuleText(Rule)
        _Loading = False
    End Sub

    Private Sub Control_Changed(ByVal sender As Object, ByVal e As EventArgs) Handles TextBoxName.TextChanged, CheckBoxOtherwise.CheckedChanged, ComboBoxColumn.SelectedIndexChanged, ComboBoxComparison.SelectedIndexChanged, TextBoxValue.TextChanged, CheckBoxSetForeColor.CheckedChanged, CheckBoxSetBackColor.CheckedChanged, CheckBoxSetVisibility.CheckedChanged, CheckBoxVisible.CheckedChanged
        ReadRule()
    End Sub

    Private Sub ListBoxRules_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles ListBoxRules.SelectedIndexChanged
        If Not _Loading Then ShowRule()
    End Sub

    Private Sub ListBoxRules_ItemCheck(ByVal sender As Object, ByVal e As ItemCheckEventArgs) Handles ListBoxRules.ItemCheck
        ' ItemCheck fires before the box changes, so the new state comes from NewValue rather than
        ' from the list.
        If Not _Loading AndAlso e.Index < _Rules.Count Then _Rules(e.Index).Enabled = (e.NewValue = CheckState.Checked)
    End Sub

    Private Sub ButtonAdd_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ButtonAdd.Click
        Dim Rule As New Design.Rule
        Rule.Enabled = True
        ' A new rule starts enabled, compares with Equals and tests the first listed column, if
        ' there is one.
        Rule.RuleCondition.Comparison = Design.Rule.enumRuleComparison.Equals
        If ComboBoxColumn.Items.Count > 0 Then Rule.RuleCondition.Column = ComboBoxColumn.Items(0).ToString
        _Rules.Add(Rule)
        ' The refreshed list selects the new last rule, so its settings appear for editing.
        ShowRules(_Rules.Count - 1)
    End Sub

    Private Sub ButtonRemove_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ButtonRemove.Click
        Dim i As Integer = ListBoxRules.SelectedIndex
        If i < 0 Then Exit Sub
        _Rules.RemoveAt(i)
        ' Selecting the same index shows the rule that moved up into that place; removing the last
        ' rule selects the new last one through the clamp in ShowRules.
        ShowRules(i)
    End Sub

    ''' <summary>
    ''' Rules are tested in list order, so order matters.
    ''' </summary>
    Private Sub MoveRule(ByVal Offset As Integer)
        Dim i As Integer = ListBoxRules.SelectedIndex
        ' A move past either end is ignored; for example, Up on the top rule does nothing.
        If i < 0 OrElse i + Offset < 0 OrElse i + Offset >= _Rules.Count Then Exit Sub
        Dim Rule As Design.Rule = _Rules(i)
        _Rules.RemoveAt(i)
        _Rules.Insert(i + Offset, Rule)
        ' The selection follows the moved rule to its new place.
        ShowRules(i + Offset)
    End Sub

    Private Sub ButtonUp_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ButtonUp.Click
        MoveRule(-1)
    End Sub

    Private Sub ButtonDown_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ButtonDown.Click
        MoveRule(1)
    End Sub

    ''' <summary>
    ''' Colors are kept as the host's RGB numbers (OLE colors).
    ''' </summary>
    Private Sub ButtonColor_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ButtonForeColor.Click, ButtonBackColor.Click
        Dim Rule As Design.Rule = SelectedRule()
        If Rule Is Nothing Then Exit Sub
        Dim Button As Button = CType(sender, Button)
        ColorDialog1.Color = Button.BackColor
        If ColorDialog1.ShowDialog = DialogResult.OK Then
            Button.BackColor = ColorDialog1.Color
            If Button Is ButtonForeColor Then
                ' Ticking the Set box raises CheckedChanged, and through ReadRule the rule's
                ' SetForeColor becomes True along with the new color.
                Rule.RuleAction.ForeColor = ColorTranslator.ToOle(ColorDialog1.Color)
                CheckBoxSetForeColor.Checked = True
            Else
                Rule.RuleAction.BackColor = ColorTranslator.ToOle(ColorDialog1.Color)
                CheckBoxSetBackColor.Checked = True
            End If
        End If
    End Sub

    Private Sub Rules_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        ' A form shown before any rules are assigned opens with the rule controls turned off.
        ShowRule()
    End Sub

End Class
