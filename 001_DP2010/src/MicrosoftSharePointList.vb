' A dialog for choosing a SharePoint list and its refresh and data options, which it packs into a
' DataConnection. Assigning DataConnection copies the connection settings into fields and
' controls. Its List step queries the server for list names when the list box is empty and selects
' one. Loaded and the list box's selection events run IsValid, which enables OK only while a list
' is selected. The Advanced button opens a ConnectionOptions dialog seeded from the fields and
' freshly fetched data, and copies the choices back on OK. Reading DataConnection builds a new
' object from the current fields and controls.
Imports System.Windows.Forms
Imports PowerPoint = Microsoft.Office.Interop.PowerPoint
Imports DP2010.DataServer
Imports ExcelInterop = Microsoft.Office.Interop.Excel
Imports DP2010.ConnectionUtilities

''' <summary>
''' The class drives form members such as OK_Button, ListBoxLists and the refresh controls, which
''' this code uses but does not declare.
''' </summary>
Public Class MicrosoftSharePointList
    ''' <summary>
    ''' Set only through the Loaded property, whose setter also recomputes validity.
    ''' </summary>
    Private _loaded As Boolean = False
    ''' <summary>
    ''' Mirrors whether OK is enabled; written only through the Valid property.
    ''' </summary>
    Private _valid As Boolean = False

    Private _server As String
    Private _username As String
    Private _password As String
    Private _SharePointOnline As String
    ''' <summary>
    ''' Taken from the incoming connection's ID and passed back unchanged when the DataConnection
    ''' getter builds a new connection.
    ''' </summary>
    Private _id As Double
    ''' <summary>
    ''' From here down, the fields hold advanced options that no control on this form shows; they
    ''' are edited only through the ConnectionOptions dialog in ButtonAdvanced_Click.
    ''' </summary>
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

    Public Property DataConnection As DataConnection
        Get
            ' Each read builds a fresh connection, so changes to the returned object do not flow
            ' back into the form. List, RefreshContinuously and RefreshRate come from the live
            ' controls, and everything else comes from fields. It also needs an active
            ' presentation in the host application.
            Return New DataServer.DataConnection(Globals.DataPoint.Application.ActivePresentation, _id, "", enumConnectionLevel.Query, -1) With {
                        .Type = enumConnectionTypes.MicrosoftSharePoint,
                        .MicrosoftSharePoint = New DataProvider.MicrosoftSharePoint With {
                            .Server = Server,
                            .Username = Username,
                            .Password = Password,
                            .SharePointOnline = SharePointOnline,
                            .List = List,
                            .RefreshContinuously = RefreshContinuously,
                            .RefreshRate = RefreshRate,
                            .ServerSideFirstRows = _ServerSideFirstRows,
                            .AddRowNumbers = _AddRowNumbers,
                            .DoNotRefreshBetween = _DoNotRefreshBetween,
                            .DoNotRefreshBetweenBegin = _DoNotRefreshBetweenBegin,
                            .DoNotRefreshBetweenEnd = _DoNotRefreshBetweenEnd,
                            .RemoveHTML = _RemoveHTML,
                            .RemoveLineFeeds = _RemoveLinefeeds,
                            .SortData = _SortData,
                            .SortColumn1 = _SortColumn1,
                            .SortColumn2 = _SortColumn2,
                            .SortColumn3 = _SortColumn3,
                            .SortAD1 = _SortAD1,
                            .SortAD2 = _SortAD2,
                            .SortAD3 = _SortAD3,
                            .SpecialRowSelection = _SpecialRowSelection,
                            .RowSelectionStartPosition = _RowSelectionStartPosition,
                            .RowSelectionNumberOfRows = _RowSelectionNumberOfRows,
                            .SpecialColumnSelection = _SpecialColumnSelection,
                            .ColumnSelection = _ColumnSelection,
                            .ColumnsRightToLeft = _ColumnsRightToLeft,
                            .Randomize = _Randomize,
                            .FilterData = _FilterData,
                            .FilterString = _FilterString
                        }
                    }
        End Get
        Set(value As DataConnection)
            ' The ID is copied even when the SharePoint settings are missing.
            _id = value.ID
            ' Without SharePoint settings, the fields and controls keep their current values, but
            ' Loaded is still set below.
            If Not value.MicrosoftSharePoint Is Nothing Then
                ' Server, credentials and the online flag must be set before List. The List setter
                ' uses them to query the server when the list box is still empty.
                Me.Server = value.MicrosoftSharePoint.Server
                Me.Username = value.MicrosoftSharePoint.Username
                Me.Password = value.MicrosoftSharePoint.Password
                Me.SharePointOnline = value.MicrosoftSharePoint.SharePointOnline
                ' This may contact the server, and it selects the saved list or falls back to the
                ' first one.
                Me.List = value.MicrosoftSharePoint.List
                Me.RefreshContinuously = value.MicrosoftSharePoint.RefreshContinuously
                Me.RefreshRate = value.MicrosoftSharePoint.RefreshRate
                Me._ServerSideFirstRows = value.MicrosoftSharePoint.ServerSideFirstRows
                Me._AddRowNumbers = value.MicrosoftSharePoint.AddRowNumbers
                Me._DoNotRefreshBetween = value.MicrosoftSharePoint.DoNotRefreshBetween
                Me._DoNotRefreshBetweenBegin = value.MicrosoftSharePoint.DoNotRefreshBetweenBegin
                Me._DoNotRefreshBetweenEnd = value.MicrosoftSharePoint.DoNotRefreshBetweenEnd
                Me._RemoveHTML = value.MicrosoftSharePoint.RemoveHTML
                Me._RemoveLinefeeds = value.MicrosoftSharePoint.RemoveLineFeeds
                Me._SortData = value.MicrosoftSharePoint.SortData
                Me._SortColumn1 = value.MicrosoftSharePoint.SortColumn1
                Me._SortColumn2 = value.MicrosoftSharePoint.SortColumn2
                Me._SortColumn3 = value.MicrosoftSharePoint.SortColumn3
                Me._SortAD1 = value.MicrosoftSharePoint.SortAD1
                Me._SortAD2 = value.MicrosoftSharePoint.SortAD2
                Me._SortAD3 = value.MicrosoftSharePoint.SortAD3
                Me._SpecialRowSelection = value.MicrosoftSharePoint.SpecialRowSelection
                Me._RowSelectionStartPosition = value.MicrosoftSharePoint.RowSelectionStartPosition
                Me._RowSelectionNumberOfRows = value.MicrosoftSharePoint.RowSelectionNumberOfRows
                Me._SpecialColumnSelection = value.MicrosoftSharePoint.SpecialColumnSelection
                Me._ColumnSelection = value.MicrosoftSharePoint.ColumnSelection
                Me._ColumnsRightToLeft = value.MicrosoftSharePoint.ColumnsRightToLeft
                Me._Randomize = value.MicrosoftSharePoint.Randomize
                Me._FilterData = value.MicrosoftSharePoint.FilterData
                Me._FilterString = value.MicrosoftSharePoint.FilterString
            End If
            ' Setting Loaded runs IsValid, so OK becomes enabled here if a list ended up selected.
            Me.Loaded = True
        End Set
    End Property

    Public Property Loaded() As Boolean
        Get
            Return Me._loaded
        End Get
        Set(ByVal value As Boolean)
            Me._loaded = value
            ' Recomputes validity whenever the loaded flag is written, whatever value is assigned.
            IsValid()
        End Set
    End Property

    Public Property Valid() As Boolean
        Get
            Return Me._valid
        End Get
        Set(ByVal value As Boolean)
            Me._valid = value
            ' The OK button is enabled exactly when the dialog is considered valid.
            OK_Button.Enabled = value
        End Set
    End Property

    Private Sub IsValid()
        ' This local shadows the field; the result is stored through the Valid property so the OK
        ' button is updated too.
        Dim _valid As Boolean = False

        ' Any selected list makes the dialog valid; no other setting is checked.
        If Me.ListBoxLists.SelectedIndex > -1 Then _valid = True

        Me.Valid = _valid
    End Sub

    ''' <summary>
    ''' Returns the selected list name, or Nothing when no list is selected.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return List
    End Function

    Public Property Server() As String
        Get
            Return Me._server
        End Get
        Set(ByVal value As String)
            Me._server = value
        End Set
    End Property

    Public Property Username() As String
        Get
            Return Me._username
        End Get
        Set(ByVal value As String)
            Me._username = value
        End Set
    End Property

    Public Property Password() As String
        Get
            Return Me._password
        End Get
        Set(ByVal value As String)
            Me._password = value
        End Set
    End Property

    Public Property SharePointOnline() As Boolean
        Get
            Return Me._SharePointOnline
        End Get
        Set(ByVal value As Boolean)
            Me._SharePointOnline = value
        End Set
    End Property

    Public Property List() As String
        Get
            ' The list name is read from the list box selection rather than from a field.
            If ListBoxLists.SelectedItem Is Nothing Then
                Return Nothing
            Else
                Return ListBoxLists.SelectedItem.ToString
            End If
        End Get
        Set(ByVal value As String)
            ' The server is queried only while the list box is empty, so setting List again later
            ' just reselects an entry without fetching again.
            If ListBoxLists.Items.Count = 0 Then
                Dim m As DataProvider.MicrosoftSharePoint = New DataProvider.MicrosoftSharePoint
                m.Server = Me._server
                m.Username = Me.Username
                m.Password = Me.Password
                m.SharePointOnline = Me.SharePointOnline
                ' Each name returned by the provider is logged and added in the order returned.
                For Each s As String In m.DataObjects()
                    modFunctions.LogMessageToFile("SharePoint Connection add object: " & s)
                    ListBoxLists.Items.Add(s)
                Next
            End If

            ' Loop through the items collection and set the selected item.
            For i As Integer = 0 To ListBoxLists.Items.Count - 1
                ' Selects the first entry whose text equals the requested name.
                If ListBoxLists.Items(i).ToString = value Then
                    ListBoxLists.SelectedIndex = i
                    Exit For
                End If
            Next

            ' Falls back to the first list when nothing matched. For example, a Nothing value or a
            ' name no longer on the server with lists A and B loaded selects A. Changing the
            ' selection raises SelectedIndexChanged, which reruns IsValid.
            If ListBoxLists.Items.Count > 0 AndAlso ListBoxLists.SelectedIndex = -1 Then
                ListBoxLists.SelectedIndex = 0
            End If
        End Set
    End Property

    Public Property RefreshContinuously() As Boolean
        Get
            Return RadioButtonDataRefreshContinuous.Checked
        End Get
        Set(ByVal value As Boolean)
            ' Both radio buttons are set explicitly, and their CheckedChanged handlers then update
            ' whether the rate box is enabled.
            RadioButtonDataRefreshOnlyOnce.Checked = Not value
            RadioButtonDataRefreshContinuous.Checked = value
        End Set
    End Property

    Public Property RefreshRate() As Double
        Get
            ' The control holds a Decimal, which is widened to Double here.
            Return NumericUpDownRefreshRate.Value
        End Get
        Set(ByVal value As Double)
            ' A value outside the control's Minimum and Maximum makes NumericUpDown throw
            ' ArgumentOutOfRangeException.
            NumericUpDownRefreshRate.Value = value
        End Set
    End Property

    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        ' Setting DialogResult lets the caller of ShowDialog see OK; Close then ends the modal
        ' loop.
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub ListBoxLists_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ListBoxLists.SelectedIndexChanged
        ' Keeps the OK button in step with the list selection.
        IsValid()
    End Sub

    Private Sub SetControls()
        ' The refresh rate can be edited only while continuous refresh is chosen.
        NumericUpDownRefreshRate.Enabled = RadioButtonDataRefreshContinuous.Checked
    End Sub

    Private Sub RadioButtonDataRefreshOnlyOnce_CheckedChanged(sender As Object, e As EventArgs) Handles RadioButtonDataRefreshOnlyOnce.CheckedChanged
        SetControls()
    End Sub

    Private Sub RadioButtonDataRefreshContinuous_CheckedChanged(sender As Object, e As EventArgs) Handles RadioButtonDataRefreshContinuous.CheckedChanged
        SetControls()
    End Sub

    Private Sub ExcelSheet_ContextMenuStripChanged(sender As Object, e As EventArgs) Handles Me.ContextMenuStripChanged
        ' Resets the form icon whenever the context menu strip changes.
        Me.Icon = My.Resources.ProductIcon
    End Sub

    Private Sub ButtonAdvanced_Click(sender As Object, e As EventArgs) Handles ButtonAdvanced.Click
        ' Any failure outside the inner fetch, including in the options dialog, is reported in a
        ' message box instead of being thrown.
        Try
            LogMessageToFile("ButtonAdvanced_Click 1 ")

            ' The options dialog is seeded with the current field values so that Cancel or an
            ' unchanged OK keeps them as they were.
            Dim f As New ConnectionOptions
            f.ServerSideFirstRows = Me._ServerSideFirstRows
            f.AddRowNumbers = Me._AddRowNumbers
            f.DoNotRefreshBetween = Me._DoNotRefreshBetween
            f.DoNotRefreshBetweenBegin = Me._DoNotRefreshBetweenBegin
            f.DoNotRefreshBetweenEnd = Me._DoNotRefreshBetweenEnd
            f.RemoveHTML = Me._RemoveHTML
            f.RemoveLineFeeds = Me._RemoveLinefeeds
            f.SortData = Me._SortData

            ' If fetching fails, the error is only logged and the options dialog still opens. The
            ' sort columns and directions are then handed over as saved.
            Try
                ' The wait cursor stays until the Finally block resets it, whether or not the
                ' fetch succeeds.
                Me.Cursor = Cursors.WaitCursor

                ' A separate provider instance uses the form's current server, credentials and
                ' selected list to load the data the options dialog works with.
                Dim mysql As DP2010.DataProvider.MicrosoftSharePoint = New DP2010.DataProvider.MicrosoftSharePoint
                mysql.SharePointOnline = Me.SharePointOnline
                mysql.Server = Me._server
                mysql.Username = Me.Username
                mysql.Password = Me.Password
                LogMessageToFile("ButtonAdvanced_Click 2 ")
                mysql.List = Me.List
                ' These options are handed over before GetData runs, so a failed fetch still
                ' leaves them in the dialog.
                f.SpecialRowSelection = Me._SpecialRowSelection
                f.RowSelectionStartPosition = Me._RowSelectionStartPosition
                f.RowSelectionNumberOfRows = Me._RowSelectionNumberOfRows
                f.SpecialColumnSelection = Me._SpecialColumnSelection
                f.ColumnSelection = Me._ColumnSelection
                f.ColumnsRightToLeft = Me._ColumnsRightToLeft
                f.RandomizeRows = Me._Randomize
                f.Filter = Me._FilterData
                f.FilterText = Me._FilterString

                LogMessageToFile("ButtonAdvanced_Click 3 ")
                ' This fetches the selected list's rows from the server; the row and column counts
                ' are logged next.
                Dim dt As DataTable = mysql.GetData()
                LogMessageToFile("ButtonAdvanced_Click 4 " & dt.Rows.Count & " " & dt.Columns.Count)
                f.DataTable = dt
                LogMessageToFile("ButtonAdvanced_Click 5 ")
                ' The saved sort columns below are selected only if the combo boxes already
                ' contain them after the data and columns are assigned. A saved column missing
                ' from the fetched data is therefore left unselected.
                f.Columns = mysql.Columns
                f.SortData = Me._SortData
                If Not Me._SortColumn1 Is Nothing Then
                    If f.ComboBoxSortColumn1.Items.Contains(Me._SortColumn1) Then
                        f.ComboBoxSortColumn1.SelectedItem = Me._SortColumn1
                    End If
                End If
                If Not Me._SortColumn2 Is Nothing Then
                    If f.ComboBoxSortColumn2.Items.Contains(Me._SortColumn2) Then
                        f.ComboBoxSortColumn2.SelectedItem = Me._SortColumn2
                    End If
                End If
                If Not Me._SortColumn3 Is Nothing Then
                    If f.ComboBoxSortColumn3.Items.Contains(Me._SortColumn3) Then
                        f.ComboBoxSortColumn3.SelectedItem = Me._SortColumn3
                    End If
                End If
                ' A saved direction of "D" selects index 1, and any other non-null value selects
                ' index 0. For example, "A" gives 0. When the value is Nothing, the combo box
                ' keeps its default.
                If Not Me._SortAD1 Is Nothing Then
                    If Me._SortAD1 = "D" Then
                        f.ComboBoxSortAD1.SelectedIndex = 1
                    Else
                        f.ComboBoxSortAD1.SelectedIndex = 0
                    End If
                End If
                If Not Me._SortAD2 Is Nothing Then
                    If Me._SortAD2 = "D" Then
                        f.ComboBoxSortAD2.SelectedIndex = 1
                    Else
                        f.ComboBoxSortAD2.SelectedIndex = 0
                    End If
                End If
                If Not Me._SortAD3 Is Nothing Then
                    If Me._SortAD3 = "D" Then
                        f.ComboBoxSortAD3.SelectedIndex = 1
                    Else
                        f.ComboBoxSortAD3.SelectedIndex = 0
                    End If
                End If
            Catch ex As Exception
                ' Without fetched data, the sort settings are passed through the dialog's
                ' properties rather than matched against combo box items.
                LogMessageToFile(ex.Message)
                f.SortColumn1 = Me._SortColumn1
                f.SortColumn2 = Me._SortColumn2
                f.SortColumn3 = Me._SortColumn3
                f.SortAD1 = Me._SortAD1
                f.SortAD2 = Me._SortAD2
                f.SortAD3 = Me._SortAD3
            Finally
                ' Restores the cursor on both the success and the failure path.
                Me.Cursor = Cursors.Default
            End Try

            LogMessageToFile("ButtonAdvanced_Click 6 ")
            ' Settings are copied back only on OK; Cancel discards every change made in the
            ' options dialog.
            If f.ShowDialog() = DialogResult.OK Then
                Me._ServerSideFirstRows = f.ServerSideFirstRows
                Me._AddRowNumbers = f.AddRowNumbers
                Me._DoNotRefreshBetween = f.DoNotRefreshBetween
                Me._DoNotRefreshBetweenBegin = f.DoNotRefreshBetweenBegin
                Me._DoNotRefreshBetweenEnd = f.DoNotRefreshBetweenEnd
                Me._RemoveHTML = f.RemoveHTML
                Me._RemoveLinefeeds = f.RemoveLineFeeds
                Me._SortData = f.SortData
                Me._SortColumn1 = f.SortColumn1
                Me._SortColumn2 = f.SortColumn2
                Me._SortColumn3 = f.SortColumn3
                Me._SortAD1 = f.SortAD1
                Me._SortAD2 = f.SortAD2
                Me._SortAD3 = f.SortAD3
                Me._SpecialRowSelection = f.SpecialRowSelection
                Me._RowSelectionStartPosition = f.RowSelectionStartPosition
                Me._RowSelectionNumberOfRows = f.RowSelectionNumberOfRows
                Me._SpecialColumnSelection = f.SpecialColumnSelection
                Me._ColumnSelection = f.ColumnSelection
                Me._ColumnsRightToLeft = f.ColumnsRightToLeft
                Me._Randomize = f.RandomizeRows
                Me._FilterData = f.Filter
                Me._FilterString = f.FilterText
            End If
            ' A form shown with ShowDialog is not disposed when it closes, so it is released
            ' explicitly here.
            f.Dispose()
        Catch ex As Exception
            ' The message names the product and shows only the exception text.
            MsgBox("Error: " & ex.Message, MsgBoxStyle.Exclamation, "DataPoint Standard")
        End Try
    End Sub

    Private Sub ExcelSheet_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            ' Any failure to load the icon is ignored so the form still opens.
            Me.Icon = My.Resources.ProductIcon
        Catch ex As Exception
        End Try
    End Sub

End Class
