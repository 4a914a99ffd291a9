Imports DP2010.DataServer

''' <summary>
''' Dialog that edits one DataConnection. The setter loads the connection's stored settings into the
''' controls. The getter writes the refresh and source choices back. Advanced writes the remaining
''' options as soon as its own dialog returns OK.
''' </summary>
Public Class DatabaseObject
    ''' <summary>
    ''' Mirrors OK_Button.Enabled, and only the Valid setter writes it.
    ''' </summary>
    Private _valid As Boolean
    ''' <summary>
    ''' Only the Loaded property reads or writes this flag, and it turns True at the very end of the
    ''' DataConnection setter. IsValid never looks at it, so validation and the OK button behave the
    ''' same before and after loading. The flag only records that the setter reached its last steps
    ''' without an exception.
    ''' </summary>
    Private _loaded As Boolean = False
    ''' <summary>
    ''' Nothing until the DataConnection setter runs. The getter, Test, Advanced and
    ''' PopulateDataTable all dereference it, so the setter must be called before the dialog is used
    ''' or read.
    ''' </summary>
    Private _connection As DataConnection
    ''' <summary>
    ''' Preview rows from the last PopulateDataTable call, and Nothing until Test or Advanced loads
    ''' it. It is never cleared, so after the source changes Advanced keeps reusing the old rows
    ''' unless Test replaces them.
    ''' </summary>
    Private _dtPreview As DataTable

    ''' <summary>
    ''' Reading this property copies the dialog's refresh mode, interval and source choice into the
    ''' connection and sets the window caption, so every read changes state. Refresh mode and
    ''' interval reach _connection only through this getter.
    ''' </summary>
    Public Property DataConnection() As DataServer.DataConnection
        Get
            ' The log text is built from _connection.Type before anything else happens. Reading
            ' the property before the setter has run therefore fails on this line with a
            ' NullReferenceException, before the caption or any connection field has changed.
            ' Type.ToString gives the enum member name, for example "MySQL" for
            ' enumConnectionTypes.MySQL.
            LogMessageToFile("DataObject - DataConnection - Get " & _connection.Type.ToString)

            ' Only the seven database types below are handled. Any other type is returned
            ' untouched, keeping its stored refresh and SQL settings, and the caption is left as
            ' it was.
            Select Case _connection.Type
                ' Each of the seven branches does the same steps in the same order against its own
                ' settings object: caption, refresh mode, refresh interval, then source mode with
                ' its SQL. For example, continuous refresh, an interval of 30 and "Orders"
                ' selected in Data objects mode leave the Access settings with RefreshContinuously
                ' True, RefreshRate 30, TableDirect True and SQL "Orders". A change made in one
                ' branch has to be repeated in the other six to keep the types consistent.
                Case enumConnectionTypes.MicrosoftAccess
                    ' The caption is set only here, when the result is read, so while the dialog
                    ' is on screen it shows whatever Text held before.
                    Me.Text = "Microsoft Access connection"
                    ' Me.RefreshContinuously reports only the Continuous radio, so if neither
                    ' refresh radio were checked the stored flag would become False, the same as
                    ' once-only.
                    _connection.MicrosoftAccess.RefreshContinuously = Me.RefreshContinuously
                    ' The interval is written in both refresh modes. In once-only mode the spin
                    ' box is disabled but keeps its value, so the interval loaded by the setter
                    ' goes back unchanged. For example, a stored 15 with once-only refresh is
                    ' returned as 15.
                    _connection.MicrosoftAccess.RefreshRate = Me.RefreshRate
                    ' TableDirect is taken straight from the radio, while the If below goes
                    ' through Me.TableDirect. Both read RadioButtonDataObjects.Checked, so the
                    ' flag and the choice of SQL text agree.
                    _connection.MicrosoftAccess.TableDirect = RadioButtonDataObjects.Checked
                    ' When TableDirect is true, the SQL field holds the selected table or view
                    ' name instead of a query. DataObject returns Nothing when no item is
                    ' selected, so SQL can become Nothing here.
                    If Me.TableDirect Then
                        _connection.MicrosoftAccess.SQL = Me.DataObject
                    Else
                        ' The text is written as typed, without trimming, and may be "". The
                        ' getter does not consult Valid or DialogResult, so reading the property
                        ' after Cancel still copies the current text and list selection into the
                        ' connection.
                        _connection.MicrosoftAccess.SQL = Me.CustomSQL
                    End If
                ' Same steps as the Access branch, against the SQL Server settings object; only
                ' the sub-object and the caption text differ.
                Case enumConnectionTypes.MicrosoftSQLServer
                    Me.Text = "Microsoft SQL Server connection"
                    _connection.MicrosoftSQLServer.RefreshContinuously = Me.RefreshContinuously
                    _connection.MicrosoftSQLServer.RefreshRate = Me.RefreshRate
                    _connection.MicrosoftSQLServer.TableDirect = RadioButtonDataObjects.Checked
                    If Me.TableDirect Then
                        _connection.MicrosoftSQLServer.SQL = Me.DataObject
                    Else
                        _connection.MicrosoftSQLServer.SQL = Me.CustomSQL
                    End If
                ' Exchange stores refresh and source settings like the other six types. Its
                ' IncludeBodies and IncludeRecurrences options are not touched here and change
                ' only through the Advanced dialog.
                Case enumConnectionTypes.MicrosoftExchange
                    Me.Text = "Microsoft Exchange connection"
                    _connection.MicrosoftExchange.RefreshContinuously = Me.RefreshContinuously
                    _connection.MicrosoftExchange.RefreshRate = Me.RefreshRate
                    _connection.MicrosoftExchange.TableDirect = RadioButtonDataObjects.Checked
                    If Me.TableDirect Then
                        _connection.MicrosoftExchange.SQL = Me.DataObject
                    Else
                        _connection.MicrosoftExchange.SQL = Me.CustomSQL
                    End If
                Case enumConnectionTypes.MySQL
                    Me.Text = "MySQL connection"
                    _connection.MySQL.RefreshContinuously = Me.RefreshContinuously
                    _connection.MySQL.RefreshRate = Me.RefreshRate
                    _connection.MySQL.TableDirect = RadioButtonDataObjects.Checked
                    If Me.TableDirect Then
                        _connection.MySQL.SQL = Me.DataObject
                    Else
                        _connection.MySQL.SQL = Me.CustomSQL
                    End If
                Case enumConnectionTypes.ODBC
                    Me.Text = "ODBC connection"
                    _connection.ODBC.RefreshContinuously = Me.RefreshContinuously
                    _connection.ODBC.RefreshRate = Me.RefreshRate
                    _connection.ODBC.TableDirect = RadioButtonDataObjects.Checked
                    If Me.TableDirect Then
                        _connection.ODBC.SQL = Me.DataObject
                    Else
                        _connection.ODBC.SQL = Me.CustomSQL
                    End If
                Case enumConnectionTypes.OLEDB
                    Me.Text = "OLEDB connection"
                    _connection.OLEDB.RefreshContinuously = Me.RefreshContinuously
                    _connection.OLEDB.RefreshRate = Me.RefreshRate
                    _connection.OLEDB.TableDirect = RadioButtonDataObjects.Checked
                    If Me.TableDirect Then
                        _connection.OLEDB.SQL = Me.DataObject
                    Else
                        _connection.OLEDB.SQL = Me.CustomSQL
                    End If
                Case enumConnectionTypes.Oracle
                    Me.Text = "Oracle connection"
                    _connection.Oracle.RefreshContinuously = Me.RefreshContinuously
                    _connection.Oracle.RefreshRate = Me.RefreshRate
                    _connection.Oracle.TableDirect = RadioButtonDataObjects.Checked
                    If Me.TableDirect Then
                        _connection.Oracle.SQL = Me.DataObject
                    Else
                        _connection.Oracle.SQL = Me.CustomSQL
                    End If
            End Select

            ' The connection is returned after the writes above, so the caller sees refresh mode,
            ' interval and source exactly as the controls held them at the moment of reading.
            ' Reading twice with unchanged controls writes the same values twice.
            Return _connection
        End Get
        Set(value As DataServer.DataConnection)
            ' No check is made for Nothing. The first dereference is the DataObjects read below,
            ' which then throws with the wait cursor already on.
            _connection = value
            ' Cursor.Current shows the wait cursor during the blocking load, and UseWaitCursor
            ' keeps it over the form's child controls as well.
            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
            Me.UseWaitCursor = True

            ' The list is filled before the stored selection is restored, because the DataObject
            ' setter can only select names already present in the list.
            ListBoxDataObjects.Items.Clear()
            ' Sorted is switched on before any item is added, so items land in sorted order. Index
            ' 0 below is therefore the first name in that order, not the first name returned by
            ' DataObjects.
            ListBoxDataObjects.Sorted = True
            ' Each call to the setter rebuilds the list from scratch, so setting a second
            ' connection replaces the first one's names rather than adding to them. The names come
            ' from _connection.DataObjects, and a returned Nothing makes li.Count throw.
            Dim li As List(Of String)
            li = _connection.DataObjects
            ' Names are added one at a time in the order DataObjects returns them, and the ListBox
            ' places each one by sort. A name returned twice appears twice, and the DataObject
            ' setter only ever selects the first copy.
            For i = 0 To li.Count - 1
                ListBoxDataObjects.Items.Add(li.Item(i))
            Next

            ' Preselects the first item so that a name that can't be matched, or a custom SQL
            ' connection, still leaves a list selection. With an empty list nothing is selected.
            If ListBoxDataObjects.Items.Count > 0 Then ListBoxDataObjects.SelectedIndex = 0

            ' This line comes after the list is filled, so an exception from DataObjects means no
            ' "Set" entry is logged for this call.
            LogMessageToFile("DataObject - DataConnection - Set " & _connection.Type.ToString)

            ' Types without a case keep the designer defaults for refresh mode, interval and
            ' source.
            Select Case _connection.Type
                ' The stored TableDirect flag decides where the shared SQL field goes. For
                ' example, TableDirect False with SQL "SELECT Name FROM Staff" checks Custom SQL
                ' and puts that query in the text box, while the list keeps its first name
                ' preselected. TableDirect True with SQL "Staff" selects "Staff" in the list if it
                ' is present.
                Case enumConnectionTypes.MicrosoftAccess
                    ' The RefreshContinuously setter flips both refresh radios, and their
                    ' CheckedChanged handlers call SetControls, so the spin box is already enabled
                    ' or disabled at this point.
                    Me.RefreshContinuously = _connection.MicrosoftAccess.RefreshContinuously
                    ' The stored rate must lie between the spin box Minimum and Maximum.
                    ' NumericUpDown throws ArgumentOutOfRangeException otherwise, and the rest of
                    ' this setter does not run.
                    Me.RefreshRate = _connection.MicrosoftAccess.RefreshRate
                    ' TableDirect is restored first because it decides whether the shared SQL
                    ' field is matched against the list or placed in the text box.
                    Me.TableDirect = _connection.MicrosoftAccess.TableDirect
                    ' The condition reads the radio just set by Me.TableDirect, not the stored
                    ' flag. The two agree because the TableDirect setter checks one source radio
                    ' for either value.
                    If Me.TableDirect Then
                        ' A name that is not in the list leaves the preselected first item in
                        ' place.
                        Me.DataObject = _connection.MicrosoftAccess.SQL
                    Else
                        ' A stored SQL of Nothing becomes an empty text box, because TextBox.Text
                        ' turns Nothing into "". OK then stays disabled in Custom SQL mode until
                        ' text is typed.
                        Me.CustomSQL = _connection.MicrosoftAccess.SQL
                    End If
                ' Same restore sequence as the Access branch, reading the SQL Server settings
                ' object.
                Case enumConnectionTypes.MicrosoftSQLServer
                    Me.RefreshContinuously = _connection.MicrosoftSQLServer.RefreshContinuously
                    Me.RefreshRate = _connection.MicrosoftSQLServer.RefreshRate
                    Me.TableDirect = _connection.MicrosoftSQLServer.TableDirect
                    If Me.TableDirect Then
                        Me.DataObject = _connection.MicrosoftSQLServer.SQL
                    Else
                        Me.CustomSQL = _connection.MicrosoftSQLServer.SQL
                    End If
                ' Only refresh and source are restored for Exchange here. Its remaining options
                ' are read when Advanced is clicked, not at load.
                Case enumConnectionTypes.MicrosoftExchange
                    Me.RefreshContinuously = _connection.MicrosoftExchange.RefreshContinuously
                    Me.RefreshRate = _connection.MicrosoftExchange.RefreshRate
                    Me.TableDirect = _connection.MicrosoftExchange.TableDirect
                    If Me.TableDirect Then
                        Me.DataObject = _connection.MicrosoftExchange.SQL
                    Else
                        Me.CustomSQL = _connection.MicrosoftExchange.SQL
                    End If
                Case enumConnectionTypes.MySQL
                    Me.RefreshContinuously = _connection.MySQL.RefreshContinuously
                    Me.RefreshRate = _connection.MySQL.RefreshRate
                    Me.TableDirect = _connection.MySQL.TableDirect
                    If Me.TableDirect Then
                        Me.DataObject = _connection.MySQL.SQL
                    Else
                        Me.CustomSQL = _connection.MySQL.SQL
                    End If
                Case enumConnectionTypes.ODBC
                    Me.RefreshContinuously = _connection.ODBC.RefreshContinuously
                    Me.RefreshRate = _connection.ODBC.RefreshRate
                    Me.TableDirect = _connection.ODBC.TableDirect
                    If Me.TableDirect Then
                        Me.DataObject = _connection.ODBC.SQL
                    Else
                        Me.CustomSQL = _connection.ODBC.SQL
                    End If
                Case enumConnectionTypes.OLEDB
                    Me.RefreshContinuously = _connection.OLEDB.RefreshContinuously
                    Me.RefreshRate = _connection.OLEDB.RefreshRate
                    Me.TableDirect = _connection.OLEDB.TableDirect
                    If Me.TableDirect Then
                        Me.DataObject = _connection.OLEDB.SQL
                    Else
                        Me.CustomSQL = _connection.OLEDB.SQL
                    End If
                Case enumConnectionTypes.Oracle
                    Me.RefreshContinuously = _connection.Oracle.RefreshContinuously
                    Me.RefreshRate = _connection.Oracle.RefreshRate
                    Me.TableDirect = _connection.Oracle.TableDirect
                    If Me.TableDirect Then
                        Me.DataObject = _connection.Oracle.SQL
                    Else
                        Me.CustomSQL = _connection.Oracle.SQL
                    End If
            End Select

            ' CheckedChanged fires only when a radio's state actually changes, and the designer
            ' leaves every source and interval control enabled. This call is still needed when the
            ' loaded values equal the designer defaults.
            SetControls()
            ' Set last, so IsValid sees the restored selection and text and enables OK to match.
            Me.Loaded = True

            ' These two lines are reached only if every step above succeeded. After an exception,
            ' UseWaitCursor stays True on the form and Loaded stays False.
            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
            Me.UseWaitCursor = False
        End Set
    End Property
    ''' <summary>
    ''' Setting Loaded re-runs the validity check whether the value is True or False.
    ''' </summary>
    Public Property Loaded() As Boolean
        Get
            ' Returns the flag that the DataConnection setter sets to True at its end; the field
            ' initializer starts it False.
            Return _loaded
        End Get
        Set(value As Boolean)
            _loaded = value
            ' IsValid recomputes OK from the current radio, list and text state, so assigning
            ' Loaded also forces OK to match the controls.
            IsValid()
        End Set
    End Property
    ''' <summary>
    ''' This setter is the only place that enables OK. The designer starts OK disabled, so it stays
    ''' unusable until IsValid has run.
    ''' </summary>
    Public Property Valid() As Boolean
        Get
            ' Returns the result of the most recent IsValid call without recomputing it.
            Return _valid
        End Get
        Set(ByVal value As Boolean)
            _valid = value
            ' Writing the same value again leaves the button as it was, and every IsValid call
            ' ends here.
            OK_Button.Enabled = value
        End Set
    End Property
    ''' <summary>
    ''' Only the source of the checked radio counts: a list selection for data objects, otherwise
    ''' non-empty SQL text. Switching radios re-runs this check.
    ''' </summary>
    Private Sub IsValid()
        ' Starts False and is overwritten by exactly one of the two branches below, so every call
        ' sets Valid.
        Dim _IsValid As Boolean = False

        ' TextBox.Text is never Nothing, so the Length call cannot fail.
        If RadioButtonDataObjects.Checked Then
            ' For example, after loading a connection whose list has three names, index 0 is
            ' preselected and this yields True. With an empty list the index is -1 and OK stays
            ' disabled in Data objects mode.
            _IsValid = ListBoxDataObjects.SelectedIndex <> -1
        Else
            ' Length is taken without trimming, so text made only of spaces, such as "  " with
            ' length 2, counts as valid, while an empty box gives 0 and disables OK. Any state
            ' other than Data objects checked lands here, including the case where neither source
            ' radio is checked.
            _IsValid = TextBoxCustomSQL.Text.Length > 0
        End If

        ' Assigning through the property rather than the field keeps OK_Button.Enabled in step
        ' with the result.
        Valid = _IsValid
    End Sub

    ''' <summary>
    ''' Returns the table name or the SQL text for the checked source. It can return Nothing when
    ''' the list has no selection, and returns "" only if neither source radio is checked.
    ''' </summary>
    Public Overrides Function ToString() As String
        ' Overrides Form.ToString, which would otherwise report the type name and caption. Code
        ' that shows this form as text gets the chosen table name or query instead.
        If RadioButtonDataObjects.Checked Then
            ' The parentheses only group the expression, so DataObject is returned as is, Nothing
            ' included.
            Return (DataObject)
        Else
            ' The Custom SQL radio is tested explicitly rather than inferred from the other radio
            ' being clear. That is what lets the method fall through to "" when neither is
            ' checked.
            If RadioButtonCustomSQL.Checked Then
                Return CustomSQL
            End If
        End If
        ' Once the DataConnection setter has run for one of the seven handled types, the
        ' TableDirect setter has checked one source radio, so this is not reached for those types.
        Return ""
    End Function
    ''' <summary>
    ''' The selected list entry as text; the setter matches a stored name back to an entry.
    ''' </summary>
    Public Property DataObject() As String
        Get
            ' Nothing when no item is selected, for example when the list is empty.
            If Not ListBoxDataObjects.SelectedItem Is Nothing Then
                ' Items are added as strings, so ToString returns the name exactly as DataObjects
                ' supplied it.
                Return ListBoxDataObjects.SelectedItem.ToString
            Else
                ' Callers that write this into a connection store Nothing as the SQL in that case,
                ' as both the DataConnection getter and PopulateDataTable do.
                Return Nothing
            End If
        End Get
        Set(ByVal value As String)
            ' Exact, case-sensitive match, and the first equal item wins. A value that is not
            ' found, including Nothing, leaves the current selection unchanged.
            For i = 0 To ListBoxDataObjects.Items.Count - 1
                ' Visual Basic's = treats Nothing as an empty string. A Nothing value would match
                ' only an item named "", and any other Nothing lookup leaves the selection as it
                ' was.
                If ListBoxDataObjects.Items.Item(i).ToString = value Then
                    ' Setting SelectedIndex raises SelectedIndexChanged, which runs IsValid. For
                    ' example, with the sorted list "Customers", "Orders", "Staff", a value of
                    ' "Orders" selects index 1.
                    ListBoxDataObjects.SelectedIndex = i
                    Exit For
                End If
            Next
        End Set
    End Property
    ''' <summary>
    ''' Thin wrapper over the text box with no copy of its own, so the text box is the single place
    ''' the query lives.
    ''' </summary>
    Public Property CustomSQL() As String
        Get
            ' Never Nothing; an empty box reads as "".
            Return TextBoxCustomSQL.Text
        End Get
        Set(ByVal value As String)
            ' Assigning Text raises TextChanged when the value differs, and that handler runs
            ' IsValid, so loading a query updates OK at once.
            TextBoxCustomSQL.Text = value
        End Set
    End Property
    ''' <summary>
    ''' True means a listed table or view is used by name. False means the SQL typed in the text box
    ''' is used.
    ''' </summary>
    Public Property TableDirect() As Boolean
        Get
            ' The getter returns False whenever the Data objects radio is clear, including when
            ' neither source radio is checked. Callers therefore treat that state as Custom SQL.
            If RadioButtonDataObjects.Checked Then
                Return True
            Else
                Return False
            End If

        End Get
        Set(ByVal value As Boolean)
            ' Checking one radio in GroupBoxSource unchecks the other, so setting one radio is
            ' enough.
            If value Then
                ' Checking one radio raises CheckedChanged on it and on the radio it unchecks.
                ' SetControls and IsValid can therefore run more than once, and the last run sees
                ' both radios in their final state.
                RadioButtonDataObjects.Checked = True
            Else
                RadioButtonCustomSQL.Checked = True
            End If
        End Set
    End Property
    ''' <summary>
    ''' True when the Continuous radio is checked; the getter does not read the Only once radio.
    ''' </summary>
    Public Property RefreshContinuously() As Boolean
        Get
            Return RadioButtonDataRefreshContinuous.Checked
        End Get
        Set(ByVal value As Boolean)
            ' Setting Checked to False does not check the sibling radio, so both radios are set
            ' explicitly. Each change fires CheckedChanged and with it SetControls.
            RadioButtonDataRefreshOnlyOnce.Checked = Not value
            ' For example, True clears Only once and then checks Continuous, while False checks
            ' Only once and clears Continuous. Either way exactly one refresh radio ends checked,
            ' whatever state the radios started in.
            RadioButtonDataRefreshContinuous.Checked = value
        End Set
    End Property
    ''' <summary>
    ''' The unit is seconds, per the label. The value converts between Decimal and Double on every
    ''' read and write, and the spin box shows one decimal place.
    ''' </summary>
    Public Property RefreshRate() As Double
        Get
            ' Decimal widens to Double implicitly, so a spin box value of 2.5 reads as 2.5.
            Return NumericUpDownRefreshRate.Value
        End Get
        Set(ByVal value As Double)
            ' The Double is converted to Decimal on assignment, for example 30 becomes 30D, and
            ' the spin box range rule then applies to the converted value.
            NumericUpDownRefreshRate.Value = value
        End Set
    End Property
    ''' <summary>
    ''' Reachable only while Valid has enabled OK. Enter also triggers it through AcceptButton, but
    ''' only while the button is enabled.
    ''' </summary>
    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        ' Setting DialogResult on a form shown with ShowDialog ends the modal loop. A modally
        ' shown form closed this way is hidden rather than disposed, so the caller can still read
        ' DataConnection after ShowDialog returns.
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        ' When the form is shown modelessly, DialogResult alone does not close it, and this call
        ' does.
        Me.Close()
    End Sub
    ''' <summary>
    ''' Esc reaches this handler through CancelButton. When the dialog is shown modally, the
    ''' designer DialogResult on Cancel_Button closes it even without this handler.
    ''' </summary>
    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        ' Cancel resets no control. If the caller reads DataConnection afterwards, the getter
        ' still copies the cancelled choices into the connection, so the caller has to check the
        ' dialog result before reading.
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub
    ''' <summary>
    ''' Writes the current source choice into _connection, then queries it and caches the rows in
    ''' _dtPreview. Refresh mode and interval are not written here. Exceptions from the query
    ''' propagate to the caller.
    ''' </summary>
    Private Sub PopulateDataTable()
        ' Read once so every branch uses the same text. This local hides the property of the same
        ' name.
        Dim CustomSQL As String = Me.CustomSQL

        ' Types without a case are queried with the SQL settings already stored on the connection.
        Select Case _connection.Type
            ' Each branch writes only TableDirect and SQL, the same pair the DataConnection getter
            ' writes, and leaves caption and refresh fields alone. For example, a Custom SQL test
            ' of "SELECT * FROM Orders" on an Oracle connection sets Oracle.TableDirect False and
            ' Oracle.SQL to that text before the query runs.
            Case enumConnectionTypes.MicrosoftAccess
                _connection.MicrosoftAccess.TableDirect = RadioButtonDataObjects.Checked
                If Me.TableDirect Then
                    _connection.MicrosoftAccess.SQL = Me.DataObject
                Else
                    ' The local copy is used here. Me.DataObject in the other branch is read fresh
                    ' from the list and can be Nothing when nothing is selected.
                    _connection.MicrosoftAccess.SQL = CustomSQL
                End If
            Case enumConnectionTypes.MicrosoftSQLServer
                _connection.MicrosoftSQLServer.TableDirect = RadioButtonDataObjects.Checked
                If Me.TableDirect Then
                    _connection.MicrosoftSQLServer.SQL = Me.DataObject
                Else
                    _connection.MicrosoftSQLServer.SQL = CustomSQL
                End If
            Case enumConnectionTypes.MicrosoftExchange
                _connection.MicrosoftExchange.TableDirect = RadioButtonDataObjects.Checked
                If Me.TableDirect Then
                    _connection.MicrosoftExchange.SQL = Me.DataObject
                Else
                    _connection.MicrosoftExchange.SQL = CustomSQL
                End If
            Case enumConnectionTypes.MySQL
                _connection.MySQL.TableDirect = RadioButtonDataObjects.Checked
                If Me.TableDirect Then
                    _connection.MySQL.SQL = Me.DataObject
                Else
                    _connection.MySQL.SQL = CustomSQL
                End If
            Case enumConnectionTypes.ODBC
                _connection.ODBC.TableDirect = RadioButtonDataObjects.Checked
                If Me.TableDirect Then
                    _connection.ODBC.SQL = Me.DataObject
                Else
                    _connection.ODBC.SQL = CustomSQL
                End If
            Case enumConnectionTypes.OLEDB
                _connection.OLEDB.TableDirect = RadioButtonDataObjects.Checked
                If Me.TableDirect Then
                    _connection.OLEDB.SQL = Me.DataObject
                Else
                    _connection.OLEDB.SQL = CustomSQL
                End If
            Case enumConnectionTypes.Oracle
                _connection.Oracle.TableDirect = RadioButtonDataObjects.Checked
                If Me.TableDirect Then
                    _connection.Oracle.SQL = Me.DataObject
                Else
                    _connection.Oracle.SQL = CustomSQL
                End If
        End Select

        ' Refresh runs before GetData so the preview reflects the SQL just written.
        _connection.Refresh(True)
        ' If Refresh or GetData throws, _dtPreview keeps the table from the previous successful
        ' call, while the TableDirect and SQL writes above stay on the connection.
        _dtPreview = _connection.GetData
    End Sub
    ''' <summary>
    ''' Test is enabled only in Custom SQL mode (see SetControls), so this checks the typed query.
    ''' </summary>
    Private Sub ButtonTest_Click(sender As System.Object, e As System.EventArgs) Handles ButtonTest.Click
        ' Everything from the wait cursor to the success message sits inside the Try, so an
        ' exception from PopulateDataTable goes to the Catch rather than to the caller. A
        ' successful test also fills _dtPreview, so a later Advanced click reuses these rows
        ' without querying again.
        Try
            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
            Me.UseWaitCursor = True

            ' On failure, _dtPreview keeps its previous value.
            Call PopulateDataTable()

            ' When _ProductCapabilities_ShowMessageBox is not True, both success and failure pass
            ' without any message.
            If _ProductCapabilities_ShowMessageBox = True Then MsgBox("Successfully tested.", MsgBoxStyle.Information, "DataPoint Standard")
        Catch ex As Exception
            ' The cursor is reset before the message box, so the box is not shown over a wait
            ' cursor. Finally resets it again with no further change.
            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
            Me.UseWaitCursor = False

            ' The box shows a fixed prefix followed by the exception's own Message text from the
            ' failing call.
            If _ProductCapabilities_ShowMessageBox = True Then MsgBox("Test failed. " & ex.Message, MsgBoxStyle.Exclamation, "DataPoint Standard")
        Finally
            ' Finally runs on both the success and failure paths, so the form leaves the wait
            ' state whether the test passed or failed.
            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
            Me.UseWaitCursor = False
        End Try
    End Sub
    ''' <summary>
    ''' Radio changes update which controls are enabled and re-run the validity check.
    ''' </summary>
    Private Sub RadioButtonCustomSQL_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles RadioButtonCustomSQL.CheckedChanged
        ' A source switch raises this handler and the one for RadioButtonDataObjects, so the same
        ' two calls can run twice. Each computes its result from the current radios, not from
        ' which one fired.
        SetControls()
        IsValid()
    End Sub
    ''' <summary>
    ''' Same pair of calls as the Custom SQL handler. SetControls only changes Enabled, and IsValid
    ''' only reads Checked, SelectedIndex and Text, so neither call affects the other's result.
    ''' </summary>
    Private Sub RadioButtonDataObjects_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles RadioButtonDataObjects.CheckedChanged
        SetControls()
        IsValid()
    End Sub
    ''' <summary>
    ''' Each source control is enabled only for its own mode, and the interval only for continuous
    ''' refresh. This runs on every radio change and once after loading.
    ''' </summary>
    Private Sub SetControls()
        ' For example, Data objects mode with once-only refresh enables only the list among these
        ' four. Custom SQL mode with continuous refresh enables the text box, Test and the spin
        ' box, and disables the list. Disabling a control keeps its contents, so the list
        ' selection and the typed SQL both survive a switch between modes.
        ListBoxDataObjects.Enabled = RadioButtonDataObjects.Checked
        TextBoxCustomSQL.Enabled = Not RadioButtonDataObjects.Checked
        ButtonTest.Enabled = Not RadioButtonDataObjects.Checked
        ' The interval box follows only the Continuous radio, so it is disabled if neither refresh
        ' radio is checked.
        NumericUpDownRefreshRate.Enabled = RadioButtonDataRefreshContinuous.Checked
    End Sub
    ''' <summary>
    ''' Refresh mode plays no part in IsValid, so the two refresh handlers only update enabled
    ''' states.
    ''' </summary>
    Private Sub RadioButtonDataRefreshOnlyOnce_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles RadioButtonDataRefreshOnlyOnce.CheckedChanged
        SetControls()
    End Sub
    Private Sub RadioButtonDataRefreshContinuous_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles RadioButtonDataRefreshContinuous.CheckedChanged
        SetControls()
    End Sub
    ''' <summary>
    ''' Runs once, before the form is first displayed, and adjusts only two pairs of controls,
    ''' measured in pixels.
    ''' </summary>
    Private Sub DatabaseObject_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
        ' The icon is set first inside the same Try, so a failed resource lookup skips both resize
        ' steps. Any exception here is swallowed, and the dialog then opens with its designer
        ' sizes.
        Try
            ' Set icon

            Me.Icon = Global.DP2010.My.Resources.Resources.ProductIcon

            ' Reduce the height of any controls that overlap the control below them

            Dim ctrlTop As Windows.Forms.Control
            ' Each pair is an upper control and the control placed beneath it; the two variables
            ' are reused for the second pair.
            Dim CtrlBottom As Windows.Forms.Control
            With Me
                ctrlTop = ListBoxDataObjects
                CtrlBottom = RadioButtonCustomSQL
                ' The upper control shrinks only on actual overlap, and then keeps a 10-pixel gap.
                ' For example, a list at top 44 whose bottom reaches 150, above the radio at 145,
                ' gets height 145 - 10 - 44 = 91. At designer sizes the list ends at 137, so
                ' nothing changes.
                If ctrlTop.Top + ctrlTop.Height > CtrlBottom.Top Then
                    ' The new height runs from the upper control's top to 10 pixels above the
                    ' lower control's top, so the upper control's bottom edge lands exactly 10
                    ' pixels above the lower one.
                    ctrlTop.Height = CtrlBottom.Top - 10 - ctrlTop.Top
                End If

                ' Second pair: the SQL text box and the Test button below it.
                ctrlTop = TextBoxCustomSQL
                CtrlBottom = ButtonTest
                ' Same rule as above. A text box at top 168 grown to height 80 ends at 248, past
                ' the Test button at 240, and is cut to 240 - 10 - 168 = 62.
                If ctrlTop.Top + ctrlTop.Height > CtrlBottom.Top Then
                    ' Both pairs sit in the same Try, so an exception while adjusting the first
                    ' pair also skips this one.
                    ctrlTop.Height = CtrlBottom.Top - 10 - ctrlTop.Top
                End If

            End With

        Catch

        End Try


    End Sub
    ''' <summary>
    ''' Opens the options dialog for the connection's type and copies the settings back only when
    ''' that dialog returns OK. The writes go to _connection at once, and nothing in this class
    ''' undoes them if this dialog is later cancelled.
    ''' </summary>
    Private Sub ButtonAdvanced_Click(sender As System.Object, e As System.EventArgs) Handles ButtonAdvanced.Click
        Try
            ' Unlike Test, this sets the form's own Cursor property rather than Cursor.Current and
            ' UseWaitCursor.
            Me.Cursor = Cursors.WaitCursor

            ' Reuses the table from an earlier Test or Advanced click; a query runs only when the
            ' cache is empty.
            If _dtPreview Is Nothing Then
                ' Only this query path writes the current source choice into the connection. When
                ' a cached table exists, the SQL and TableDirect stored on the connection stay as
                ' they were before the click.
                Call PopulateDataTable()
            End If
        Catch ex As Exception
        Finally
            ' Restores the cursor whether the preview load succeeded, failed or was skipped.
            Me.Cursor = Cursors.Default
        End Try

        ' A new options form is created on every click and disposed at the end, so no option state
        ' carries over between clicks except through _connection.
        Dim frm As New ConnectionOptions
        ' A failed preview load is swallowed above, so the options dialog can open without a
        ' DataTable.
        If _dtPreview IsNot Nothing Then
            ' When no table is available, the form's DataTable property is never assigned and
            ' keeps whatever value the options form starts with.
            frm.DataTable = _dtPreview
        End If

        ' Unlike the DataConnection getter, this also covers Excel, RSSFeed, TextFile, Twitter and
        ' XMLFile. A type with no case opens the options dialog with its defaults, and on OK
        ' nothing is written back.
        Select Case _connection.Type
            ' Each branch copies the same 24 options from the connection's settings object into
            ' the form, and the write-back Select below copies the same 24 back for the same type.
            ' Four are named differently on the two sides: Filter and FilterData, FilterText and
            ' FilterString, TimeOut and QueryTimeOut, RandomizeRows and Randomize. Adding an
            ' option means adding it to both Selects in every branch.
            Case enumConnectionTypes.Excel
                frm.ServerSideFirstRows = _connection.Excel.ServerSideFirstRows
                frm.AddRowNumbers = _connection.Excel.AddRowNumbers
                frm.DoNotRefreshBetween = _connection.Excel.DoNotRefreshBetween
                frm.DoNotRefreshBetweenBegin = _connection.Excel.DoNotRefreshBetweenBegin
                frm.DoNotRefreshBetweenEnd = _connection.Excel.DoNotRefreshBetweenEnd
                frm.RemoveHTML = _connection.Excel.RemoveHTML
                frm.RemoveLineFeeds = _connection.Excel.RemoveLineFeeds
                frm.SortData = _connection.Excel.SortData
                frm.SortColumn1 = _connection.Excel.SortColumn1
                frm.SortColumn2 = _connection.Excel.SortColumn2
                frm.SortColumn3 = _connection.Excel.SortColumn3
                frm.SortAD1 = _connection.Excel.SortAD1
                frm.SortAD2 = _connection.Excel.SortAD2
                frm.SortAD3 = _connection.Excel.SortAD3
                frm.SpecialRowSelection = _connection.Excel.SpecialRowSelection
                frm.RowSelectionStartPosition = _connection.Excel.RowSelectionStartPosition
                frm.RowSelectionNumberOfRows = _connection.Excel.RowSelectionNumberOfRows
                frm.Filter = _connection.Excel.FilterData
                frm.FilterText = _connection.Excel.FilterString
                frm.TimeOut = _connection.Excel.QueryTimeOut
                frm.SpecialColumnSelection = _connection.Excel.SpecialColumnSelection
                frm.ColumnSelection = _connection.Excel.ColumnSelection
                frm.ColumnsRightToLeft = _connection.Excel.ColumnsRightToLeft
                frm.RandomizeRows = _connection.Excel.Randomize
            ' Same mapping as Excel, read from the Access settings object. SQL and refresh
            ' settings are not passed to the options form.
            Case enumConnectionTypes.MicrosoftAccess
                frm.ServerSideFirstRows = _connection.MicrosoftAccess.ServerSideFirstRows
                frm.AddRowNumbers = _connection.MicrosoftAccess.AddRowNumbers
                frm.DoNotRefreshBetween = _connection.MicrosoftAccess.DoNotRefreshBetween
                frm.DoNotRefreshBetweenBegin = _connection.MicrosoftAccess.DoNotRefreshBetweenBegin
                frm.DoNotRefreshBetweenEnd = _connection.MicrosoftAccess.DoNotRefreshBetweenEnd
                frm.RemoveHTML = _connection.MicrosoftAccess.RemoveHTML
                frm.RemoveLineFeeds = _connection.MicrosoftAccess.RemoveLineFeeds
                frm.SortData = _connection.MicrosoftAccess.SortData
                frm.SortColumn1 = _connection.MicrosoftAccess.SortColumn1
                frm.SortColumn2 = _connection.MicrosoftAccess.SortColumn2
                frm.SortColumn3 = _connection.MicrosoftAccess.SortColumn3
                frm.SortAD1 = _connection.MicrosoftAccess.SortAD1
                frm.SortAD2 = _connection.MicrosoftAccess.SortAD2
                frm.SortAD3 = _connection.MicrosoftAccess.SortAD3
                frm.SpecialRowSelection = _connection.MicrosoftAccess.SpecialRowSelection
                frm.RowSelectionStartPosition = _connection.MicrosoftAccess.RowSelectionStartPosition
                frm.RowSelectionNumberOfRows = _connection.MicrosoftAccess.RowSelectionNumberOfRows
                frm.Filter = _connection.MicrosoftAccess.FilterData
                frm.FilterText = _connection.MicrosoftAccess.FilterString
                frm.TimeOut = _connection.MicrosoftAccess.QueryTimeOut
                frm.SpecialColumnSelection = _connection.MicrosoftAccess.SpecialColumnSelection
                frm.ColumnSelection = _connection.MicrosoftAccess.ColumnSelection
                frm.ColumnsRightToLeft = _connection.MicrosoftAccess.ColumnsRightToLeft
                frm.RandomizeRows = _connection.MicrosoftAccess.Randomize
            Case enumConnectionTypes.MicrosoftSQLServer
                frm.ServerSideFirstRows = _connection.MicrosoftSQLServer.ServerSideFirstRows
                frm.AddRowNumbers = _connection.MicrosoftSQLServer.AddRowNumbers
                frm.DoNotRefreshBetween = _connection.MicrosoftSQLServer.DoNotRefreshBetween
                frm.DoNotRefreshBetweenBegin = _connection.MicrosoftSQLServer.DoNotRefreshBetweenBegin
                frm.DoNotRefreshBetweenEnd = _connection.MicrosoftSQLServer.DoNotRefreshBetweenEnd
                frm.RemoveHTML = _connection.MicrosoftSQLServer.RemoveHTML
                frm.RemoveLineFeeds = _connection.MicrosoftSQLServer.RemoveLineFeeds
                frm.SortData = _connection.MicrosoftSQLServer.SortData
                frm.SortColumn1 = _connection.MicrosoftSQLServer.SortColumn1
                frm.SortColumn2 = _connection.MicrosoftSQLServer.SortColumn2
                frm.SortColumn3 = _connection.MicrosoftSQLServer.SortColumn3
                frm.SortAD1 = _connection.MicrosoftSQLServer.SortAD1
                frm.SortAD2 = _connection.MicrosoftSQLServer.SortAD2
                frm.SortAD3 = _connection.MicrosoftSQLServer.SortAD3
                frm.SpecialRowSelection = _connection.MicrosoftSQLServer.SpecialRowSelection
                frm.RowSelectionStartPosition = _connection.MicrosoftSQLServer.RowSelectionStartPosition
                frm.RowSelectionNumberOfRows = _connection.MicrosoftSQLServer.RowSelectionNumberOfRows
                frm.Filter = _connection.MicrosoftSQLServer.FilterData
                frm.FilterText = _connection.MicrosoftSQLServer.FilterString
                frm.TimeOut = _connection.MicrosoftSQLServer.QueryTimeOut
                frm.SpecialColumnSelection = _connection.MicrosoftSQLServer.SpecialColumnSelection
                frm.ColumnSelection = _connection.MicrosoftSQLServer.ColumnSelection
                frm.ColumnsRightToLeft = _connection.MicrosoftSQLServer.ColumnsRightToLeft
                frm.RandomizeRows = _connection.MicrosoftSQLServer.Randomize
            ' Exchange first passes the 24 shared options, then two options of its own and the
            ' connection type.
            Case enumConnectionTypes.MicrosoftExchange
                frm.ServerSideFirstRows = _connection.MicrosoftExchange.ServerSideFirstRows
                frm.AddRowNumbers = _connection.MicrosoftExchange.AddRowNumbers
                frm.DoNotRefreshBetween = _connection.MicrosoftExchange.DoNotRefreshBetween
                frm.DoNotRefreshBetweenBegin = _connection.MicrosoftExchange.DoNotRefreshBetweenBegin
                frm.DoNotRefreshBetweenEnd = _connection.MicrosoftExchange.DoNotRefreshBetweenEnd
                frm.RemoveHTML = _connection.MicrosoftExchange.RemoveHTML
                frm.RemoveLineFeeds = _connection.MicrosoftExchange.RemoveLineFeeds
                frm.SortData = _connection.MicrosoftExchange.SortData
                frm.SortColumn1 = _connection.MicrosoftExchange.SortColumn1
                frm.SortColumn2 = _connection.MicrosoftExchange.SortColumn2
                frm.SortColumn3 = _connection.MicrosoftExchange.SortColumn3
                frm.SortAD1 = _connection.MicrosoftExchange.SortAD1
                frm.SortAD2 = _connection.MicrosoftExchange.SortAD2
                frm.SortAD3 = _connection.MicrosoftExchange.SortAD3
                frm.SpecialRowSelection = _connection.MicrosoftExchange.SpecialRowSelection
                frm.RowSelectionStartPosition = _connection.MicrosoftExchange.RowSelectionStartPosition
                frm.RowSelectionNumberOfRows = _connection.MicrosoftExchange.RowSelectionNumberOfRows
                frm.Filter = _connection.MicrosoftExchange.FilterData
                frm.FilterText = _connection.MicrosoftExchange.FilterString
                frm.TimeOut = _connection.MicrosoftExchange.QueryTimeOut
                frm.SpecialColumnSelection = _connection.MicrosoftExchange.SpecialColumnSelection
                frm.ColumnSelection = _connection.MicrosoftExchange.ColumnSelection
                frm.ColumnsRightToLeft = _connection.MicrosoftExchange.ColumnsRightToLeft
                frm.RandomizeRows = _connection.MicrosoftExchange.Randomize

                ' Only Exchange passes IncludeBodies, IncludeRecurrences and ConnectionType. For
                ' every other type, ConnectionType keeps the options form's default.
                frm.IncludeBodies = _connection.MicrosoftExchange.IncludeBodies
                ' IncludeRecurrences is read here and written back at the end of the Exchange
                ' write-back branch, bringing the Exchange round trip to 26 options.
                frm.IncludeRecurrences = _connection.MicrosoftExchange.IncludeRecurrences
                ' ConnectionType is input only and is not read back after the dialog closes.
                frm.ConnectionType = enumConnectionTypes.MicrosoftExchange
            Case enumConnectionTypes.MySQL
                frm.ServerSideFirstRows = _connection.MySQL.ServerSideFirstRows
                frm.AddRowNumbers = _connection.MySQL.AddRowNumbers
                frm.DoNotRefreshBetween = _connection.MySQL.DoNotRefreshBetween
                frm.DoNotRefreshBetweenBegin = _connection.MySQL.DoNotRefreshBetweenBegin
                frm.DoNotRefreshBetweenEnd = _connection.MySQL.DoNotRefreshBetweenEnd
                frm.RemoveHTML = _connection.MySQL.RemoveHTML
                frm.RemoveLineFeeds = _connection.MySQL.RemoveLineFeeds
                frm.SortData = _connection.MySQL.SortData
                frm.SortColumn1 = _connection.MySQL.SortColumn1
                frm.SortColumn2 = _connection.MySQL.SortColumn2
                frm.SortColumn3 = _connection.MySQL.SortColumn3
                frm.SortAD1 = _connection.MySQL.SortAD1
                frm.SortAD2 = _connection.MySQL.SortAD2
                frm.SortAD3 = _connection.MySQL.SortAD3
                frm.SpecialRowSelection = _connection.MySQL.SpecialRowSelection
                frm.RowSelectionStartPosition = _connection.MySQL.RowSelectionStartPosition
                frm.RowSelectionNumberOfRows = _connection.MySQL.RowSelectionNumberOfRows
                frm.Filter = _connection.MySQL.FilterData
                frm.FilterText = _connection.MySQL.FilterString
                frm.TimeOut = _connection.MySQL.QueryTimeOut
                frm.SpecialColumnSelection = _connection.MySQL.SpecialColumnSelection
                frm.ColumnSelection = _connection.MySQL.ColumnSelection
                frm.ColumnsRightToLeft = _connection.MySQL.ColumnsRightToLeft
                frm.RandomizeRows = _connection.MySQL.Randomize
            Case enumConnectionTypes.ODBC
                frm.ServerSideFirstRows = _connection.ODBC.ServerSideFirstRows
                frm.AddRowNumbers = _connection.ODBC.AddRowNumbers
                frm.DoNotRefreshBetween = _connection.ODBC.DoNotRefreshBetween
                frm.DoNotRefreshBetweenBegin = _connection.ODBC.DoNotRefreshBetweenBegin
                frm.DoNotRefreshBetweenEnd = _connection.ODBC.DoNotRefreshBetweenEnd
                frm.RemoveHTML = _connection.ODBC.RemoveHTML
                frm.RemoveLineFeeds = _connection.ODBC.RemoveLineFeeds
                frm.SortData = _connection.ODBC.SortData
                frm.SortColumn1 = _connection.ODBC.SortColumn1
                frm.SortColumn2 = _connection.ODBC.SortColumn2
                frm.SortColumn3 = _connection.ODBC.SortColumn3
                frm.SortAD1 = _connection.ODBC.SortAD1
                frm.SortAD2 = _connection.ODBC.SortAD2
                frm.SortAD3 = _connection.ODBC.SortAD3
                frm.SpecialRowSelection = _connection.ODBC.SpecialRowSelection
                frm.RowSelectionStartPosition = _connection.ODBC.RowSelectionStartPosition
                frm.RowSelectionNumberOfRows = _connection.ODBC.RowSelectionNumberOfRows
                frm.Filter = _connection.ODBC.FilterData
                frm.FilterText = _connection.ODBC.FilterString
                frm.TimeOut = _connection.ODBC.QueryTimeOut
                frm.SpecialColumnSelection = _connection.ODBC.SpecialColumnSelection
                frm.ColumnSelection = _connection.ODBC.ColumnSelection
                frm.ColumnsRightToLeft = _connection.ODBC.ColumnsRightToLeft
                frm.RandomizeRows = _connection.ODBC.Randomize
            Case enumConnectionTypes.OLEDB
                frm.ServerSideFirstRows = _connection.OLEDB.ServerSideFirstRows
                frm.AddRowNumbers = _connection.OLEDB.AddRowNumbers
                frm.DoNotRefreshBetween = _connection.OLEDB.DoNotRefreshBetween
                frm.DoNotRefreshBetweenBegin = _connection.OLEDB.DoNotRefreshBetweenBegin
                frm.DoNotRefreshBetweenEnd = _connection.OLEDB.DoNotRefreshBetweenEnd
                frm.RemoveHTML = _connection.OLEDB.RemoveHTML
                frm.RemoveLineFeeds = _connection.OLEDB.RemoveLineFeeds
                frm.SortData = _connection.OLEDB.SortData
                frm.SortColumn1 = _connection.OLEDB.SortColumn1
                frm.SortColumn2 = _connection.OLEDB.SortColumn2
                frm.SortColumn3 = _connection.OLEDB.SortColumn3
                frm.SortAD1 = _connection.OLEDB.SortAD1
                frm.SortAD2 = _connection.OLEDB.SortAD2
                frm.SortAD3 = _connection.OLEDB.SortAD3
                frm.SpecialRowSelection = _connection.OLEDB.SpecialRowSelection
                frm.RowSelectionStartPosition = _connection.OLEDB.RowSelectionStartPosition
                frm.RowSelectionNumberOfRows = _connection.OLEDB.RowSelectionNumberOfRows
                frm.Filter = _connection.OLEDB.FilterData
                frm.FilterText = _connection.OLEDB.FilterString
                frm.TimeOut = _connection.OLEDB.QueryTimeOut
                frm.SpecialColumnSelection = _connection.OLEDB.SpecialColumnSelection
                frm.ColumnSelection = _connection.OLEDB.ColumnSelection
                frm.ColumnsRightToLeft = _connection.OLEDB.ColumnsRightToLeft
                frm.RandomizeRows = _connection.OLEDB.Randomize
            Case enumConnectionTypes.Oracle
                frm.ServerSideFirstRows = _connection.Oracle.ServerSideFirstRows
                frm.AddRowNumbers = _connection.Oracle.AddRowNumbers
                frm.DoNotRefreshBetween = _connection.Oracle.DoNotRefreshBetween
                frm.DoNotRefreshBetweenBegin = _connection.Oracle.DoNotRefreshBetweenBegin
                frm.DoNotRefreshBetweenEnd = _connection.Oracle.DoNotRefreshBetweenEnd
                frm.RemoveHTML = _connection.Oracle.RemoveHTML
                frm.RemoveLineFeeds = _connection.Oracle.RemoveLineFeeds
                frm.SortData = _connection.Oracle.SortData
                frm.SortColumn1 = _connection.Oracle.SortColumn1
                frm.SortColumn2 = _connection.Oracle.SortColumn2
                frm.SortColumn3 = _connection.Oracle.SortColumn3
                frm.SortAD1 = _connection.Oracle.SortAD1
                frm.SortAD2 = _connection.Oracle.SortAD2
                frm.SortAD3 = _connection.Oracle.SortAD3
                frm.SpecialRowSelection = _connection.Oracle.SpecialRowSelection
                frm.RowSelectionStartPosition = _connection.Oracle.RowSelectionStartPosition
                frm.RowSelectionNumberOfRows = _connection.Oracle.RowSelectionNumberOfRows
                frm.Filter = _connection.Oracle.FilterData
                frm.FilterText = _connection.Oracle.FilterString
                frm.TimeOut = _connection.Oracle.QueryTimeOut
                frm.SpecialColumnSelection = _connection.Oracle.SpecialColumnSelection
                frm.ColumnSelection = _connection.Oracle.ColumnSelection
                frm.ColumnsRightToLeft = _connection.Oracle.ColumnsRightToLeft
                frm.RandomizeRows = _connection.Oracle.Randomize
            ' RSSFeed, like Excel, TextFile, Twitter and XMLFile, gets the same 24 assignments as
            ' the database types; only Exchange passes anything more.
            Case enumConnectionTypes.RSSFeed
                frm.ServerSideFirstRows = _connection.RSSFeed.ServerSideFirstRows
                frm.AddRowNumbers = _connection.RSSFeed.AddRowNumbers
                frm.DoNotRefreshBetween = _connection.RSSFeed.DoNotRefreshBetween
                frm.DoNotRefreshBetweenBegin = _connection.RSSFeed.DoNotRefreshBetweenBegin
                frm.DoNotRefreshBetweenEnd = _connection.RSSFeed.DoNotRefreshBetweenEnd
                frm.RemoveHTML = _connection.RSSFeed.RemoveHTML
                frm.RemoveLineFeeds = _connection.RSSFeed.RemoveLineFeeds
                frm.SortData = _connection.RSSFeed.SortData
                frm.SortColumn1 = _connection.RSSFeed.SortColumn1
                frm.SortColumn2 = _connection.RSSFeed.SortColumn2
                frm.SortColumn3 = _connection.RSSFeed.SortColumn3
                frm.SortAD1 = _connection.RSSFeed.SortAD1
                frm.SortAD2 = _connection.RSSFeed.SortAD2
                frm.SortAD3 = _connection.RSSFeed.SortAD3
                frm.SpecialRowSelection = _connection.RSSFeed.SpecialRowSelection
                frm.RowSelectionStartPosition = _connection.RSSFeed.RowSelectionStartPosition
                frm.RowSelectionNumberOfRows = _connection.RSSFeed.RowSelectionNumberOfRows
                frm.Filter = _connection.RSSFeed.FilterData
                frm.FilterText = _connection.RSSFeed.FilterString
                frm.TimeOut = _connection.RSSFeed.QueryTimeOut
                frm.SpecialColumnSelection = _connection.RSSFeed.SpecialColumnSelection
                frm.ColumnSelection = _connection.RSSFeed.ColumnSelection
                frm.ColumnsRightToLeft = _connection.RSSFeed.ColumnsRightToLeft
                frm.RandomizeRows = _connection.RSSFeed.Randomize
            Case enumConnectionTypes.TextFile
                frm.ServerSideFirstRows = _connection.TextFile.ServerSideFirstRows
                frm.AddRowNumbers = _connection.TextFile.AddRowNumbers
                frm.DoNotRefreshBetween = _connection.TextFile.DoNotRefreshBetween
                frm.DoNotRefreshBetweenBegin = _connection.TextFile.DoNotRefreshBetweenBegin
                frm.DoNotRefreshBetweenEnd = _connection.TextFile.DoNotRefreshBetweenEnd
                frm.RemoveHTML = _connection.TextFile.RemoveHTML
                frm.RemoveLineFeeds = _connection.TextFile.RemoveLineFeeds
                frm.SortData = _connection.TextFile.SortData
                frm.SortColumn1 = _connection.TextFile.SortColumn1
                frm.SortColumn2 = _connection.TextFile.SortColumn2
                frm.SortColumn3 = _connection.TextFile.SortColumn3
                frm.SortAD1 = _connection.TextFile.SortAD1
                frm.SortAD2 = _connection.TextFile.SortAD2
                frm.SortAD3 = _connection.TextFile.SortAD3
                frm.SpecialRowSelection = _connection.TextFile.SpecialRowSelection
                frm.RowSelectionStartPosition = _connection.TextFile.RowSelectionStartPosition
                frm.RowSelectionNumberOfRows = _connection.TextFile.RowSelectionNumberOfRows
                frm.Filter = _connection.TextFile.FilterData
                frm.FilterText = _connection.TextFile.FilterString
                frm.TimeOut = _connection.TextFile.QueryTimeOut
                frm.SpecialColumnSelection = _connection.TextFile.SpecialColumnSelection
                frm.ColumnSelection = _connection.TextFile.ColumnSelection
                frm.ColumnsRightToLeft = _connection.TextFile.ColumnsRightToLeft
                frm.RandomizeRows = _connection.TextFile.Randomize
            Case enumConnectionTypes.Twitter
                frm.ServerSideFirstRows = _connection.Twitter.ServerSideFirstRows
                frm.AddRowNumbers = _connection.Twitter.AddRowNumbers
                frm.DoNotRefreshBetween = _connection.Twitter.DoNotRefreshBetween
                frm.DoNotRefreshBetweenBegin = _connection.Twitter.DoNotRefreshBetweenBegin
                frm.DoNotRefreshBetweenEnd = _connection.Twitter.DoNotRefreshBetweenEnd
                frm.RemoveHTML = _connection.Twitter.RemoveHTML
                frm.RemoveLineFeeds = _connection.Twitter.RemoveLineFeeds
                frm.SortData = _connection.Twitter.SortData
                frm.SortColumn1 = _connection.Twitter.SortColumn1
                frm.SortColumn2 = _connection.Twitter.SortColumn2
                frm.SortColumn3 = _connection.Twitter.SortColumn3
                frm.SortAD1 = _connection.Twitter.SortAD1
                frm.SortAD2 = _connection.Twitter.SortAD2
                frm.SortAD3 = _connection.Twitter.SortAD3
                frm.SpecialRowSelection = _connection.Twitter.SpecialRowSelection
                frm.RowSelectionStartPosition = _connection.Twitter.RowSelectionStartPosition
                frm.RowSelectionNumberOfRows = _connection.Twitter.RowSelectionNumberOfRows
                frm.Filter = _connection.Twitter.FilterData
                frm.FilterText = _connection.Twitter.FilterString
                frm.TimeOut = _connection.Twitter.QueryTimeOut
                frm.SpecialColumnSelection = _connection.Twitter.SpecialColumnSelection
                frm.ColumnSelection = _connection.Twitter.ColumnSelection
                frm.ColumnsRightToLeft = _connection.Twitter.ColumnsRightToLeft
                frm.RandomizeRows = _connection.Twitter.Randomize
            Case enumConnectionTypes.XMLFile
                frm.ServerSideFirstRows = _connection.XMLFile.ServerSideFirstRows
                frm.AddRowNumbers = _connection.XMLFile.AddRowNumbers
                frm.DoNotRefreshBetween = _connection.XMLFile.DoNotRefreshBetween
                frm.DoNotRefreshBetweenBegin = _connection.XMLFile.DoNotRefreshBetweenBegin
                frm.DoNotRefreshBetweenEnd = _connection.XMLFile.DoNotRefreshBetweenEnd
                frm.RemoveHTML = _connection.XMLFile.RemoveHTML
                frm.RemoveLineFeeds = _connection.XMLFile.RemoveLineFeeds
                frm.SortData = _connection.XMLFile.SortData
                frm.SortColumn1 = _connection.XMLFile.SortColumn1
                frm.SortColumn2 = _connection.XMLFile.SortColumn2
                frm.SortColumn3 = _connection.XMLFile.SortColumn3
                frm.SortAD1 = _connection.XMLFile.SortAD1
                frm.SortAD2 = _connection.XMLFile.SortAD2
                frm.SortAD3 = _connection.XMLFile.SortAD3
                frm.SpecialRowSelection = _connection.XMLFile.SpecialRowSelection
                frm.RowSelectionStartPosition = _connection.XMLFile.RowSelectionStartPosition
                frm.RowSelectionNumberOfRows = _connection.XMLFile.RowSelectionNumberOfRows
                frm.Filter = _connection.XMLFile.FilterData
                frm.FilterText = _connection.XMLFile.FilterString
                frm.TimeOut = _connection.XMLFile.QueryTimeOut
                frm.SpecialColumnSelection = _connection.XMLFile.SpecialColumnSelection
                frm.ColumnSelection = _connection.XMLFile.ColumnSelection
                frm.ColumnsRightToLeft = _connection.XMLFile.ColumnsRightToLeft
                frm.RandomizeRows = _connection.XMLFile.Randomize
        End Select

        ' Cancelling or closing the options dialog leaves every option on _connection as it was.
        If frm.ShowDialog = Windows.Forms.DialogResult.OK Then
            ' The type is read again rather than remembered. Nothing in this method changes it
            ' between the two Selects, so the write-back branch matches the one that filled the
            ' form.
            Select Case _connection.Type
                ' Each write-back branch sets ColumnSelection last, after Randomize, while the
                ' load side reads it before ColumnsRightToLeft. Every other option is written in
                ' load order.
                Case enumConnectionTypes.Excel
                    _connection.Excel.ServerSideFirstRows = frm.ServerSideFirstRows
                    _connection.Excel.AddRowNumbers = frm.AddRowNumbers
                    _connection.Excel.DoNotRefreshBetween = frm.DoNotRefreshBetween
                    _connection.Excel.DoNotRefreshBetweenBegin = frm.DoNotRefreshBetweenBegin
                    _connection.Excel.DoNotRefreshBetweenEnd = frm.DoNotRefreshBetweenEnd
                    _connection.Excel.RemoveHTML = frm.RemoveHTML
                    _connection.Excel.RemoveLineFeeds = frm.RemoveLineFeeds
                    _connection.Excel.SortData = frm.SortData
                    _connection.Excel.SortColumn1 = frm.SortColumn1
                    _connection.Excel.SortColumn2 = frm.SortColumn2
                    _connection.Excel.SortColumn3 = frm.SortColumn3
                    _connection.Excel.SortAD1 = frm.SortAD1
                    _connection.Excel.SortAD2 = frm.SortAD2
                    _connection.Excel.SortAD3 = frm.SortAD3
                    _connection.Excel.SpecialRowSelection = frm.SpecialRowSelection
                    _connection.Excel.RowSelectionStartPosition = frm.RowSelectionStartPosition
                    _connection.Excel.RowSelectionNumberOfRows = frm.RowSelectionNumberOfRows
                    _connection.Excel.FilterData = frm.Filter
                    _connection.Excel.FilterString = frm.FilterText
                    _connection.Excel.QueryTimeOut = frm.TimeOut
                    _connection.Excel.SpecialColumnSelection = frm.SpecialColumnSelection
                    _connection.Excel.ColumnsRightToLeft = frm.ColumnsRightToLeft
                    _connection.Excel.Randomize = frm.RandomizeRows
                    _connection.Excel.ColumnSelection = frm.ColumnSelection
                Case enumConnectionTypes.MicrosoftAccess
                    _connection.MicrosoftAccess.ServerSideFirstRows = frm.ServerSideFirstRows
                    _connection.MicrosoftAccess.AddRowNumbers = frm.AddRowNumbers
                    _connection.MicrosoftAccess.DoNotRefreshBetween = frm.DoNotRefreshBetween
                    _connection.MicrosoftAccess.DoNotRefreshBetweenBegin = frm.DoNotRefreshBetweenBegin
                    _connection.MicrosoftAccess.DoNotRefreshBetweenEnd = frm.DoNotRefreshBetweenEnd
                    _connection.MicrosoftAccess.RemoveHTML = frm.RemoveHTML
                    _connection.MicrosoftAccess.RemoveLineFeeds = frm.RemoveLineFeeds
                    _connection.MicrosoftAccess.SortData = frm.SortData
                    _connection.MicrosoftAccess.SortColumn1 = frm.SortColumn1
                    _connection.MicrosoftAccess.SortColumn2 = frm.SortColumn2
                    _connection.MicrosoftAccess.SortColumn3 = frm.SortColumn3
                    _connection.MicrosoftAccess.SortAD1 = frm.SortAD1
                    _connection.MicrosoftAccess.SortAD2 = frm.SortAD2
                    _connection.MicrosoftAccess.SortAD3 = frm.SortAD3
                    _connection.MicrosoftAccess.SpecialRowSelection = frm.SpecialRowSelection
                    _connection.MicrosoftAccess.RowSelectionStartPosition = frm.RowSelectionStartPosition
                    _connection.MicrosoftAccess.RowSelectionNumberOfRows = frm.RowSelectionNumberOfRows
                    _connection.MicrosoftAccess.FilterData = frm.Filter
                    _connection.MicrosoftAccess.FilterString = frm.FilterText
                    _connection.MicrosoftAccess.QueryTimeOut = frm.TimeOut
                    _connection.MicrosoftAccess.SpecialColumnSelection = frm.SpecialColumnSelection
                    _connection.MicrosoftAccess.ColumnsRightToLeft = frm.ColumnsRightToLeft
                    _connection.MicrosoftAccess.Randomize = frm.RandomizeRows
                    _connection.MicrosoftAccess.ColumnSelection = frm.ColumnSelection
                Case enumConnectionTypes.MicrosoftSQLServer
                    _connection.MicrosoftSQLServer.ServerSideFirstRows = frm.ServerSideFirstRows
                    _connection.MicrosoftSQLServer.AddRowNumbers = frm.AddRowNumbers
                    _connection.MicrosoftSQLServer.DoNotRefreshBetween = frm.DoNotRefreshBetween
                    _connection.MicrosoftSQLServer.DoNotRefreshBetweenBegin = frm.DoNotRefreshBetweenBegin
                    _connection.MicrosoftSQLServer.DoNotRefreshBetweenEnd = frm.DoNotRefreshBetweenEnd
                    _connection.MicrosoftSQLServer.RemoveHTML = frm.RemoveHTML
                    _connection.MicrosoftSQLServer.RemoveLineFeeds = frm.RemoveLineFeeds
                    _connection.MicrosoftSQLServer.SortData = frm.SortData
                    _connection.MicrosoftSQLServer.SortColumn1 = frm.SortColumn1
                    _connection.MicrosoftSQLServer.SortColumn2 = frm.SortColumn2
                    _connection.MicrosoftSQLServer.SortColumn3 = frm.SortColumn3
                    _connection.MicrosoftSQLServer.SortAD1 = frm.SortAD1
                    _connection.MicrosoftSQLServer.SortAD2 = frm.SortAD2
                    _connection.MicrosoftSQLServer.SortAD3 = frm.SortAD3
                    _connection.MicrosoftSQLServer.SpecialRowSelection = frm.SpecialRowSelection
                    _connection.MicrosoftSQLServer.RowSelectionStartPosition = frm.RowSelectionStartPosition
                    _connection.MicrosoftSQLServer.RowSelectionNumberOfRows = frm.RowSelectionNumberOfRows
                    _connection.MicrosoftSQLServer.FilterData = frm.Filter
                    _connection.MicrosoftSQLServer.FilterString = frm.FilterText
                    _connection.MicrosoftSQLServer.QueryTimeOut = frm.TimeOut
                    _connection.MicrosoftSQLServer.SpecialColumnSelection = frm.SpecialColumnSelection
                    _connection.MicrosoftSQLServer.ColumnsRightToLeft = frm.ColumnsRightToLeft
                    _connection.MicrosoftSQLServer.Randomize = frm.RandomizeRows
                    _connection.MicrosoftSQLServer.ColumnSelection = frm.ColumnSelection
                Case enumConnectionTypes.MicrosoftExchange
                    _connection.MicrosoftExchange.ServerSideFirstRows = frm.ServerSideFirstRows
                    _connection.MicrosoftExchange.AddRowNumbers = frm.AddRowNumbers
                    _connection.MicrosoftExchange.DoNotRefreshBetween = frm.DoNotRefreshBetween
                    _connection.MicrosoftExchange.DoNotRefreshBetweenBegin = frm.DoNotRefreshBetweenBegin
                    _connection.MicrosoftExchange.DoNotRefreshBetweenEnd = frm.DoNotRefreshBetweenEnd
                    _connection.MicrosoftExchange.RemoveHTML = frm.RemoveHTML
                    _connection.MicrosoftExchange.RemoveLineFeeds = frm.RemoveLineFeeds
                    _connection.MicrosoftExchange.SortData = frm.SortData
                    _connection.MicrosoftExchange.SortColumn1 = frm.SortColumn1
                    _connection.MicrosoftExchange.SortColumn2 = frm.SortColumn2
                    _connection.MicrosoftExchange.SortColumn3 = frm.SortColumn3
                    _connection.MicrosoftExchange.SortAD1 = frm.SortAD1
                    _connection.MicrosoftExchange.SortAD2 = frm.SortAD2
                    _connection.MicrosoftExchange.SortAD3 = frm.SortAD3
                    _connection.MicrosoftExchange.SpecialRowSelection = frm.SpecialRowSelection
                    _connection.MicrosoftExchange.RowSelectionStartPosition = frm.RowSelectionStartPosition
                    _connection.MicrosoftExchange.RowSelectionNumberOfRows = frm.RowSelectionNumberOfRows
                    _connection.MicrosoftExchange.FilterData = frm.Filter
                    _connection.MicrosoftExchange.FilterString = frm.FilterText
                    _connection.MicrosoftExchange.QueryTimeOut = frm.TimeOut
                    _connection.MicrosoftExchange.SpecialColumnSelection = frm.SpecialColumnSelection
                    _connection.MicrosoftExchange.ColumnsRightToLeft = frm.ColumnsRightToLeft
                    _connection.MicrosoftExchange.Randomize = frm.RandomizeRows
                    _connection.MicrosoftExchange.ColumnSelection = frm.ColumnSelection

                    ' The two Exchange-only options are written back only for Exchange.
                    _connection.MicrosoftExchange.IncludeBodies = frm.IncludeBodies
                    _connection.MicrosoftExchange.IncludeRecurrences = frm.IncludeRecurrences
                Case enumConnectionTypes.MySQL
                    _connection.MySQL.ServerSideFirstRows = frm.ServerSideFirstRows
                    _connection.MySQL.AddRowNumbers = frm.AddRowNumbers
                    _connection.MySQL.DoNotRefreshBetween = frm.DoNotRefreshBetween
                    _connection.MySQL.DoNotRefreshBetweenBegin = frm.DoNotRefreshBetweenBegin
                    _connection.MySQL.DoNotRefreshBetweenEnd = frm.DoNotRefreshBetweenEnd
                    _connection.MySQL.RemoveHTML = frm.RemoveHTML
                    _connection.MySQL.RemoveLineFeeds = frm.RemoveLineFeeds
                    _connection.MySQL.SortData = frm.SortData
                    _connection.MySQL.SortColumn1 = frm.SortColumn1
                    _connection.MySQL.SortColumn2 = frm.SortColumn2
                    _connection.MySQL.SortColumn3 = frm.SortColumn3
                    _connection.MySQL.SortAD1 = frm.SortAD1
                    _connection.MySQL.SortAD2 = frm.SortAD2
                    _connection.MySQL.SortAD3 = frm.SortAD3
                    _connection.MySQL.SpecialRowSelection = frm.SpecialRowSelection
                    _connection.MySQL.RowSelectionStartPosition = frm.RowSelectionStartPosition
                    _connection.MySQL.RowSelectionNumberOfRows = frm.RowSelectionNumberOfRows
                    _connection.MySQL.FilterData = frm.Filter
                    _connection.MySQL.FilterString = frm.FilterText
                    _connection.MySQL.QueryTimeOut = frm.TimeOut
                    _connection.MySQL.SpecialColumnSelection = frm.SpecialColumnSelection
                    _connection.MySQL.ColumnsRightToLeft = frm.ColumnsRightToLeft
                    _connection.MySQL.Randomize = frm.RandomizeRows
                    _connection.MySQL.ColumnSelection = frm.ColumnSelection
                Case enumConnectionTypes.ODBC
                    _connection.ODBC.ServerSideFirstRows = frm.ServerSideFirstRows
                    _connection.ODBC.AddRowNumbers = frm.AddRowNumbers
                    _connection.ODBC.DoNotRefreshBetween = frm.DoNotRefreshBetween
                    _connection.ODBC.DoNotRefreshBetweenBegin = frm.DoNotRefreshBetweenBegin
                    _connection.ODBC.DoNotRefreshBetweenEnd = frm.DoNotRefreshBetweenEnd
                    _connection.ODBC.RemoveHTML = frm.RemoveHTML
                    _connection.ODBC.RemoveLineFeeds = frm.RemoveLineFeeds
                    _connection.ODBC.SortData = frm.SortData
                    _connection.ODBC.SortColumn1 = frm.SortColumn1
                    _connection.ODBC.SortColumn2 = frm.SortColumn2
                    _connection.ODBC.SortColumn3 = frm.SortColumn3
                    _connection.ODBC.SortAD1 = frm.SortAD1
                    _connection.ODBC.SortAD2 = frm.SortAD2
                    _connection.ODBC.SortAD3 = frm.SortAD3
                    _connection.ODBC.SpecialRowSelection = frm.SpecialRowSelection
                    _connection.ODBC.RowSelectionStartPosition = frm.RowSelectionStartPosition
                    _connection.ODBC.RowSelectionNumberOfRows = frm.RowSelectionNumberOfRows
                    _connection.ODBC.FilterData = frm.Filter
                    _connection.ODBC.FilterString = frm.FilterText
                    _connection.ODBC.QueryTimeOut = frm.TimeOut
                    _connection.ODBC.SpecialColumnSelection = frm.SpecialColumnSelection
                    _connection.ODBC.ColumnsRightToLeft = frm.ColumnsRightToLeft
                    _connection.ODBC.Randomize = frm.RandomizeRows
                    _connection.ODBC.ColumnSelection = frm.ColumnSelection
                Case enumConnectionTypes.OLEDB
                    _connection.OLEDB.ServerSideFirstRows = frm.ServerSideFirstRows
                    _connection.OLEDB.AddRowNumbers = frm.AddRowNumbers
                    _connection.OLEDB.DoNotRefreshBetween = frm.DoNotRefreshBetween
                    _connection.OLEDB.DoNotRefreshBetweenBegin = frm.DoNotRefreshBetweenBegin
                    _connection.OLEDB.DoNotRefreshBetweenEnd = frm.DoNotRefreshBetweenEnd
                    _connection.OLEDB.RemoveHTML = frm.RemoveHTML
                    _connection.OLEDB.RemoveLineFeeds = frm.RemoveLineFeeds
                    _connection.OLEDB.SortData = frm.SortData
                    _connection.OLEDB.SortColumn1 = frm.SortColumn1
                    _connection.OLEDB.SortColumn2 = frm.SortColumn2
                    _connection.OLEDB.SortColumn3 = frm.SortColumn3
                    _connection.OLEDB.SortAD1 = frm.SortAD1
                    _connection.OLEDB.SortAD2 = frm.SortAD2
                    _connection.OLEDB.SortAD3 = frm.SortAD3
                    _connection.OLEDB.SpecialRowSelection = frm.SpecialRowSelection
                    _connection.OLEDB.RowSelectionStartPosition = frm.RowSelectionStartPosition
                    _connection.OLEDB.RowSelectionNumberOfRows = frm.RowSelectionNumberOfRows
                    _connection.OLEDB.FilterData = frm.Filter
                    _connection.OLEDB.FilterString = frm.FilterText
                    _connection.OLEDB.QueryTimeOut = frm.TimeOut
                    _connection.OLEDB.SpecialColumnSelection = frm.SpecialColumnSelection
                    _connection.OLEDB.ColumnsRightToLeft = frm.ColumnsRightToLeft
                    _connection.OLEDB.Randomize = frm.RandomizeRows
                    _connection.OLEDB.ColumnSelection = frm.ColumnSelection
                Case enumConnectionTypes.Oracle
                    _connection.Oracle.ServerSideFirstRows = frm.ServerSideFirstRows
                    _connection.Oracle.AddRowNumbers = frm.AddRowNumbers
                    _connection.Oracle.DoNotRefreshBetween = frm.DoNotRefreshBetween
                    _connection.Oracle.DoNotRefreshBetweenBegin = frm.DoNotRefreshBetweenBegin
                    _connection.Oracle.DoNotRefreshBetweenEnd = frm.DoNotRefreshBetweenEnd
                    _connection.Oracle.RemoveHTML = frm.RemoveHTML
                    _connection.Oracle.RemoveLineFeeds = frm.RemoveLineFeeds
                    _connection.Oracle.SortData = frm.SortData
                    _connection.Oracle.SortColumn1 = frm.SortColumn1
                    _connection.Oracle.SortColumn2 = frm.SortColumn2
                    _connection.Oracle.SortColumn3 = frm.SortColumn3
                    _connection.Oracle.SortAD1 = frm.SortAD1
                    _connection.Oracle.SortAD2 = frm.SortAD2
                    _connection.Oracle.SortAD3 = frm.SortAD3
                    _connection.Oracle.SpecialRowSelection = frm.SpecialRowSelection
                    _connection.Oracle.RowSelectionStartPosition = frm.RowSelectionStartPosition
                    _connection.Oracle.RowSelectionNumberOfRows = frm.RowSelectionNumberOfRows
                    _connection.Oracle.FilterData = frm.Filter
                    _connection.Oracle.FilterString = frm.FilterText
                    _connection.Oracle.QueryTimeOut = frm.TimeOut
                    _connection.Oracle.SpecialColumnSelection = frm.SpecialColumnSelection
                    _connection.Oracle.ColumnsRightToLeft = frm.ColumnsRightToLeft
                    _connection.Oracle.Randomize = frm.RandomizeRows
                    _connection.Oracle.ColumnSelection = frm.ColumnSelection
                ' The file and feed types are written back exactly like the database types. For
                ' these five, Advanced is the only path in this class that changes their settings,
                ' because neither the DataConnection getter nor PopulateDataTable has a case for
                ' them.
                Case enumConnectionTypes.RSSFeed
                    _connection.RSSFeed.ServerSideFirstRows = frm.ServerSideFirstRows
                    _connection.RSSFeed.AddRowNumbers = frm.AddRowNumbers
                    _connection.RSSFeed.DoNotRefreshBetween = frm.DoNotRefreshBetween
                    _connection.RSSFeed.DoNotRefreshBetweenBegin = frm.DoNotRefreshBetweenBegin
                    _connection.RSSFeed.DoNotRefreshBetweenEnd = frm.DoNotRefreshBetweenEnd
                    _connection.RSSFeed.RemoveHTML = frm.RemoveHTML
                    _connection.RSSFeed.RemoveLineFeeds = frm.RemoveLineFeeds
                    _connection.RSSFeed.SortData = frm.SortData
                    _connection.RSSFeed.SortColumn1 = frm.SortColumn1
                    _connection.RSSFeed.SortColumn2 = frm.SortColumn2
                    _connection.RSSFeed.SortColumn3 = frm.SortColumn3
                    _connection.RSSFeed.SortAD1 = frm.SortAD1
                    _connection.RSSFeed.SortAD2 = frm.SortAD2
                    _connection.RSSFeed.SortAD3 = frm.SortAD3
                    _connection.RSSFeed.SpecialRowSelection = frm.SpecialRowSelection
                    _connection.RSSFeed.RowSelectionStartPosition = frm.RowSelectionStartPosition
                    _connection.RSSFeed.RowSelectionNumberOfRows = frm.RowSelectionNumberOfRows
                    _connection.RSSFeed.FilterData = frm.Filter
                    _connection.RSSFeed.FilterString = frm.FilterText
                    _connection.RSSFeed.QueryTimeOut = frm.TimeOut
                    _connection.RSSFeed.SpecialColumnSelection = frm.SpecialColumnSelection
                    _connection.RSSFeed.ColumnsRightToLeft = frm.ColumnsRightToLeft
                    _connection.RSSFeed.Randomize = frm.RandomizeRows
                    _connection.RSSFeed.ColumnSelection = frm.ColumnSelection
                Case enumConnectionTypes.TextFile
                    _connection.TextFile.ServerSideFirstRows = frm.ServerSideFirstRows
                    _connection.TextFile.AddRowNumbers = frm.AddRowNumbers
                    _connection.TextFile.DoNotRefreshBetween = frm.DoNotRefreshBetween
                    _connection.TextFile.DoNotRefreshBetweenBegin = frm.DoNotRefreshBetweenBegin
                    _connection.TextFile.DoNotRefreshBetweenEnd = frm.DoNotRefreshBetweenEnd
                    _connection.TextFile.RemoveHTML = frm.RemoveHTML
                    _connection.TextFile.RemoveLineFeeds = frm.RemoveLineFeeds
                    _connection.TextFile.SortData = frm.SortData
                    _connection.TextFile.SortColumn1 = frm.SortColumn1
                    _connection.TextFile.SortColumn2 = frm.SortColumn2
                    _connection.TextFile.SortColumn3 = frm.SortColumn3
                    _connection.TextFile.SortAD1 = frm.SortAD1
                    _connection.TextFile.SortAD2 = frm.SortAD2
                    _connection.TextFile.SortAD3 = frm.SortAD3
                    _connection.TextFile.SpecialRowSelection = frm.SpecialRowSelection
                    _connection.TextFile.RowSelectionStartPosition = frm.RowSelectionStartPosition
                    _connection.TextFile.RowSelectionNumberOfRows = frm.RowSelectionNumberOfRows
                    _connection.TextFile.FilterData = frm.Filter
                    _connection.TextFile.FilterString = frm.FilterText
                    _connection.TextFile.QueryTimeOut = frm.TimeOut
                    _connection.TextFile.SpecialColumnSelection = frm.SpecialColumnSelection
                    _connection.TextFile.ColumnsRightToLeft = frm.ColumnsRightToLeft
                    _connection.TextFile.Randomize = frm.RandomizeRows
                    _connection.TextFile.ColumnSelection = frm.ColumnSelection
                Case enumConnectionTypes.Twitter
                    _connection.Twitter.ServerSideFirstRows = frm.ServerSideFirstRows
                    _connection.Twitter.AddRowNumbers = frm.AddRowNumbers
                    _connection.Twitter.DoNotRefreshBetween = frm.DoNotRefreshBetween
                    _connection.Twitter.DoNotRefreshBetweenBegin = frm.DoNotRefreshBetweenBegin
                    _connection.Twitter.DoNotRefreshBetweenEnd = frm.DoNotRefreshBetweenEnd
                    _connection.Twitter.RemoveHTML = frm.RemoveHTML
                    _connection.Twitter.RemoveLineFeeds = frm.RemoveLineFeeds
                    _connection.Twitter.SortData = frm.SortData
                    _connection.Twitter.SortColumn1 = frm.SortColumn1
                    _connection.Twitter.SortColumn2 = frm.SortColumn2
                    _connection.Twitter.SortColumn3 = frm.SortColumn3
                    _connection.Twitter.SortAD1 = frm.SortAD1
                    _connection.Twitter.SortAD2 = frm.SortAD2
                    _connection.Twitter.SortAD3 = frm.SortAD3
                    _connection.Twitter.SpecialRowSelection = frm.SpecialRowSelection
                    _connection.Twitter.RowSelectionStartPosition = frm.RowSelectionStartPosition
                    _connection.Twitter.RowSelectionNumberOfRows = frm.RowSelectionNumberOfRows
                    _connection.Twitter.FilterData = frm.Filter
                    _connection.Twitter.FilterString = frm.FilterText
                    _connection.Twitter.QueryTimeOut = frm.TimeOut
                    _connection.Twitter.SpecialColumnSelection = frm.SpecialColumnSelection
                    _connection.Twitter.ColumnsRightToLeft = frm.ColumnsRightToLeft
                    _connection.Twitter.Randomize = frm.RandomizeRows
                    _connection.Twitter.ColumnSelection = frm.ColumnSelection
                Case enumConnectionTypes.XMLFile
                    _connection.XMLFile.ServerSideFirstRows = frm.ServerSideFirstRows
                    _connection.XMLFile.AddRowNumbers = frm.AddRowNumbers
                    _connection.XMLFile.DoNotRefreshBetween = frm.DoNotRefreshBetween
                    _connection.XMLFile.DoNotRefreshBetweenBegin = frm.DoNotRefreshBetweenBegin
                    _connection.XMLFile.DoNotRefreshBetweenEnd = frm.DoNotRefreshBetweenEnd
                    _connection.XMLFile.RemoveHTML = frm.RemoveHTML
                    _connection.XMLFile.RemoveLineFeeds = frm.RemoveLineFeeds
                    _connection.XMLFile.SortData = frm.SortData
                    _connection.XMLFile.SortColumn1 = frm.SortColumn1
                    _connection.XMLFile.SortColumn2 = frm.SortColumn2
                    _connection.XMLFile.SortColumn3 = frm.SortColumn3
                    _connection.XMLFile.SortAD1 = frm.SortAD1
                    _connection.XMLFile.SortAD2 = frm.SortAD2
                    _connection.XMLFile.SortAD3 = frm.SortAD3
                    _connection.XMLFile.SpecialRowSelection = frm.SpecialRowSelection
                    _connection.XMLFile.RowSelectionStartPosition = frm.RowSelectionStartPosition
                    _connection.XMLFile.RowSelectionNumberOfRows = frm.RowSelectionNumberOfRows
                    _connection.XMLFile.FilterData = frm.Filter
                    _connection.XMLFile.FilterString = frm.FilterText
                    _connection.XMLFile.QueryTimeOut = frm.TimeOut
                    _connection.XMLFile.SpecialColumnSelection = frm.SpecialColumnSelection
                    _connection.XMLFile.ColumnsRightToLeft = frm.ColumnsRightToLeft
                    _connection.XMLFile.Randomize = frm.RandomizeRows
                    _connection.XMLFile.ColumnSelection = frm.ColumnSelection
            End Select
        End If
        ' Runs after both OK and Cancel, because a modally shown form is not disposed by closing.
        frm.Dispose()
    End Sub
    ''' <summary>
    ''' Typing re-runs the validity check so OK follows the text.
    ''' </summary>
    Private Sub TextBoxCustomSQL_TextChanged(sender As System.Object, e As System.EventArgs) Handles TextBoxCustomSQL.TextChanged
        ' Every keystroke, paste or programmatic Text assignment lands here, including the
        ' CustomSQL setter during loading. OK therefore tracks the text even in Data objects mode,
        ' where IsValid ignores it.
        IsValid()
    End Sub
    ''' <summary>
    ''' A change in list selection re-runs the validity check the same way.
    ''' </summary>
    Private Sub ListBoxDataObjects_SelectedIndexChanged(sender As System.Object, e As System.EventArgs) Handles ListBoxDataObjects.SelectedIndexChanged
        ' Fires when a user click, the DataObject setter or the preselect in the DataConnection
        ' setter changes the index. An index of -1 disables OK in Data objects mode.
        IsValid()
    End Sub
End Class
