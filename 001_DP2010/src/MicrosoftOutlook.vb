''' <summary>
''' The connection to a folder of the mail program: the folder (picked in the mail program), the
''' kind of items it holds and how many days of them to read.
''' </summary>
Public Class MicrosoftOutlook

    Private _id As Double
    Private _StoreID As String = ""
    Private _EntryID As String = ""

    Public Property DataConnection() As DataServer.DataConnection
        Get
            ' Each read builds a new connection from the stored id and the current values, a query as
            ' the connection list makes it. The id is 0 if no connection was ever assigned.
            Dim connection As New DataServer.DataConnection(Globals.DataPoint.Application.ActivePresentation, _id, "", enumConnectionLevel.Query, -1)
            connection.Type = enumConnectionTypes.MicrosoftOutlook
            With connection.Microsoftoutlook
                .FolderName = FolderName
                .ItemType = ItemType
                .MailBack = MailBack
                .CalendarBack = CalendarBack
                .CalendarForward = CalendarForward
                .JournalBack = JournalBack
                .TaskBack = TaskBack
                .StoreID = _StoreID
                .EntryID = _EntryID
            End With
            Return connection
        End Get
        Set(value As DataServer.DataConnection)
            _id = value.ID
            ' Without settings of this type only the id is taken.
            If value.Microsoftoutlook IsNot Nothing Then
                FolderName = value.Microsoftoutlook.FolderName
                ItemType = value.Microsoftoutlook.ItemType
                MailBack = value.Microsoftoutlook.MailBack
                CalendarBack = value.Microsoftoutlook.CalendarBack
                CalendarForward = value.Microsoftoutlook.CalendarForward
                JournalBack = value.Microsoftoutlook.JournalBack
                TaskBack = value.Microsoftoutlook.TaskBack
                _StoreID = If(value.Microsoftoutlook.StoreID, "")
                _EntryID = If(value.Microsoftoutlook.EntryID, "")
            End If
        End Set
    End Property

#Region " Properties "

    Public Property FolderName() As String
        Get
            Return TextBoxFolderName.Text
        End Get
        Set(value As String)
            TextBoxFolderName.Text = value
        End Set
    End Property

    Public Property ItemType() As Integer
        Get
            Return Math.Max(0, ComboBoxItemType.SelectedIndex)
        End Get
        Set(value As Integer)
            ComboBoxItemType.SelectedIndex = If(value >= 0 And value < ComboBoxItemType.Items.Count, value, 0)
        End Set
    End Property

    Public Property MailBack() As Integer
        Get
            Return NumericUpDownMailBack.Value
        End Get
        Set(value As Integer)
            ' A stored value outside the box's range is brought within it.
            NumericUpDownMailBack.Value = Math.Min(NumericUpDownMailBack.Maximum, Math.Max(NumericUpDownMailBack.Minimum, CDec(value)))
        End Set
    End Property

    Public Property CalendarBack() As Integer
        Get
            Return NumericUpDownCalendarBack.Value
        End Get
        Set(value As Integer)
            ' A stored value outside the box's range is brought within it.
            NumericUpDownCalendarBack.Value = Math.Min(NumericUpDownCalendarBack.Maximum, Math.Max(NumericUpDownCalendarBack.Minimum, CDec(value)))
        End Set
    End Property

    Public Property CalendarForward() As Integer
        Get
            Return NumericUpDownCalendarForward.Value
        End Get
        Set(value As Integer)
            ' A stored value outside the box's range is brought within it.
            NumericUpDownCalendarForward.Value = Math.Min(NumericUpDownCalendarForward.Maximum, Math.Max(NumericUpDownCalendarForward.Minimum, CDec(value)))
        End Set
    End Property

    Public Property JournalBack() As Integer
        Get
            Return NumericUpDownJournalBack.Value
        End Get
        Set(value As Integer)
            ' A stored value outside the box's range is brought within it.
            NumericUpDownJournalBack.Value = Math.Min(NumericUpDownJournalBack.Maximum, Math.Max(NumericUpDownJournalBack.Minimum, CDec(value)))
        End Set
    End Property

    Public Property TaskBack() As Integer
        Get
            Return NumericUpDownTaskBack.Value
        End Get
        Set(value As Integer)
            ' A stored value outside the box's range is brought within it.
            NumericUpDownTaskBack.Value = Math.Min(NumericUpDownTaskBack.Maximum, Math.Max(NumericUpDownTaskBack.Minimum, CDec(value)))
        End Set
    End Property

#End Region

    ''' <summary>
    ''' The message asking for the first required value left empty; "" when all are there.
    ''' </summary>
    Private Function MissingValue() As String
        If If(FolderName, "").Trim = "" Then Return "Select the folder."
        If _StoreID = "" OrElse _EntryID = "" Then Return "Select the folder."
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
    ''' The mail program's folder picker names the folder and gives the ids the provider opens it by.
    ''' </summary>
    Private Sub ButtonSelectFolder_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonSelectFolder.Click
        Try
            Dim Session As Object = New Microsoft.Office.Interop.Outlook.Application().GetNamespace("MAPI")
            Dim Folder As Object = Session.PickFolder()
            ' Nothing when the user cancels the picker.
            If Folder Is Nothing Then Exit Sub
            FolderName = Folder.Name
            _EntryID = Folder.EntryID
            _StoreID = Folder.StoreID
        Catch ex As Exception
            If _ProductCapabilities_ShowMessageBox Then MsgBox("The folders of the mail program cannot be read. " & ex.Message, MsgBoxStyle.Exclamation, _ProgramName)
        End Try
    End Sub

    Private Sub MicrosoftOutlook_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        Me.Icon = My.Resources.ProductIcon
        If ComboBoxItemType.SelectedIndex < 0 Then ComboBoxItemType.SelectedIndex = 0
    End Sub

End Class
