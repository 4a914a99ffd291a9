' Provides a dialog for editing a Google Sheets data connection. Assigning DataConnection copies
' the saved settings into form controls and private fields, then sets Loaded, which runs IsValid
' and Bind. Bind lists the available spreadsheets through the CData provider and reselects the
' saved one. The spreadsheet, range, header flag and refresh rate live in controls. The advanced
' options live only in fields and are edited through ConnectionOptions from ButtonAdvanced.
' Reading DataConnection builds a fresh connection from both sources, and OK closes with
' DialogResult.OK only when a spreadsheet is selected and a range is entered.
Imports DP2010.DataProvider
Public Class GoogleSheets
    ''' <summary>
    ''' Set only through the Loaded property, whose setter also revalidates and rebinds the form.
    ''' </summary>
    Private _loaded As Boolean = False
    ''' <summary>
    ''' Recomputed by IsValid whenever Loaded is set or the range text is validated.
    ''' </summary>
    Private _valid As Boolean = False

    Private _separator As String = vbTab
    ''' <summary>
    ''' Connection ID taken from the assigned connection and passed back unchanged when
    ''' DataConnection is read.
    ''' </summary>
    Private _id As Double
    ''' <summary>
    ''' Spreadsheet name waiting to be reselected by Bind. The SpreadSheet getter reads the combo
    ''' box instead, so storing a name here has no visible effect until Bind runs.
    ''' </summary>
    Private _spreadsheet As String
    Private _sheetid As String

    'Advanced parameters
    Private _ServerSideFirstRows As Double
    Private _AddRowNumbers As Boolean
    Private _DoNotRefreshBetween As Boolean
    Private _DoNotRefreshBetweenBegin As Double
    Private _DoNotRefreshBetweenEnd As Double
    Private _RemoveHTML As Boolean
    Private _RemoveLinefeeds As Boolean
    Private _SortData As Boolean
    Private _SortColumn1 As String
    Private _SortColumn2 As String
    Private _SortColumn3 As String

    ''' <summary>
    ''' Sort directions: "D" maps to the second entry of the options dialog's direction combo box,
    ''' and any other non-null value maps to the first.
    ''' </summary>
    Private _SortAD1 As String
    Private _SortAD2 As String
    Private _SortAD3 As String
    Private _SpecialRowSelection As Boolean
    Private _RowSelectionStartPosition As Double
    Private _RowSelectionNumberOfRows As Double
    Private _SpecialColumnSelection As Boolean
    Private _ColumnSelection As String
    Private _ColumnsRightToLeft As Boolean

    Private _Randomize As Boolean

    Private _FilterData As Boolean
    Private _FilterString As String

    Public Property DataConnection() As DataServer.DataConnection
        Get
            ' Every read builds a new connection at query level for the active presentation,
            ' reflecting whatever the controls and fields hold at that moment.
            Dim dc As DataServer.DataConnection = New DataServer.DataConnection(Globals.DataPoint.Application.ActivePresentation, _id, "", DP2010.DataServer.enumConnectionLevel.Query, -1)
            dc.Type = DP2010.DataServer.enumConnectionTypes.GoogleSheets


            dc.GoogleSheets.Spreadsheet = SpreadSheet
            dc.GoogleSheets.Range = Range
            dc.GoogleSheets.FirstRowContainsFieldNames = FirstRowContainsFieldNames


            ' RefreshContinuously is forced to True on every read; the setter never reads the
            ' stored value.
            dc.GoogleSheets.RefreshContinuously = True
            dc.GoogleSheets.RefreshRate = RefreshRate

            dc.GoogleSheets.ServerSideFirstRows = _ServerSideFirstRows
            dc.GoogleSheets.AddRowNumbers = _AddRowNumbers
            dc.GoogleSheets.DoNotRefreshBetween = _DoNotRefreshBetween
            dc.GoogleSheets.DoNotRefreshBetweenBegin = _DoNotRefreshBetweenBegin
            dc.GoogleSheets.DoNotRefreshBetweenEnd = _DoNotRefreshBetweenEnd
            dc.GoogleSheets.RemoveHTML = _RemoveHTML
            dc.GoogleSheets.RemoveLinefeeds = _RemoveLinefeeds
            dc.GoogleSheets.SortData = _SortData
            dc.GoogleSheets.SortColumn1 = _SortColumn1
            dc.GoogleSheets.SortColumn2 = _SortColumn2
            dc.GoogleSheets.SortColumn3 = _SortColumn3
            dc.GoogleSheets.SortAD1 = _SortAD1
            dc.GoogleSheets.SortAD2 = _SortAD2
            dc.GoogleSheets.SortAD3 = _SortAD3
            dc.GoogleSheets.SpecialRowSelection = _SpecialRowSelection
            dc.GoogleSheets.RowSelectionStartPosition = _RowSelectionStartPosition
            dc.GoogleSheets.RowSelectionNumberOfRows = _RowSelectionNumberOfRows
            dc.GoogleSheets.SpecialColumnSelection = _SpecialColumnSelection
            dc.GoogleSheets.ColumnSelection = _ColumnSelection
            dc.GoogleSheets.ColumnsRightToLeft = _ColumnsRightToLeft


            dc.GoogleSheets.Randomize = _Randomize

            dc.GoogleSheets.FilterData = _FilterData
            dc.GoogleSheets.FilterString = _FilterString

            Return dc
        End Get
        Set(ByVal value As DataServer.DataConnection)
            ' The ID is copied even when GoogleSheets is Nothing. In that case the controls and
            ' fields keep their previous values, and Loaded is still set afterwards.
            _id = value.ID
            If value.GoogleSheets IsNot Nothing Then
                ' Range and the other controls are filled before Loaded is set, so Bind applies
                ' its default range only when the saved range is empty. An out-of-range
                ' RefreshRate throws from the NumericUpDown before Loaded is reached.
                SpreadSheet = value.GoogleSheets.Spreadsheet
                Range = value.GoogleSheets.Range
                FirstRowContainsFieldNames = value.GoogleSheets.FirstRowContainsFieldNames

                RefreshRate = value.GoogleSheets.RefreshRate

                _ServerSideFirstRows = value.GoogleSheets.ServerSideFirstRows
                _AddRowNumbers = value.GoogleSheets.AddRowNumbers
                _DoNotRefreshBetween = value.GoogleSheets.DoNotRefreshBetween
                _DoNotRefreshBetweenBegin = value.GoogleSheets.DoNotRefreshBetweenBegin
                _DoNotRefreshBetweenEnd = value.GoogleSheets.DoNotRefreshBetweenEnd
                _RemoveHTML = value.GoogleSheets.RemoveHTML
                _RemoveLinefeeds = value.GoogleSheets.RemoveLinefeeds
                _SortData = value.GoogleSheets.SortData
                _SortColumn1 = value.GoogleSheets.SortColumn1
                _SortColumn2 = value.GoogleSheets.SortColumn2
                _SortColumn3 = value.GoogleSheets.SortColumn3
                _SortAD1 = value.GoogleSheets.SortAD1
                _SortAD2 = value.GoogleSheets.SortAD2
                _SortAD3 = value.GoogleSheets.SortAD3
                _SpecialRowSelection = value.GoogleSheets.SpecialRowSelection
                _RowSelectionStartPosition = value.GoogleSheets.RowSelectionStartPosition
                _RowSelectionNumberOfRows = value.GoogleSheets.RowSelectionNumberOfRows
                _SpecialColumnSelection = value.GoogleSheets.SpecialColumnSelection
                _ColumnSelection = value.GoogleSheets.ColumnSelection
                _ColumnsRightToLeft = value.GoogleSheets.ColumnsRightToLeft

                _Randomize = value.GoogleSheets.Randomize

                _FilterData = value.GoogleSheets.FilterData
                _FilterString = value.GoogleSheets.FilterString
            End If
            Loaded = True
        End Set
    End Property


    Public Property Loaded() As Boolean
        Get
            Return _loaded
        End Get
        Set(ByVal value As Boolean)
            ' Any assignment, True or False, revalidates and rebinds, which re-queries the
            ' spreadsheet list when an authentication file exists.
            _loaded = value
            IsValid()
            Bind()
        End Set
    End Property

    Public Property Valid() As Boolean
        Get
            Return _valid
        End Get
        Set(ByVal value As Boolean)
            _valid = value
        End Set
    End Property


    ''' <summary>
    ''' Valid becomes True only when the combo box has a selection and the range text is non-empty.
    ''' </summary>
    Private Sub IsValid()
        Dim tempbool As Boolean = False
        If SpreadSheet IsNot Nothing And Range IsNot Nothing Then
            If SpreadSheet.Length > 0 And Range.Length > 0 Then tempbool = True
        End If
        Valid = tempbool
    End Sub

    ''' <summary>
    ''' Exceptions are swallowed here, so a failed bind leaves the form as far as it got.
    ''' </summary>
    Private Sub Bind()
        Try
            ' Without an authentication file the list is not refreshed and keeps whatever items it
            ' already had.
            If System.IO.File.Exists(GoogleSheetsAuthenticationFile()) Then
                PopulateFiles()
            End If

            If Range = "" Then Range = "A1:Z100"

            ' The counter tracks each item's index. Example: items {"Budget","Sales"} with saved
            ' name "Sales" stop at counter 1, so index 1 is selected. If there is no match, the
            ' selection PopulateFiles made (the first item) stays.
            If _spreadsheet IsNot Nothing Then
                Dim counter As Integer
                For Each li As Object In ComboBoxSpreadsheets.Items
                    If CType(li, String) = _spreadsheet Then
                        ComboBoxSpreadsheets.SelectedIndex = counter
                        Exit For
                    End If

                    counter = counter + 1
                Next
            End If

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Clears the combo box, then fills it with the TABLE_NAME of every schema row whose TABLE_TYPE
    ''' is BASE TABLE. Any failure shows a message and leaves the list empty or partly filled.
    ''' </summary>
    Private Sub PopulateFiles()
        Try
            ComboBoxSpreadsheets.Items.Clear()

            Using conn As New CData.GoogleSheets.GoogleSheetsConnection(GoogleSheetsConnectionString())
            conn.RuntimeLicense = "YOUR_CDATA_RUNTIME_LICENSE"
            conn.Open()

            ' Step 1
            Dim tables As DataTable = conn.GetSchema("TABLES", Nothing)

            ' Step 2 
            Dim tablesType As String = "BASE TABLE"
            Dim tableDatas As DataRow() = tables.[Select]("TABLE_TYPE='" & tablesType & "'")
            Dim tableNameOrdinal As Integer = tables.Columns.IndexOf("TABLE_NAME")

            ' Step 3 
            Dim Tables2 As String() = New String(tableDatas.Length - 1) {}

            For i As Integer = 0 To tableDatas.Length - 1
                Dim currentTableName As String = DirectCast(tableDatas(i).ItemArray(tableNameOrdinal), String)
                ' The Contains check keeps repeated table names from appearing twice.
                If Not ComboBoxSpreadsheets.Items.Contains(currentTableName) Then ComboBoxSpreadsheets.Items.Add(currentTableName)

            Next
            End Using

            ' Selecting the first item makes SpreadSheet non-Nothing; Bind may then move the
            ' selection to the saved name.
            If ComboBoxSpreadsheets.Items.Count > 0 Then
                ComboBoxSpreadsheets.SelectedIndex = 0
            End If

        Catch ex As Exception
            Cursor.Current = Cursors.Default
            Me.UseWaitCursor = False
            MsgBox("Retrieving list of files failed. " + ex.Message, MsgBoxStyle.Exclamation, "DataPoint Standard")
        Finally
            Cursor.Current = Cursors.Default
            Me.UseWaitCursor = False
        End Try
    End Sub

    ''' <summary>
    ''' Returns the selected spreadsheet name, or Nothing when nothing is selected.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return SpreadSheet
    End Function

    Public Property SpreadSheet() As String
        Get
            ' Reads the live combo box selection rather than _spreadsheet, so the getter and
            ' setter are not symmetric.
            If ComboBoxSpreadsheets.SelectedIndex <> -1 Then
                Return CType(ComboBoxSpreadsheets.Items(ComboBoxSpreadsheets.SelectedIndex), String)
            Else
                Return Nothing
            End If

        End Get
        Set(ByVal value As String)
            _spreadsheet = value
        End Set
    End Property

    Public Property Range() As String
        Get
            Return TextBoxRange.Text
        End Get
        Set(ByVal value As String)
            TextBoxRange.Text = value
        End Set
    End Property

    Public Property FirstRowContainsFieldNames() As Boolean
        Get
            Return CheckBoxFirstRowContainsFieldNames.Checked
        End Get
        Set(ByVal value As Boolean)
            CheckBoxFirstRowContainsFieldNames.Checked = value
        End Set
    End Property

    ''' <summary>
    ''' The NumericUpDown works in Decimal. Assigning a value outside its Minimum to Maximum range
    ''' raises ArgumentOutOfRangeException.
    ''' </summary>
    Public Property RefreshRate() As Double
        Get
            Return CType(NumericUpDownRefreshRate.Value, Double)
        End Get
        Set(ByVal value As Double)
            NumericUpDownRefreshRate.Value = CType(value, Decimal)
        End Set
    End Property

    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        ' When the test fails the dialog stays open without any message.
        If TestConnection() Then
            DialogResult = DialogResult.OK
            Me.Close()
        End If
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub


    Private Sub TextfileConnection_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Me.Icon = My.Resources.ProductIcon
    End Sub

    ''' <summary>
    ''' Makes no remote call. It applies the same spreadsheet-and-range check as IsValid, and the
    ''' wait cursor is always restored in Finally.
    ''' </summary>
    Private Function TestConnection() As Boolean
        Try
            Cursor.Current = Cursors.WaitCursor
            Me.UseWaitCursor = True

            If SpreadSheet IsNot Nothing And Range IsNot Nothing Then
                If SpreadSheet.Length > 0 And Range.Length > 0 Then
                    ' No further test
                    Return True
                Else
                    Return False
                End If
            Else
                Return False
            End If

        Catch ex As Exception
            Cursor.Current = Cursors.Default
            Me.UseWaitCursor = False
            MsgBox("Test failed. " + ex.Message, MsgBoxStyle.Exclamation, "DataPoint Standard")
            Return False
        Finally
            Cursor.Current = Cursors.Default
            Me.UseWaitCursor = False
        End Try
    End Function


    ''' <summary>
    ''' Copies the stored advanced options into ConnectionOptions and loads the sheet's columns and
    ''' data so that dialog can offer sort columns. The fields are overwritten only when the dialog
    ''' returns OK, so Cancel keeps the old values.
    ''' </summary>
    Private Sub ButtonAdvanced_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonAdvanced.Click
        Dim co As New ConnectionOptions()

        co.ServerSideFirstRows = _ServerSideFirstRows
        co.AddRowNumbers = _AddRowNumbers
        co.DoNotRefreshBetween = _DoNotRefreshBetween
        co.DoNotRefreshBetweenBegin = _DoNotRefreshBetweenBegin
        co.DoNotRefreshBetweenEnd = _DoNotRefreshBetweenEnd
        co.RemoveHTML = _RemoveHTML
        co.RemoveLineFeeds = _RemoveLinefeeds
        co.SortData = _SortData
        co.SpecialRowSelection = _SpecialRowSelection
        co.RowSelectionStartPosition = _RowSelectionStartPosition
        co.RowSelectionNumberOfRows = _RowSelectionNumberOfRows
        co.SpecialColumnSelection = _SpecialColumnSelection
        co.ColumnSelection = _ColumnSelection
        co.ColumnsRightToLeft = _ColumnsRightToLeft
        co.RandomizeRows = _Randomize
        co.Filter = _FilterData
        co.FilterText = _FilterString

        Try
            Me.Cursor = Cursors.WaitCursor
            ' The provider is pointed at the spreadsheet and range currently shown in this form,
            ' not at the last saved connection.
            Dim dp As New DataProvider.GoogleSheets(Globals.DataPoint.Application.ActivePresentation, True, Nothing, "")

            dp.SpreadSheet = SpreadSheet
            dp.Range = Range

            co.Columns = dp.Columns()

            co.DataTable = dp.GetData()

            ' A saved sort column is reselected only if it still appears among the fetched
            ' columns. A column that has disappeared from the sheet silently loses its selection.
            If _SortColumn1 IsNot Nothing Then
                If co.ComboBoxSortColumn1.Items.Contains(_SortColumn1) Then
                    co.ComboBoxSortColumn1.SelectedItem = _SortColumn1
                End If
            End If
            If _SortColumn2 IsNot Nothing Then
                If co.ComboBoxSortColumn2.Items.Contains(_SortColumn2) Then
                    co.ComboBoxSortColumn2.SelectedItem = _SortColumn2
                End If
            End If
            If _SortColumn3 IsNot Nothing Then
                If co.ComboBoxSortColumn3.Items.Contains(_SortColumn3) Then
                    co.ComboBoxSortColumn3.SelectedItem = _SortColumn3
                End If
            End If

            ' Directions are restored by index rather than by value: "D" selects index 1, and any
            ' other non-null value selects index 0.
            If _SortAD1 IsNot Nothing Then
                If _SortAD1 = "D" Then
                    co.ComboBoxSortAD1.SelectedIndex = 1
                Else
                    co.ComboBoxSortAD1.SelectedIndex = 0
                End If
            End If
            If _SortAD2 IsNot Nothing Then
                If _SortAD2 = "D" Then
                    co.ComboBoxSortAD2.SelectedIndex = 1
                Else
                    co.ComboBoxSortAD2.SelectedIndex = 0
                End If
            End If
            If _SortAD3 IsNot Nothing Then
                If _SortAD3 = "D" Then
                    co.ComboBoxSortAD3.SelectedIndex = 1
                Else
                    co.ComboBoxSortAD3.SelectedIndex = 0
                End If
            End If

        Catch
            ' Without columns the saved sort is still handed over, so OK keeps it.
            co.SortColumn1 = _SortColumn1
            co.SortColumn2 = _SortColumn2
            co.SortColumn3 = _SortColumn3
            co.SortAD1 = _SortAD1
            co.SortAD2 = _SortAD2
            co.SortAD3 = _SortAD3
        Finally
            Me.Cursor = Cursors.Default
        End Try

        ' All advanced fields, including the sort settings, are taken from the dialog on OK,
        ' whether they came from the combo boxes or from the Catch branch.
        If co.ShowDialog() = Windows.Forms.DialogResult.OK Then
            _ServerSideFirstRows = co.ServerSideFirstRows
            _AddRowNumbers = co.AddRowNumbers
            _DoNotRefreshBetween = co.DoNotRefreshBetween
            _DoNotRefreshBetweenBegin = co.DoNotRefreshBetweenBegin
            _DoNotRefreshBetweenEnd = co.DoNotRefreshBetweenEnd
            _RemoveHTML = co.RemoveHTML
            _RemoveLinefeeds = co.RemoveLineFeeds
            _SortData = co.SortData
            _SortColumn1 = co.SortColumn1
            _SortColumn2 = co.SortColumn2
            _SortColumn3 = co.SortColumn3
            _SortAD1 = co.SortAD1
            _SortAD2 = co.SortAD2
            _SortAD3 = co.SortAD3
            _SpecialRowSelection = co.SpecialRowSelection
            _RowSelectionStartPosition = co.RowSelectionStartPosition
            _RowSelectionNumberOfRows = co.RowSelectionNumberOfRows
            _SpecialColumnSelection = co.SpecialColumnSelection
            _ColumnSelection = co.ColumnSelection
            _ColumnsRightToLeft = co.ColumnsRightToLeft
            _Randomize = co.RandomizeRows
            _FilterData = co.Filter
            _FilterString = co.FilterText
        End If

    End Sub


    Private Sub TextBoxSpreadSheetID_Validated(ByVal sender As System.Object, ByVal e As System.EventArgs)
        IsValid()
    End Sub

    Private Sub TextBoxSheet_Validated(ByVal sender As System.Object, ByVal e As System.EventArgs)
        IsValid()
    End Sub


    ''' <summary>
    ''' PopulateFiles handles its own errors with a "Retrieving list" message. The Catch here logs
    ''' and reports only failures raised outside it.
    ''' </summary>
    Private Sub ButtonAuthenticate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonAuthenticate.Click
        Try
            PopulateFiles()
            IsValid()
            SetControls()
        Catch ex As Exception
            LogMessageToFile("Failed to authenticate Google Sheets: " + ex.Message)
            MsgBox("Failed to authenticate Google Sheets: " + ex.Message, MsgBoxStyle.Exclamation, "DataPoint Standard")
        End Try
    End Sub

    ''' <summary>
    ''' Deletes the authentication file, empties the list and moves focus to the Authenticate
    ''' button. Valid is not recomputed here, so it keeps its last value until the range is next
    ''' validated or Loaded is set.
    ''' </summary>
    Private Sub ButtonRemoveAuth_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonRemoveAuth.Click
        Try
            If System.IO.File.Exists(GoogleSheetsAuthenticationFile()) Then
                System.IO.File.Delete(GoogleSheetsAuthenticationFile())
            End If
            ' The selection is cleared before the items, so SpreadSheet returns Nothing
            ' afterwards.
            ComboBoxSpreadsheets.SelectedIndex = -1
            ComboBoxSpreadsheets.Items.Clear()

            ButtonAuthenticate.Select()

            SetControls()
        Catch ex As Exception
            MsgBox("Failed to remove the authentication file: " + ex.Message, MsgBoxStyle.Exclamation, "DataPoint Standard")
        End Try
    End Sub

    ''' <summary>
    ''' The Remove button is enabled exactly when the authentication file exists; any error while
    ''' checking is ignored.
    ''' </summary>
    Private Sub SetControls()
        Try
            Dim strFile As String = GoogleSheetsAuthenticationFile()
            ButtonRemoveAuth.Enabled = System.IO.File.Exists(strFile)
        Catch
        End Try
    End Sub

    Private Sub TextBoxRange_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBoxRange.Validated
        IsValid()
    End Sub

    ''' <summary>
    ''' Widens the drop-down to fit the widest item and adds the scrollbar width when there are more
    ''' items than MaxDropDownItems. The width never shrinks below its current value. Example: width
    ''' 120, widest item 180 px, 10 items with MaxDropDownItems 8 and a 17 px scrollbar gives 197.
    ''' </summary>
    Private Sub ComboBoxSpreadsheets_DropDown(sender As Object, e As EventArgs) Handles ComboBoxSpreadsheets.DropDown
        Dim senderComboBox As ComboBox = DirectCast(sender, ComboBox)
        Dim maxWidth As Integer = senderComboBox.DropDownWidth
        Dim g As Graphics = senderComboBox.CreateGraphics()
        Dim comboFont As Font = senderComboBox.Font
        Dim vertScrollBarWidth As Integer = CInt(IIf(senderComboBox.Items.Count > senderComboBox.MaxDropDownItems, SystemInformation.VerticalScrollBarWidth, 0))
        Dim newWidth As Integer
        ' Each item is cast to String, matching the table names PopulateFiles adds.
        For Each s As String In DirectCast(sender, ComboBox).Items
            newWidth = CInt(g.MeasureString(s, comboFont).Width) + vertScrollBarWidth
            If maxWidth < newWidth Then
                maxWidth = newWidth
            End If
        Next
        g.Dispose()
        senderComboBox.DropDownWidth = maxWidth
    End Sub
End Class
