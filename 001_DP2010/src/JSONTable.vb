Imports System.Net
Imports System.IO
Imports System.Text

''' <summary>
''' Dialog that lets the user pick one table from a JSON source fetched over HTTP, along with
''' refresh and advanced options, and converts between those settings and a
''' DataServer.DataConnection. The private fields mirror the JSONFile settings of a connection. Most
''' are only carried through, while the proxy, authentication, post data and header fields also
''' drive the download in the File setter.
''' </summary>
Public Class JSONTable
    Private _file As String
    ''' <summary>
    ''' Kept only as a flag; setting Loaded recomputes validity from the list selection rather than
    ''' from this value.
    ''' </summary>
    Private _loaded As Boolean = False
    Private _valid As Boolean = False

    ''' <summary>
    ''' Connection ID copied from the assigned connection and passed back when a new connection is
    ''' built.
    ''' </summary>
    Private _id As Double
    ''' <summary>
    ''' Advanced options edited through ConnectionOptions; they are loaded from and written to the
    ''' connection but play no part in this dialog's own download.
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
    ''' <summary>
    ''' Read by the File setter when it configures the WebClient; _ProxyPort must hold integer text
    ''' when _UseProxy is True, because it goes through CInt.
    ''' </summary>
    Private _UseProxy As Boolean
    Private _ProxyServer As String
    Private _ProxyPort As String
    Private _ProxyUsername As String
    Private _ProxyPassword As String
    ''' <summary>
    ''' Selects the download branch in the File setter; the default 0 means a plain unauthenticated
    ''' request.
    ''' </summary>
    Private _AuthenticationType As Double = 0
    Private _Authentication_LogOn_Username As String
    Private _Authentication_LogOn_Password As String
    Private _Authentication_LogOn_SSLCertificationVerification As Boolean
    Private _Authentication_Bearer_AccessTokenURL As String
    Private _Authentication_Bearer_Username As String
    Private _Authentication_Bearer_Password As String
    Private _Authentication_Bearer_Token As String
    Private _PostData As String

    ''' <summary>
    ''' Up to three extra request headers, used only by the Post branch of the File setter.
    ''' </summary>
    Private _Header1Name As String
    Private _Header1Value As String
    Private _Header2Name As String
    Private _Header2Value As String
    Private _Header3Name As String
    Private _Header3Value As String
    ''' <summary>
    ''' Table name remembered from the connection so the File setter can preselect it after the list
    ''' is filled; empty means no preselection.
    ''' </summary>
    Private _DataTable As String = ""

    ''' <summary>
    ''' Last DataSet produced by the File setter; ButtonAdvanced_Click hands its selected table to
    ''' ConnectionOptions so sort columns can be offered. It starts as an empty DataSet, so the
    ''' advanced dialog also works before any load.
    ''' </summary>
    Private dspreview As New DataSet

    ''' <summary>
    ''' Get builds a fresh connection on each call, so changes to the returned object do not flow
    ''' back into the dialog; assign it back through Set to reload.
    ''' </summary>
    Public Property DataConnection As DataServer.DataConnection
        Get
            ' The table name and refresh settings are read from the list box and radio buttons, so
            ' DataTable is Nothing here when no list entry is selected.
            Dim dcNew As New DataServer.DataConnection(Globals.DataPoint.Application.ActivePresentation, _id, "", enumConnectionLevel.Query, -1)
            dcNew.Type = enumConnectionTypes.JSONFile
            dcNew.JSONFile.Filename = File
            dcNew.JSONFile.DataTable = DataTable
            dcNew.JSONFile.RefreshContinuously = True
            dcNew.JSONFile.RefreshContinuously = RefreshContinuously
            dcNew.JSONFile.RefreshRate = RefreshRate

            dcNew.JSONFile.ServerSideFirstRows = _ServerSideFirstRows
            dcNew.JSONFile.AddRowNumbers = _AddRowNumbers
            dcNew.JSONFile.DoNotRefreshBetween = _DoNotRefreshBetween
            dcNew.JSONFile.DoNotRefreshBetweenBegin = _DoNotRefreshBetweenBegin
            dcNew.JSONFile.DoNotRefreshBetweenEnd = _DoNotRefreshBetweenEnd
            dcNew.JSONFile.RemoveHTML = _RemoveHTML
            dcNew.JSONFile.RemoveLineFeeds = _RemoveLinefeeds
            dcNew.JSONFile.SortData = _SortData
            dcNew.JSONFile.SortColumn1 = _SortColumn1
            dcNew.JSONFile.SortColumn2 = _SortColumn2
            dcNew.JSONFile.SortColumn3 = _SortColumn3
            dcNew.JSONFile.SortAD1 = _SortAD1
            dcNew.JSONFile.SortAD2 = _SortAD2
            dcNew.JSONFile.SortAD3 = _SortAD3
            dcNew.JSONFile.SpecialRowSelection = _SpecialRowSelection
            dcNew.JSONFile.RowSelectionStartPosition = _RowSelectionStartPosition
            dcNew.JSONFile.RowSelectionNumberOfRows = _RowSelectionNumberOfRows
            dcNew.JSONFile.SpecialColumnSelection = _SpecialColumnSelection
            dcNew.JSONFile.ColumnSelection = _ColumnSelection
            dcNew.JSONFile.FilterData = _FilterData
            dcNew.JSONFile.FilterString = _FilterString
            dcNew.JSONFile.UseProxy = _UseProxy
            dcNew.JSONFile.ProxyServer = _ProxyServer
            dcNew.JSONFile.ProxyPort = _ProxyPort
            dcNew.JSONFile.ColumnsRightToLeft = _ColumnsRightToLeft
            dcNew.JSONFile.Randomize = _Randomize
            dcNew.JSONFile.ProxyUsername = _ProxyUsername
            dcNew.JSONFile.ProxyPassword = _ProxyPassword
            dcNew.JSONFile.AuthenticationType = _AuthenticationType
            dcNew.JSONFile.Authentication_LogOn_Username = _Authentication_LogOn_Username
            dcNew.JSONFile.Authentication_LogOn_Password = _Authentication_LogOn_Password
            dcNew.JSONFile.Authentication_LogOn_SSLCertificationVerification = _Authentication_LogOn_SSLCertificationVerification
            dcNew.JSONFile.Authentication_Bearer_AccessTokenURL = _Authentication_Bearer_AccessTokenURL
            dcNew.JSONFile.Authentication_Bearer_Username = _Authentication_Bearer_Username
            dcNew.JSONFile.Authentication_Bearer_Password = _Authentication_Bearer_Password
            dcNew.JSONFile.Authentication_Bearer_Token = _Authentication_Bearer_Token
            dcNew.JSONFile.PostData = _PostData

            dcNew.JSONFile.Header1Name = _Header1Name
            dcNew.JSONFile.Header1Value = _Header1Value
            dcNew.JSONFile.Header2Name = _Header2Name
            dcNew.JSONFile.Header2Value = _Header2Value
            dcNew.JSONFile.Header3Name = _Header3Name
            dcNew.JSONFile.Header3Value = _Header3Value

            Return dcNew
        End Get
        Set(ByVal value As DataServer.DataConnection)

            ' Only the ID is taken when JSONFile is Nothing; every other field keeps its current
            ' value.
            _id = value.ID

            If value.JSONFile IsNot Nothing Then
                ' At this point the list is usually still empty, so the DataTable setter finds no
                ' match and only stores the name in _DataTable for the later load to use.
                DataTable = value.JSONFile.DataTable
                RefreshContinuously = value.JSONFile.RefreshContinuously
                RefreshRate = value.JSONFile.RefreshRate

                _ServerSideFirstRows = value.JSONFile.ServerSideFirstRows
                _AddRowNumbers = value.JSONFile.AddRowNumbers
                _DoNotRefreshBetween = value.JSONFile.DoNotRefreshBetween
                _DoNotRefreshBetweenBegin = value.JSONFile.DoNotRefreshBetweenBegin
                _DoNotRefreshBetweenEnd = value.JSONFile.DoNotRefreshBetweenEnd
                _RemoveHTML = value.JSONFile.RemoveHTML
                _RemoveLinefeeds = value.JSONFile.RemoveLineFeeds
                _SortData = value.JSONFile.SortData
                _SortColumn1 = value.JSONFile.SortColumn1
                _SortColumn2 = value.JSONFile.SortColumn2
                _SortColumn3 = value.JSONFile.SortColumn3
                _SortAD1 = value.JSONFile.SortAD1
                _SortAD2 = value.JSONFile.SortAD2
                _SortAD3 = value.JSONFile.SortAD3
                _SpecialRowSelection = value.JSONFile.SpecialRowSelection
                _RowSelectionStartPosition = value.JSONFile.RowSelectionStartPosition
                _RowSelectionNumberOfRows = value.JSONFile.RowSelectionNumberOfRows
                _SpecialColumnSelection = value.JSONFile.SpecialColumnSelection
                _ColumnSelection = value.JSONFile.ColumnSelection
                _ColumnsRightToLeft = value.JSONFile.ColumnsRightToLeft

                _Randomize = value.JSONFile.Randomize
                _FilterData = value.JSONFile.FilterData
                _FilterString = value.JSONFile.FilterString
                _UseProxy = value.JSONFile.UseProxy
                _ProxyServer = value.JSONFile.ProxyServer
                _ProxyPort = value.JSONFile.ProxyPort
                _ProxyUsername = value.JSONFile.ProxyUsername
                _ProxyPassword = value.JSONFile.ProxyPassword
                _AuthenticationType = value.JSONFile.AuthenticationType
                _Authentication_LogOn_Username = value.JSONFile.Authentication_LogOn_Username
                _Authentication_LogOn_Password = value.JSONFile.Authentication_LogOn_Password
                _Authentication_LogOn_SSLCertificationVerification = value.JSONFile.Authentication_LogOn_SSLCertificationVerification
                _Authentication_Bearer_AccessTokenURL = value.JSONFile.Authentication_Bearer_AccessTokenURL
                _Authentication_Bearer_Username = value.JSONFile.Authentication_Bearer_Username
                _Authentication_Bearer_Password = value.JSONFile.Authentication_Bearer_Password
                _Authentication_Bearer_Token = value.JSONFile.Authentication_Bearer_Token
                _PostData = value.JSONFile.PostData

                _Header1Name = value.JSONFile.Header1Name
                _Header1Value = value.JSONFile.Header1Value
                _Header2Name = value.JSONFile.Header2Name
                _Header2Value = value.JSONFile.Header2Value
                _Header3Name = value.JSONFile.Header3Name
                _Header3Value = value.JSONFile.Header3Value

                ' Assigned last on purpose: the File setter downloads immediately and relies on
                ' the proxy, authentication, post data, header and _DataTable values set above.
                ' Moving it earlier would fetch with stale settings and lose the preselection.
                File = value.JSONFile.Filename
            End If
        End Set
    End Property
    ''' <summary>
    ''' Setting this always reevaluates Valid, whatever value is passed.
    ''' </summary>
    Public Property Loaded() As Boolean
        Get
            Return _loaded
        End Get
        Set(ByVal Value As Boolean)
            _loaded = Value
            IsValid()
        End Set
    End Property
    ''' <summary>
    ''' Setting Valid also enables or disables the OK button, so the dialog can only be confirmed
    ''' while Valid is True.
    ''' </summary>
    Public Property Valid() As Boolean
        Get
            Return _valid
        End Get
        Set(ByVal Value As Boolean)
            _valid = Value
            OK_Button.Enabled = Value
        End Set
    End Property
    ''' <summary>
    ''' A selection in the table list is the only condition for validity; for example SelectedIndex
    ''' 0 gives True and -1 gives False.
    ''' </summary>
    Private Sub IsValid()
        Dim valid As Boolean = False
        If ListBoxTables.SelectedIndex > -1 Then
            valid = True
        End If
        Me.Valid = valid
    End Sub

    ''' <summary>
    ''' Returns the selected table name, or Nothing when no table is selected.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return DataTable
    End Function

    ''' <summary>
    ''' Setting File triggers the whole fetch. An empty string stores the path and loads nothing.
    ''' Any other value downloads the JSON, converts it to a DataSet and adds each table name to the
    ''' list.
    ''' </summary>
    Public Property File() As String
        Get
            Return _file
        End Get
        Set(ByVal Value As String)
            _file = Value
            LogMessageToFile("File 1 ")
            If Value.Length > 0 Then
                Try
                    Dim ws As New WebClient()
                    ' These ServicePointManager settings apply to the whole process, so every
                    ' later request in the process also uses TLS 1.2 only.
                    ServicePointManager.Expect100Continue = True
                    ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

                    ' Any error while building the proxy or credentials is swallowed, and the
                    ' download then goes ahead with whatever proxy the WebClient has at that
                    ' point. Without UseProxy, the system default proxy is used with the current
                    ' user's credentials.
                    Try
                        If _UseProxy = False Then
                            ws.Proxy = WebProxy.GetDefaultProxy()
                            ws.Credentials = System.Net.WebProxy.GetDefaultProxy().Credentials
                            ws.Proxy.Credentials = CredentialCache.DefaultCredentials
                        Else

                            ws.Proxy = New WebProxy(_ProxyServer, CInt(_ProxyPort))

                            ws.Proxy.Credentials = New NetworkCredential(_ProxyUsername, _ProxyPassword)

                            Dim nc As NetworkCredential = New NetworkCredential(_ProxyUsername, _ProxyPassword)
                            ws.Proxy.Credentials = nc
                        End If
                    Catch

                    End Try

                    ' The stored path is resolved through ReplaceSystemFolders and
                    ' URLUseVariables, both given the active presentation's full name; only the
                    ' resolved sFile is requested, while _file keeps the text as entered.
                    Dim sFile As String = ReplaceSystemFolders(Value, Globals.DataPoint.Application.ActivePresentation.FullName)
                    sFile = URLUseVariables(Globals.DataPoint.Application.ActivePresentation.FullName, sFile, Nothing, CType(-1, enumConnectionTypes))
                    LogMessageToFile("File 2 " & _AuthenticationType)
                    ' Values outside 0 to 4 match no Case, so nothing is downloaded and dspreview
                    ' keeps its previous DataSet.
                    Select Case _AuthenticationType
                        Case 0 'None
                            ' The first conversion is tried as is. If it throws, the same text is
                            ' converted to XML with root element "root" and array element "array",
                            ' and that XML goes to ConvertJSONToDataSet_Complex.
                            Dim JSON As String = ws.DownloadString(sFile)

                            Try
                                dspreview = ConvertJsonStringToDataSet(JSON)
                            Catch exp As Exception '' if the json is a complex array 
                                Dim oEnumerator As Object = JsonDataTable.JsonExtensions.DeserializeXmlNode(JSON, "root", "array")
                                dspreview = ConvertJSONToDataSet_Complex(oEnumerator.InnerXml)
                            End Try

                        Case 1 'Logon
                            ' This branch resets the proxy to the system default even when
                            ' UseProxy is set, then replaces the client credentials with the logon
                            ' user name and password.
                            ws.Proxy = WebProxy.GetDefaultProxy()
                            ws.Credentials = System.Net.WebProxy.GetDefaultProxy().Credentials
                            ws.Proxy.Credentials = CredentialCache.DefaultCredentials

                            ws.Credentials = New NetworkCredential(_Authentication_LogOn_Username, _Authentication_LogOn_Password)
                            ' The current validation callback is saved so the Finally block can
                            ' put it back after the download, whether it succeeded or threw. The
                            ' accept-all callback set below applies to the whole process and would
                            ' otherwise stay in force for every later connection.
                            Dim previousCallback As System.Net.Security.RemoteCertificateValidationCallback = ServicePointManager.ServerCertificateValidationCallback
                            Dim JSON As String
                            Try
                                If _Authentication_LogOn_SSLCertificationVerification = False Then
                                    ServicePointManager.ServerCertificateValidationCallback = Function(se As Object, cert As System.Security.Cryptography.X509Certificates.X509Certificate, chain As System.Security.Cryptography.X509Certificates.X509Chain, sslerror As System.Net.Security.SslPolicyErrors) True
                                End If
                                JSON = ws.DownloadString(sFile)
                            Finally
                                ServicePointManager.ServerCertificateValidationCallback = previousCallback
                            End Try
                            ' Unlike the None branch, there is no fallback conversion here, so a
                            ' conversion error reaches the outer Catch.
                            dspreview = ConvertJsonStringToDataSet(JSON)
                        Case 2 'Bearer
                            Dim Bearer As New BearerAuthentication
                            ' A token is first fetched from the access token URL with the bearer
                            ' user name and password; its access_token is then used by GetData,
                            ' which returns the DataSet directly.
                            Dim ptoken As BearerAuthentication.TokenResponse = BearerAuthentication.GetToken(_Authentication_Bearer_AccessTokenURL, _Authentication_Bearer_Username, _Authentication_Bearer_Password)
                            dspreview = BearerAuthentication.GetData(ptoken.access_token, sFile)
                        Case 3 'Token
                            Dim Bearer As New BearerAuthentication
                            ' Uses the stored token as is, with no token request first.
                            dspreview = BearerAuthentication.GetData(_Authentication_Bearer_Token, sFile)

                        Case 4 'Post
                            LogMessageToFile("File 2 post data 1 ")
                            ' A separate WebRequest is used here, so the proxy set on ws above is
                            ' not applied to this request.
                            Dim request As WebRequest = WebRequest.Create(sFile)
                            Dim data As Byte() = Nothing
                            ' With empty post data, data stays Nothing, no ContentLength is set
                            ' and no body is written; with text such as "{}", data holds its 2
                            ' UTF-8 bytes and ContentLength is 2.
                            If _PostData <> "" Then data = Encoding.UTF8.GetBytes(_PostData)
                            LogMessageToFile("File 2 post data 2 ")
                            request.Method = "POST"
                            request.ContentType = "application/json"
                            If _PostData <> "" Then request.ContentLength = data.Length
                            LogMessageToFile("File 2 post data 3 ")
                            ' A header is added only when both its name and its value are
                            ' non-empty; a name with an empty value is skipped.
                            If (_Header1Name <> "" And _Header1Value <> "") Then
                                LogMessageToFile("File 2 post data 4 ")
                                LogMessageToFile("File 2 post data 4 " & _Header1Name)
                                LogMessageToFile("File 2 post data 4 ***")

                                request.Headers.Add(_Header1Name, _Header1Value)
                            End If
                            If (_Header2Name <> "" And _Header2Value <> "") Then
                                request.Headers.Add(_Header2Name, _Header2Value)
                            End If
                            If (_Header3Name <> "" And _Header3Value <> "") Then
                                request.Headers.Add(_Header3Name, _Header3Value)
                            End If
                            LogMessageToFile("File 2 post data 5 ")
                            If _PostData <> "" Then
                                ' The body must be written before GetResponse, which sends the
                                ' request.
                                Using stream = request.GetRequestStream()
                                    stream.Write(data, 0, data.Length)
                                End Using
                            End If

                            ' For an HttpWebRequest, error statuses make GetResponse throw a
                            ' WebException that goes to the outer Catch. The Else branch below
                            ' therefore only sees other non-200 statuses, and in that case
                            ' dspreview keeps its previous DataSet.
                            Using response = CType(request.GetResponse(), HttpWebResponse)
                            LogMessageToFile("File 2 post data 6 ")
                            If response.StatusCode = HttpStatusCode.OK Then
                                LogMessageToFile("File 2 post data 7 ")
                                Dim receiveStream As Stream = response.GetResponseStream()
                                Dim readStream As StreamReader = New StreamReader(receiveStream)
                                Dim responseFromServer As String = readStream.ReadToEnd()
                                LogMessageToFile("JSON response: " & responseFromServer)
                                dspreview = ConvertJsonStringToDataSet(responseFromServer)
                                LogMessageToFile("File 2 post data 8 ")
                            Else
                                LogMessageToFile("File 2 post data 9 ")
                                LogMessageToFile("JSON error: " & response.StatusDescription.ToString())
                            End If
                            End Using


                    End Select
                    LogMessageToFile("File 2 post data 10 ")
                    ' Each table name is added in DataSet order. The stored name is compared
                    ' case-insensitively, so "Orders" selects a table named "orders". Selecting
                    ' raises SelectedIndexChanged, which reevaluates Valid and enables OK.
                    If dspreview IsNot Nothing Then
                        For Each table As DataTable In dspreview.Tables
                            ListBoxTables.Items.Add(table.TableName)
                            If _DataTable <> "" AndAlso table.TableName.ToLower = _DataTable.ToLower Then
                                ListBoxTables.SelectedIndex = ListBoxTables.Items.Count - 1
                            End If
                        Next
                    End If

                Catch ex As Exception
                    ' The original message goes only to the log; callers see a generic exception
                    ' carrying the unresolved URL.
                    LogMessageToFile("File 2 post data error: " & ex.Message)
                    Throw New Exception("Error reading datatables from url " & Value)
                End Try

            End If
        End Set
    End Property

    ''' <summary>
    ''' Reads straight from the list, so it returns Nothing until the File setter has filled it and
    ''' an entry is selected.
    ''' </summary>
    Public Property DataTable() As String
        Get
            If ListBoxTables.SelectedItem IsNot Nothing Then
                Return ListBoxTables.SelectedItem.ToString
            Else
                Return Nothing
            End If
        End Get
        Set(ByVal Value As String)
            ' Unlike the File setter, this match is exact and case-sensitive, and the name is
            ' stored in _DataTable even when no item matches.
            _DataTable = Value
            For i As Integer = 0 To ListBoxTables.Items.Count - 1
                If ListBoxTables.Items(i).ToString = Value Then
                    ListBoxTables.SelectedIndex = i
                    Exit For
                End If
            Next
        End Set
    End Property

    ''' <summary>
    ''' The state lives only in the two radio buttons; both are set explicitly so they stay opposite
    ''' even before the form is shown.
    ''' </summary>
    Public Property RefreshContinuously() As Boolean
        Get
            Return RadioButtonDataRefreshContinuous.Checked
        End Get
        Set(ByVal Value As Boolean)
            RadioButtonDataRefreshOnlyOnce.Checked = Not Value
            RadioButtonDataRefreshContinuous.Checked = Value
        End Set
    End Property
    ''' <summary>
    ''' NumericUpDown holds a Decimal, so the Double is converted; a value outside the control's
    ''' Minimum and Maximum throws ArgumentOutOfRangeException.
    ''' </summary>
    Public Property RefreshRate() As Double
        Get
            Return NumericUpDownRefreshRate.Value
        End Get
        Set(ByVal Value As Double)
            NumericUpDownRefreshRate.Value = Value
        End Set
    End Property

    ''' <summary>
    ''' Sets the result that the caller's ShowDialog returns, so the caller knows to read
    ''' DataConnection.
    ''' </summary>
    Private Sub OK_Button_Click(sender As Object, e As EventArgs) Handles OK_Button.Click
        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub Cancel_Button_Click(sender As Object, e As EventArgs) Handles Cancel_Button.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    ''' <summary>
    ''' Changing the selection updates validity and the OK button, and refreshes the enabled state
    ''' of the rate control.
    ''' </summary>
    Private Sub ListBoxTables_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ListBoxTables.SelectedIndexChanged
        IsValid()
        SetControls()
    End Sub

    ''' <summary>
    ''' The refresh rate is editable only while continuous refresh is chosen.
    ''' </summary>
    Private Sub SetControls()
        NumericUpDownRefreshRate.Enabled = RadioButtonDataRefreshContinuous.Checked
    End Sub

    Private Sub RadioButtonDataRefreshOnlyOnce_CheckedChanged(sender As Object, e As EventArgs) Handles RadioButtonDataRefreshOnlyOnce.CheckedChanged
        SetControls()
    End Sub

    Private Sub RadioButtonDataRefreshContinuous_CheckedChanged(sender As Object, e As EventArgs) Handles RadioButtonDataRefreshContinuous.CheckedChanged
        SetControls()
    End Sub

    ''' <summary>
    ''' If the list would overlap the refresh group, its height is cut so its bottom ends 10 pixels
    ''' above the group. For example, top 20, height 300 and group top 250 give a new height of 250
    ''' - 10 - 20 = 220. Errors here are ignored so the form still opens.
    ''' </summary>
    Private Sub JSONTable_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            Me.Icon = My.Resources.ProductIcon
            Dim ctlList As Control = Me.ListBoxTables
            Dim ctlGroup As Control = Me.GroupBoxRefreshRate
            If ctlList.Top + ctlList.Height > ctlGroup.Top Then
                ctlList.Height = ctlGroup.Top - 10 - ctlList.Top
            End If

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Copies the advanced options into a ConnectionOptions dialog and shows it. The options are
    ''' copied back only when that dialog closes with OK; Cancel leaves every field unchanged.
    ''' </summary>
    Private Sub ButtonAdvanced_Click(sender As Object, e As EventArgs) Handles ButtonAdvanced.Click
        With New ConnectionOptions

            ' first set
            .ServerSideFirstRows = _ServerSideFirstRows
            .AddRowNumbers = _AddRowNumbers
            .DoNotRefreshBetween = _DoNotRefreshBetween
            .DoNotRefreshBetweenBegin = _DoNotRefreshBetweenBegin
            .DoNotRefreshBetweenEnd = _DoNotRefreshBetweenEnd

            .RemoveHTML = _RemoveHTML
            .RemoveLineFeeds = _RemoveLinefeeds
            .SortData = _SortData
            .SortColumn1 = _SortColumn1
            .SortColumn2 = _SortColumn2
            .SortColumn3 = _SortColumn3
            .SortAD1 = _SortAD1
            .SortAD2 = _SortAD2
            .SortAD3 = _SortAD3
            .SpecialRowSelection = _SpecialRowSelection
            .RowSelectionStartPosition = _RowSelectionStartPosition
            .RowSelectionNumberOfRows = _RowSelectionNumberOfRows
            .SpecialColumnSelection = _SpecialColumnSelection
            .ColumnSelection = _ColumnSelection
            .ColumnsRightToLeft = _ColumnsRightToLeft
            .RandomizeRows = _Randomize
            .Filter = _FilterData
            .FilterText = _FilterString
            ' Presetting the table and sort controls is best effort. If no table is selected,
            ' SelectedItem is Nothing and the ToString call throws; the Catch absorbs this, so the
            ' dialog still opens without a table.
            Try

                Me.Cursor = Cursors.WaitCursor
                If dspreview IsNot Nothing Then
                    If dspreview.Tables.Contains(Me.ListBoxTables.SelectedItem.ToString) Then
                        ' The table is assigned before the sort combo boxes are set, since a sort
                        ' column is selected only when it already appears in the combo box items.
                        .DataTable = dspreview.Tables(Me.ListBoxTables.SelectedItem.ToString)

                        If _SortColumn1 IsNot Nothing Then
                            If .ComboBoxSortColumn1.Items.Contains(_SortColumn1) Then
                                .ComboBoxSortColumn1.SelectedItem = CStr(_SortColumn1)
                            End If
                        End If
                        If _SortColumn2 IsNot Nothing Then
                            If .ComboBoxSortColumn2.Items.Contains(_SortColumn2) Then
                                .ComboBoxSortColumn2.SelectedItem = CStr(_SortColumn2)
                            End If
                        End If
                        If _SortColumn3 IsNot Nothing Then
                            If .ComboBoxSortColumn3.Items.Contains(_SortColumn3) Then
                                .ComboBoxSortColumn3.SelectedItem = CStr(_SortColumn3)
                            End If
                        End If

                        ' "D" maps to index 1 and any other value to index 0, so "A" and an
                        ' unknown code both show index 0; Nothing leaves the combo box as it was.
                        If _SortAD1 IsNot Nothing Then
                            If _SortAD1 = "D" Then
                                .ComboBoxSortAD1.SelectedIndex = 1
                            Else
                                .ComboBoxSortAD1.SelectedIndex = 0
                            End If
                        End If
                        If _SortAD2 IsNot Nothing Then
                            If _SortAD2 = "D" Then
                                .ComboBoxSortAD2.SelectedIndex = 1
                            Else
                                .ComboBoxSortAD2.SelectedIndex = 0
                            End If
                        End If
                        If _SortAD3 IsNot Nothing Then
                            If _SortAD3 = "D" Then
                                .ComboBoxSortAD3.SelectedIndex = 1
                            Else
                                .ComboBoxSortAD3.SelectedIndex = 0
                            End If
                        End If



                    End If
                End If
            Catch ex As Exception
                ' no sort column is ok.
            Finally
                Me.Cursor = Cursors.Default
            End Try

            If .ShowDialog() = Windows.Forms.DialogResult.OK Then
                _ServerSideFirstRows = .ServerSideFirstRows
                _AddRowNumbers = .AddRowNumbers
                _DoNotRefreshBetween = .DoNotRefreshBetween
                _DoNotRefreshBetweenBegin = .DoNotRefreshBetweenBegin
                _DoNotRefreshBetweenEnd = .DoNotRefreshBetweenEnd
                _RemoveHTML = .RemoveHTML
                _RemoveLinefeeds = .RemoveLineFeeds
                _SortData = .SortData
                _SortColumn1 = .SortColumn1
                _SortColumn2 = .SortColumn2
                _SortColumn3 = .SortColumn3
                _SortAD1 = .SortAD1
                _SortAD2 = .SortAD2
                _SortAD3 = .SortAD3
                _SpecialRowSelection = .SpecialRowSelection
                _RowSelectionStartPosition = .RowSelectionStartPosition
                _RowSelectionNumberOfRows = .RowSelectionNumberOfRows
                _SpecialColumnSelection = .SpecialColumnSelection
                _ColumnSelection = .ColumnSelection
                _ColumnsRightToLeft = .ColumnsRightToLeft
                _Randomize = .RandomizeRows
                _FilterData = .Filter
                _FilterString = .FilterText
            End If
            ' Disposed explicitly because the With block does not dispose the dialog.
            .Dispose()
        End With
    End Sub
End Class
