' Looks up a single Facebook page by ID or page URL and lists it in a grid so the user can pick
' it. The Find button builds a connection string from an access token plus logging options,
' queries the Pages table with the typed value as a parameter, and stores the rows in the shared
' dt field that the grid is bound to. Selecting a row enables OK. The caller then reads
' FacebookURL and FacebookID, which use the selected grid row's index to look up the matching row
' in dt. Errors are shown in message boxes rather than passed on.
Imports System.Windows.Forms
Imports System.IO
Imports PresentationPoint.Library

Public Class DynamicLikesFind

    ''' <summary>
    ''' Replaced on each Find click and read by the selection handler and both properties; it stays
    ''' Nothing until the first search.
    ''' </summary>
    Private dt As DataTable

    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        Try
            DialogResult = Windows.Forms.DialogResult.OK
            Me.Close()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "DataPoint Standard")
        End Try
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub ButtonFind_Click(sender As System.Object, e As System.EventArgs) Handles ButtonFind.Click
        Try
            Dim sTempFolder As String = PPLIB.Logging.LogFolder
            Dim sLogFile As String = IO.Path.Combine(sTempFolder, "Facebook.log")
            Dim sCX As String = modFunctions.ObtainFacebookAccessToken()
            ' Appending verbosity and a log file path makes the provider write its trace as
            ' Facebook.log in the application's log folder.
            sCX &= ";Verbosity=3;Logfile=" & sLogFile
            Using cn As New System.Data.CData.Facebook.FacebookConnection(sCX)
                cn.RuntimeLicense = "YOUR_CDATA_RUNTIME_LICENSE"
                Dim sAccountID As String = TextBoxQuestion.Text
                If Not sAccountID Is Nothing Then
                    If sAccountID.Length > 0 Then
                        If sAccountID.ToLower.StartsWith("https://www.facebook.com/") Then
                            sAccountID = sAccountID.Replace("https://www.facebook.com/", "")
                        End If
                        If sAccountID.EndsWith("/") Then
                            sAccountID = sAccountID.Substring(0, sAccountID.Length - 1)
                        End If
                    End If
                End If
                ' The user's text is bound as the @ID parameter instead of being joined into the
                ' query text.
                Using da As New System.Data.CData.Facebook.FacebookDataAdapter("Select ID, Name, Category, Link FROM Pages WHERE ID = @ID", cn)
                    da.SelectCommand.Parameters.Add(New System.Data.CData.Facebook.FacebookParameter("@ID", sAccountID))
                    ' A fresh table on each search discards the previous results before the grid
                    ' is rebound.
                    dt = New DataTable
                    da.Fill(dt)
                    DataGridView1.DataSource = dt
                    ' Column 0 is ID; it is hidden from view but FacebookID still reads it from
                    ' dt.
                    If dt.Columns.Count > 0 Then
                        DataGridView1.Columns(0).Visible = False
                    End If
                End Using
            End Using
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "DataPoint Standard")
        End Try
    End Sub

    Public ReadOnly Property FacebookURL() As String
        Get
            Try
                ' Returns Nothing when no row is selected or the selected index lies past the last
                ' row of dt.
                If DataGridView1.SelectedRows.Count > 0 Then
                    Dim nCount As Integer = DataGridView1.SelectedRows.Item(0).Index
                    If nCount <= dt.Rows.Count - 1 Then
                        Return dt.Rows(nCount).Item("Link")
                    Else
                        Return Nothing
                    End If
                Else
                    Return Nothing
                End If
            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.Exclamation, "DataPoint Standard")
            End Try

        End Get
    End Property

    Public ReadOnly Property FacebookID() As String
        Get
            Try
                ' Same lookup as FacebookURL, reading the ID column of the selected row instead of
                ' Link.
                If DataGridView1.SelectedRows.Count > 0 Then
                    Dim nCount As Integer = DataGridView1.SelectedRows.Item(0).Index
                    If nCount <= dt.Rows.Count - 1 Then
                        Return dt.Rows(nCount).Item("ID")
                    Else
                        Return Nothing
                    End If
                Else
                    Return Nothing
                End If
            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.Exclamation, "DataPoint Standard")
            End Try

        End Get
    End Property


    Private Sub DataGridView1_SelectionChanged(sender As Object, e As System.EventArgs) Handles DataGridView1.SelectionChanged
        Try
            If DataGridView1.SelectedRows.Count > 0 Then
                Dim nRowIndex As Integer = DataGridView1.SelectedRows(0).Index
                ' Making OK the accept button lets Enter confirm the selected row.
                If 0 <= nRowIndex And nRowIndex <= dt.Rows.Count Then
                    OK_Button.Enabled = True
                    Me.AcceptButton = OK_Button
                Else
                    OK_Button.Enabled = False
                End If
            Else
                OK_Button.Enabled = False
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "DataPoint Standard")
        End Try
    End Sub

    Private Sub DynamicLikesFind_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
        Me.Icon = My.Resources.Resources.ProductIcon

        ' Full-row, single selection means SelectedRows(0) is the only selected row, and that is
        ' the row the properties read.
        DataGridView1.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        DataGridView1.MultiSelect = False
    End Sub


End Class
