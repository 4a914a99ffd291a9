''' <summary>
''' The cell format editor of the table dialog: a category (Design.Formatting.enumCellFormatType)
''' and its settings, with the sample value shown as it will be formatted. CellFormatting is
''' what the dialog reads and writes.
''' </summary>
Public Class Formatting

    ''' <summary>
    ''' The settings being edited. The Type decides which per-category formatter the controls read
    ''' and write. CellFormatting returns this same object, so the dialog's edits land in it
    ''' directly.
    ''' </summary>
    Private _CellFormatting As New Design.Formatting.CellFormatting
    ''' <summary>
    ''' Default sample, a Double, shown in LabelSample until SampleValue is set.
    ''' </summary>
    Private _SampleValue As Object = 12345.98
    ''' <summary>
    ''' True while ShowCellFormatting writes into the controls. Their change events fire then, and
    ''' ReadControls and the category handler return early so half-set controls are not read back.
    ''' </summary>
    Private _Loading As Boolean = False
    ''' <summary>
    ''' Its Formats fill ListBoxDateTimeFormat in enumeration order, and list index i is later
    ''' treated as key index i through IndexOfKey and GetKey, so the two orders must stay the same.
    ''' </summary>
    Private ReadOnly _DateTimeFormats As New Design.Formatting.DateTimeFormats
    ''' <summary>
    ''' Nothing until CurrencyFormats first runs.
    ''' </summary>
    Private _CurrencyFormats As Design.Formatting.CurrencyFormats

    Public Sub New()
        InitializeComponent()
        ' ShowCellFormatting and the category handler use the list's SelectedIndex and Type
        ' interchangeably. That holds only while the enum values run 0, 1, 2 in the order
        ' GetValues lists them.
        For Each t As Design.Formatting.enumCellFormatType In [Enum].GetValues(GetType(Design.Formatting.enumCellFormatType))
            ListBoxType.Items.Add(t.ToString)
        Next
        For Each de As DictionaryEntry In _DateTimeFormats.Formats
            ' Each item shows the key followed by the current time in that key's pattern, as a
            ' preview.
            ListBoxDateTimeFormat.Items.Add(de.Key & "  " & Now.ToString(de.Value))
        Next
        ' Showing a new CellFormatting also gives it its General formatter.
        ShowCellFormatting()
    End Sub

    Public Property CellFormatting() As Design.Formatting.CellFormatting
        Get
            Return _CellFormatting
        End Get
        Set(value As Design.Formatting.CellFormatting)
            ' Nothing is replaced by a fresh CellFormatting, so the editor never holds Nothing,
            ' and the controls are then refilled from it.
            _CellFormatting = If(value, New Design.Formatting.CellFormatting)
            ShowCellFormatting()
        End Set
    End Property

    ''' <summary>
    ''' The value the sample shows formatted.
    ''' </summary>
    Public Property SampleValue() As Object
        Get
            Return _SampleValue
        End Get
        Set(value As Object)
            _SampleValue = value
            ' Re-renders the sample with the current settings and leaves the settings untouched.
            ShowSample()
        End Set
    End Property

    ''' <summary>
    ''' The currency list holds every installed culture, so it is built on first use.
    ''' </summary>
    Private Function CurrencyFormats() As Design.Formatting.CurrencyFormats
        ' The first call also fills ComboBoxSymbol: a blank first item for no symbol, then each
        ' currency's display text. Later calls return the same instance and leave the items alone.
        If _CurrencyFormats Is Nothing Then
            _CurrencyFormats = New Design.Formatting.CurrencyFormats
            ComboBoxSymbol.Items.Clear()
            ComboBoxSymbol.Items.Add("")
            For Each de As DictionaryEntry In _CurrencyFormats.Currencies
                ComboBoxSymbol.Items.Add(de.Value)
            Next
        End If
        Return _CurrencyFormats
    End Function

    ''' <summary>
    ''' Puts the settings of CellFormatting into the controls and shows those of its category.
    ''' </summary>
    Private Sub ShowCellFormatting()
        ' Setting control values below raises their change events, and with this flag up those
        ' handlers return without writing back.
        _Loading = True
        With _CellFormatting
            ' A new CellFormatting is General without its formatter; setting Type creates it.
            If .Type = Design.Formatting.enumCellFormatType.General AndAlso .CellFormattingGeneral Is Nothing Then .Type = Design.Formatting.enumCellFormatType.General
            ' The category list follows the enum order, so the Type value doubles as the list
            ' index.
            ListBoxType.SelectedIndex = .Type
            Select Case .Type
                Case Design.Formatting.enumCellFormatType.Number
                    ' NumericUpDown.Value rejects a number outside the box's Minimum and Maximum,
                    ' so a stored DecimalPlaces must lie in that range.
                    NumericUpDownDecimalPlaces.Value = .CellFormattingNumber.DecimalPlaces
                    CheckBoxUse1000Separator.Checked = .CellFormattingNumber.Use1000Separator
                    CheckBoxUseParenthesis.Checked = .CellFormattingNumber.UseParenthesisForNegativeValues
                Case Design.Formatting.enumCellFormatType.Currency
                    NumericUpDownDecimalPlaces.Value = .CellFormattingCurrency.DecimalPlaces
                    CheckBoxUseParenthesis.Checked = .CellFormattingCurrency.UseParenthesisForNegativeValues
                    ' Calling CurrencyFormats fills the symbol list before the item is selected. A
                    ' code with no display text comes back as Nothing and selects the blank item.
                    ComboBoxSymbol.SelectedItem = If(CurrencyFormats.CodeToDisplay(.CellFormattingCurrency.SymbolCulture), "")
                Case Design.Formatting.enumCellFormatType.Percentage
                    NumericUpDownDecimalPlaces.Value = .CellFormattingPercentage.DecimalPlaces
                Case Design.Formatting.enumCellFormatType.DateTime
                    ' A Nothing format is looked up as "". A key not in Formats gives -1, which
                    ' clears the selection.
                    ListBoxDateTimeFormat.SelectedIndex = _DateTimeFormats.Formats.IndexOfKey(If(.CellFormattingDateTime.Format, ""))
                Case Design.Formatting.enumCellFormatType.Custom
                    TextBoxCustomFormat.Text = .CellFormattingCustom.Format
            End Select
        End With
        ' Cleared before SetControls and ShowSample, neither of which writes settings.
        _Loading = False
        SetControls()
        ShowSample()
    End Sub

    ''' <summary>
    ''' Shows the controls that belong to the selected category.
    ''' </summary>
    Private Sub SetControls()
        Dim t As Design.Formatting.enumCellFormatType = _CellFormatting.Type
        ' Decimal places apply to Number, Currency and Percentage, and the other categories hide
        ' them.
        Dim Numeric As Boolean = t = Design.Formatting.enumCellFormatType.Number Or t = Design.Formatting.enumCellFormatType.Currency Or t = Design.Formatting.enumCellFormatType.Percentage
        LabelDecimalPlaces.Visible = Numeric
        NumericUpDownDecimalPlaces.Visible = Numeric
        CheckBoxUse1000Separator.Visible = t = Design.Formatting.enumCellFormatType.Number
        CheckBoxUseParenthesis.Visible = t = Design.Formatting.enumCellFormatType.Number Or t = Design.Formatting.enumCellFormatType.Currency
        LabelSymbol.Visible = t = Design.Formatting.enumCellFormatType.Currency
        ComboBoxSymbol.Visible = t = Design.Formatting.enumCellFormatType.Currency
        LabelDateTimeFormat.Visible = t = Design.Formatting.enumCellFormatType.DateTime
        ListBoxDateTimeFormat.Visible = t = Design.Formatting.enumCellFormatType.DateTime
        LabelCustomFormat.Visible = t = Design.Formatting.enumCellFormatType.Custom
        TextBoxCustomFormat.Visible = t = Design.Formatting.enumCellFormatType.Custom
    End Sub

    Private Sub ShowSample()
        Dim Value As Object = _SampleValue
        ' Called after every change, so the label follows the settings as they stand.
        LabelSample.Text = _CellFormatting.FormatValue(Value)
    End Sub

    ''' <summary>
    ''' Takes the controls' values into the formatter of the current category.
    ''' </summary>
    Private Sub ReadControls()
        ' While ShowCellFormatting fills the controls, only some hold the new values, and reading
        ' them then would overwrite stored settings.
        If _Loading Then Exit Sub
        With _CellFormatting
            Select Case .Type
                Case Design.Formatting.enumCellFormatType.Number
                    ' Only the formatter of the current category is written, and the others keep
                    ' whatever they held.
                    .CellFormattingNumber.DecimalPlaces = NumericUpDownDecimalPlaces.Value
                    .CellFormattingNumber.Use1000Separator = CheckBoxUse1000Separator.Checked
                    .CellFormattingNumber.UseParenthesisForNegativeValues = CheckBoxUseParenthesis.Checked
                Case Design.Formatting.enumCellFormatType.Currency
                    .CellFormattingCurrency.DecimalPlaces = NumericUpDownDecimalPlaces.Value
                    .CellFormattingCurrency.UseParenthesisForNegativeValues = CheckBoxUseParenthesis.Checked
                    ' When DisplayToCode gives Nothing, for the blank item or other text, "" is
                    ' stored.
                    .CellFormattingCurrency.SymbolCulture = If(CurrencyFormats.DisplayToCode(ComboBoxSymbol.Text), "")
                Case Design.Formatting.enumCellFormatType.Percentage
                    .CellFormattingPercentage.DecimalPlaces = NumericUpDownDecimalPlaces.Value
                Case Design.Formatting.enumCellFormatType.DateTime
                    ' With no row selected the previous format is kept; otherwise the row index is
                    ' taken as the index of its key in Formats.
                    If ListBoxDateTimeFormat.SelectedIndex >= 0 Then .CellFormattingDateTime.Format = _DateTimeFormats.Formats.GetKey(ListBoxDateTimeFormat.SelectedIndex)
                Case Design.Formatting.enumCellFormatType.Custom
                    .CellFormattingCustom.Format = TextBoxCustomFormat.Text
            End Select
        End With
        ' The sample is redrawn after every write.
        ShowSample()
    End Sub

    ''' <summary>
    ''' A new category starts from its defaults.
    ''' </summary>
    Private Sub ListBoxType_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles ListBoxType.SelectedIndexChanged
        ' Reselecting the current category exits here, so its settings are not reset to defaults.
        ' So does an event raised while loading or a cleared selection.
        If _Loading OrElse ListBoxType.SelectedIndex < 0 OrElse ListBoxType.SelectedIndex = _CellFormatting.Type Then Exit Sub
        ' The list index is assigned as the enum value.
        _CellFormatting.Type = ListBoxType.SelectedIndex
        ' DateTime starts at key "01" of the date formats, which ShowCellFormatting then selects
        ' in the list.
        If _CellFormatting.Type = Design.Formatting.enumCellFormatType.DateTime Then _CellFormatting.CellFormattingDateTime.Format = "01"
        ' Custom starts with an empty pattern.
        If _CellFormatting.Type = Design.Formatting.enumCellFormatType.Custom Then _CellFormatting.CellFormattingCustom.Format = ""
        ' Refills the controls from the new category's values and switches which controls are
        ' visible.
        ShowCellFormatting()
    End Sub

    ''' <summary>
    ''' Every settings control shares this handler, so one change re-reads all controls of the
    ''' current category.
    ''' </summary>
    Private Sub Control_Changed(ByVal sender As Object, ByVal e As EventArgs) Handles NumericUpDownDecimalPlaces.ValueChanged, CheckBoxUse1000Separator.CheckedChanged, CheckBoxUseParenthesis.CheckedChanged, ComboBoxSymbol.SelectedIndexChanged, ListBoxDateTimeFormat.SelectedIndexChanged, TextBoxCustomFormat.TextChanged
        ReadControls()
    End Sub

End Class
