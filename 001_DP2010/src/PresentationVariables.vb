''' <summary>
''' A dialog for editing name/value variables in a grid bound to a DataTable, closing with OK or
''' Cancel. Setting Variables rebuilds the table, binds the grid, splits its width between the two
''' columns and loads one row per key; reading it collects the rows back. The table exists only
''' after Variables is set, so the getter, NewName and the add button need that assignment first.
''' Setting AskAtOpening to True makes the dialog value-only: the checkbox and the add and remove
''' buttons are hidden, names cannot be edited, and when the form is shown it starts editing the
''' first value.
''' </summary>
Public Class PresentationVariables
    Private dt As DataTable
    Private list As New List(Of NameValue)
    Private _GoIntoEditMode As Boolean = False

    Public Property Variables() As Specialized.NameValueCollection
        Get
            Dim col As New Specialized.NameValueCollection
            For Each row As DataRow In dt.Rows
                ' Rows whose name is empty or null are skipped, since appending "" turns a null
                ' into an empty string. If two rows share a name, NameValueCollection.Add keeps
                ' both values under that one key.
                If row(0) & "" <> "" Then
                    col.Add(row(0), row(1) & "")
                End If
            Next
            Return col
        End Get
        Set(ByVal value As Specialized.NameValueCollection)
            dt = New DataTable

            With dt
                .Columns.Add("Variable")
                .Columns.Add("Value")
            End With

            DataGridViewVariables.DataSource = dt

            DataGridViewVariables.Columns(0).DataPropertyName = "Variable"
            DataGridViewVariables.Columns(1).DataPropertyName = "Value"

            ' Each column gets half of the width left after the row headers, minus 2. For example,
            ' a grid 400 wide with 40-wide headers gives (360 / 2) - 2 = 178 for each column.
            DataGridViewVariables.Columns(0).Width = (((DataGridViewVariables.Width - DataGridViewVariables.RowHeadersWidth) / 2) - 2)
            DataGridViewVariables.Columns(1).Width = DataGridViewVariables.Columns(0).Width

            For Each key As String In value.Keys
                Dim row As DataRow = dt.NewRow
                row(0) = key
                ' Only the first value of a key with several values is kept.
                row(1) = value.GetValues(key)(0)
                dt.Rows.Add(row)
            Next
        End Set
    End Property

    Public Property AskAtOpening() As Boolean
        Get
        End Get
        Set(ByVal value As Boolean)
            If value Then
                CheckBoxAskVariables.Visible = False
                ButtonAdd.Visible = False
                ButtonRemove.Visible = False
                With DataGridViewVariables
                    .AllowUserToAddRows = False
                    .AllowUserToDeleteRows = False
                    .Columns(0).ReadOnly = True
                End With
                _GoIntoEditMode = True
                ' The form shrinks by the height of the hidden checkbox, so no blank strip is left
                ' where it was.
                Me.Height = Me.Height - (CheckBoxAskVariables.Height + 0)
            End If
        End Set
    End Property

    Public Property AutoOpenVariables() As Boolean
        Get
            Return CheckBoxAskVariables.Checked
        End Get
        Set(ByVal value As Boolean)
            CheckBoxAskVariables.Checked = value
        End Set
    End Property


    Public Class NameValue
        Public Variable As String
        Public Value As String
        Public Sub New(ByVal n As String, ByVal v As String)
            Variable = n
            Value = v
        End Sub
    End Class

    ''' <summary>
    ''' Returns "Variable" if no row uses it. Otherwise it returns the first free name of the form
    ''' "Variable (i)", counting up from 2. If "Variable" and "Variable (2)" are both taken, the
    ''' result is "Variable (3)".
    ''' </summary>
    Private Function NewName() As String
        Dim b As Boolean
        Dim s As String

        s = "Variable"

        For Each row As DataRow In dt.Rows
            If row("Variable") & "" = s Then
                b = True
                Exit For
            End If
        Next

        If Not b Then
            Return s
        End If

        For i As Integer = 2 To 1000000
            b = False
            Dim s2 As String = (s & " (" & i & ")")
            For Each row As DataRow In dt.Rows
                If row("Variable") & "" = s2 Then
                    b = True
                    Exit For
                End If
            Next

            If Not b Then
                Return s2
            End If
        Next

        ' This is reached only if every numbered name up to 1000000 is taken. It returns the plain
        ' name, even though that name is already in use.
        Return s
    End Function


    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub PresentationVariables_Load(sender As Object, e As EventArgs) Handles MyBase.Load
    End Sub

    Private Sub ButtonAdd_Click(sender As Object, e As EventArgs) Handles ButtonAdd.Click
        Try
            Dim row As DataRow = dt.NewRow
            row(0) = NewName()
            row(1) = "New value"
            dt.Rows.Add(row)
            ' The grid row bound to the new table row is found, because a sorted grid may show it anywhere.
            For Each gr As DataGridViewRow In DataGridViewVariables.Rows
                Dim v As DataRowView = TryCast(gr.DataBoundItem, DataRowView)
                If v IsNot Nothing AndAlso v.Row Is row Then
                    DataGridViewVariables.CurrentCell = gr.Cells(0)
                    Exit For
                End If
            Next
        Catch ex As Exception

        End Try
    End Sub

    Private Sub DataGridViewVariables_RowEnter(sender As Object, e As DataGridViewCellEventArgs) Handles DataGridViewVariables.RowEnter
        Try
            Dim dt As DataTable = DataGridViewVariables.DataSource
            ' The remove button is enabled only for indexes inside the table's row count. The
            ' grid's extra new-row line sits at the index equal to that count, so it disables the
            ' button.
            ButtonRemove.Enabled = e.RowIndex <= dt.Rows.Count - 1
        Catch ex As Exception
        End Try
    End Sub

    Private Sub ButtonRemove_Click(sender As Object, e As EventArgs) Handles ButtonRemove.Click
        Try
            Dim r As Integer = DataGridViewVariables.CurrentCell.RowIndex
            Dim dt As DataTable = DataGridViewVariables.DataSource
            ' The row to delete is found through the grid row's bound item, not by its index, so a
            ' sorted grid still removes the row the user selected. Any failure, such as having no
            ' current cell, is ignored.
            Dim view As DataRowView = TryCast(DataGridViewVariables.Rows(r).DataBoundItem, DataRowView)
            If view IsNot Nothing Then
                dt.Rows.Remove(view.Row)
            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Sub PresentationVariables_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        Try
            If _GoIntoEditMode AndAlso (DataGridViewVariables.Rows.Count > 0 And DataGridViewVariables.Columns.Count >= 1) Then
                ' Selects the Value cell of the first row. BeginEdit(True) then selects the cell's
                ' whole text, so typing replaces it.
                DataGridViewVariables.CurrentCell = DataGridViewVariables(1, 0)
                DataGridViewVariables.BeginEdit(True)
            End If
        Catch ex As Exception
        End Try

    End Sub
End Class
