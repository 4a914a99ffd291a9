''' <summary>
''' A query on a sheet of the connection's workbook: the sheet, an optional range, whether the
''' first row holds the field names, and how often to refresh. The sheets are read from the workbook.
''' </summary>
Public Class ExcelSheet

    Private _id As Double
    ' The provider's settings as handed in (its TagString), so that those this dialog does not
    ' show, the advanced options among them, are kept.
    Private _Saved As String = ""

    Public Property DataConnection() As DataServer.DataConnection
        Get
            ' Each read builds a new query from the stored id and the saved settings, read as a
            ' stored tag is read (after its five header lines), then the values of this dialog.
            Dim connection As New DataServer.DataConnection(Globals.DataPoint.Application.ActivePresentation, _id, "", enumConnectionLevel.Query, -1)
            connection.Type = enumConnectionTypes.Excel
            If _Saved <> "" Then connection.Excel.TagString = _id & vbLf & vbLf & vbLf & vbLf & vbLf & _Saved
            With connection.Excel
                .Filename = Filename
                .Sheet = Sheet
                .Range = Range
                .FirstRowFieldNames = FirstRowFieldNames
                .RefreshRate = RefreshRate
            End With
            Return connection
        End Get
        Set(value As DataServer.DataConnection)
            _id = value.ID
            ' Without settings of this type only the id is taken.
            If value.Excel IsNot Nothing Then
                _Saved = value.Excel.TagString
                Filename = value.Excel.Filename
                Sheet = value.Excel.Sheet
                Range = value.Excel.Range
                FirstRowFieldNames = value.Excel.FirstRowFieldNames
                RefreshRate = value.Excel.RefreshRate
            End If
        End Set
    End Property

#Region " Properties "

    Public Property Filename() As String
        Get
            Return TextBoxFilename.Text
        End Get
        Set(value As String)
            TextBoxFilename.Text = value
        End Set
    End Property

    Public Property Sheet() As String
        Get
            Return ComboBoxSheet.Text
        End Get
        Set(value As String)
            ComboBoxSheet.Text = value
        End Set
    End Property

    Public Property Range() As String
        Get
            Return TextBoxRange.Text
        End Get
        Set(value As String)
            TextBoxRange.Text = value
        End Set
    End Property

    Public Property FirstRowFieldNames() As Boolean
        Get
            Return CheckBoxFirstRowFieldNames.Checked
        End Get
        Set(value As Boolean)
            CheckBoxFirstRowFieldNames.Checked = value
        End Set
    End Property

    Public Property RefreshRate() As Double
        Get
            Return NumericUpDownRefreshRate.Value
        End Get
        Set(value As Double)
            ' A stored value outside the box's range is brought within it.
            NumericUpDownRefreshRate.Value = Math.Min(NumericUpDownRefreshRate.Maximum, Math.Max(NumericUpDownRefreshRate.Minimum, CDec(value)))
        End Set
    End Property

#End Region

    ''' <summary>
    ''' The message asking for the first required value left empty; "" when all are there.
    ''' </summary>
    Private Function MissingValue() As String
        If If(Sheet, "").Trim = "" Then Return "Select the sheet."
        Return ""
    End Function

    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        ' A required value left empty keeps the dialog open.
        Dim Missing As String = MissingValue()
        If Missing <> "" Then
            If _ProductCapabilities_ShowMessageBox Then MsgBox(Missing, MsgBoxStyle.Exclamation, _ProgramName)
            Exit Sub
        End If
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    ''' <summary>
    ''' The advanced options are the provider's own; they change only when that dialog returns OK.
    ''' </summary>
    Private Sub ButtonAdvanced_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonAdvanced.Click
        Dim Query As DataServer.DataConnection = DataConnection
        Dim Columns As List(Of String) = Nothing
        Try
            Cursor.Current = Cursors.WaitCursor
            Columns = Query.Excel.Columns()
        Catch ex As Exception
            ' Without the data the options open with no columns to sort on.
        Finally
            Cursor.Current = Cursors.Default
        End Try
        If ConnectionOptions.EditProviderOptions(Query.Excel, Columns) Then _Saved = Query.Excel.TagString
    End Sub

    Private Sub ExcelSheet_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        Me.Icon = My.Resources.ProductIcon
        ' The sheets are read from the workbook; one that cannot be read leaves the list empty.
        Try
            For Each SheetName As String In DataConnection.Excel.DataObjects()
                ComboBoxSheet.Items.Add(SheetName)
            Next
        Catch ex As Exception
        End Try
    End Sub

End Class
