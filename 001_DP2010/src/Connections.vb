<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class Connections
    Inherits System.Windows.Forms.Form

#Region "Private constants and variables"
    ''' <summary>
    ''' A lone carriage return, Chr(13), not the vbCrLf pair.
    ''' </summary>
    Private Const separator As String = vbCr
    ''' <summary>
    ''' Type codes are uppercase except the Twitter one. Any case-sensitive match against them must
    ''' use the casing exactly as written here.
    ''' </summary>
    Private Const ccTypeCodeGroupMicrosoft As String = "MICROSOFT"
    ''' <summary>
    ''' Each code is a whole-string value. Several are prefixes of others: MICROSOFT of every
    ''' MICROSOFT... code, GOOGLE of GOOGLECALENDAR and GOOGLESHEETS, DYNAMICNEWS of DYNAMICNEWS2,
    ''' and DYNAMICWEATHER of DYNAMICWEATHERFORECASTIO. A StartsWith or Contains test must therefore
    ''' test the longer code first or compare whole strings.
    ''' </summary>
    Private Const ccTypeCodeMicrosoftAccess As String = "MICROSOFTACCESS"
    Private Const ccTypeCodeMicrosoftSQLServer As String = "MICROSOFTSQLSERVER"
    Private Const ccTypeCodeMySQL As String = "MYSQL"
    Private Const ccTypeCodeOracle As String = "ORACLE"
    Private Const ccTypeCodeODBC As String = "ODBC"
    Private Const ccTypeCodeOLEDB As String = "OLEDB"
    Private Const ccTypeCodeExcel As String = "EXCEL"
    Private Const ccTypeCodeText As String = "TEXT"
    Private Const ccTypeCodeXML As String = "XML"
    Private Const ccTypeCodeRSS As String = "RSS"
    Private Const ccTypeCodeTwitter As String = "Twitter"
    Private Const ccTypeCodeJSON As String = "JSON"
    ''' <summary>
    ''' The member name has a lowercase o, but the value is all uppercase, so a case-sensitive match
    ''' must use ODATA, not oData.
    ''' </summary>
    Private Const ccTypeCodeoData As String = "ODATA"
    Private Const ccTypeCodeDynamicElements As String = "DYNAMICELEMENTS"
    Private Const ccTypeCodeDynamicLikes As String = "DYNAMICLIKES"
    Private Const ccTypeCodeDynamicNews As String = "DYNAMICNEWS"
    Private Const ccTypeCodeDynamicNews2 As String = "DYNAMICNEWS2"
    Private Const ccTypeCodeDynamicWeather As String = "DYNAMICWEATHER"
    Private Const ccTypeCodeDynamicWeatherForecastIO As String = "DYNAMICWEATHERFORECASTIO"
    ''' <summary>
    ''' GOOGLE goes with the group node tnGroupGoogle, though the constant's name has no Group in
    ''' it, unlike ccTypeCodeGroupMicrosoft.
    ''' </summary>
    Private Const ccTypeCodeGoogle As String = "GOOGLE"
    Private Const ccTypeCodeGoogleCalendar As String = "GOOGLECALENDAR"
    Private Const ccTypeCodeGoogleSheets As String = "GOOGLESHEETS"
    Private Const ccTypeCodeMicrosoftSharePoint As String = "MICROSOFTSHAREPOINT"
    Private Const ccTypeCodeMicrosoftExchange As String = "MICROSOFTEXCHANGE"
    Private Const ccTypeCodeMicrosoftYammer As String = "MICROSOFTYAMMER"
    Private Const ccTypeCodeMicrosoftOutlook As String = "MICROSOFTOUTLOOK"
    Private Const ccTypeCodeObsoleteDataProviders As String = "OBSOLETEDATAPROVIDERS"
    Private Const ccTypeCodeOPC As String = "OPC"
    Private Const ccTypeCodeDataPointWeather As String = "DATAPOINTWEATHER"


    ''' <summary>
    ''' Tree nodes for the data source types; the two group nodes hold other nodes rather than
    ''' standing for a single type.
    ''' </summary>
    Private tnGroupMicrosoft As TreeNode
    ''' <summary>
    ''' These fields are only declared here. InitializeComponent creates none of them and adds no
    ''' nodes to TreeViewConnections, so they stay Nothing until other code builds the tree.
    ''' </summary>
    Private tnMicrosoftAccess As TreeNode
    Private tnMicrosoftSQLServer As TreeNode
    Private tnMySQL As TreeNode
    Private tnOracle As TreeNode
    Private tnOLEDB As TreeNode
    Private tnODBC As TreeNode
    Private tnExcel As TreeNode
    Private tnTextfile As TreeNode
    Private tnXML As TreeNode
    Private tnRSSFeed As TreeNode
    Private tnTwitter As TreeNode
    Private tnJSON As TreeNode
    Private tnoData As TreeNode
    Private tnDynamicElements As TreeNode
    Private tnDynamicLikes As TreeNode
    Private tnDynamicNews As TreeNode
    Private tnDynamicNews2 As TreeNode
    Private tnDataPointWeather As TreeNode
    Private tnDynamicWeather As TreeNode
    Private tnDynamicWeatherForecastIO As TreeNode
    ''' <summary>
    ''' tnGroupGoogle is the second of the two group nodes the comment above mentions.
    ''' </summary>
    Private tnGroupGoogle As TreeNode
    Private tnGoogleCalendar As TreeNode
    Private tnGoogleSheets As TreeNode
    Private tnMicrosoftSharePoint As TreeNode
    Private tnMicrosoftExchange As TreeNode
    Private tnMicrosoftYammer As TreeNode
    Private tnMicrosoftOutlook As TreeNode
    Private tnObsoleteDataProviders As TreeNode
    Private tnOPC As TreeNode

    ''' <summary>
    ''' Held per form instance, while the table it fills is shared across instances.
    ''' </summary>
    Private _PreviewThread As Threading.Thread
    ''' <summary>
    ''' Shared, so every open Connections form reads and writes this one table. A second instance
    ''' can replace the data the first is showing.
    ''' </summary>
    Private Shared _PreviewData As DataTable
#End Region

#Region "Controls"

    ''' <summary>
    ''' The designer makes the preview grid read-only, with no user-added or deleted rows and no row
    ''' headers.
    ''' </summary>
    Friend WithEvents DataGridView1 As System.Windows.Forms.DataGridView
    ''' <summary>
    ''' Starts checked, so previewing is on by default.
    ''' </summary>
    Friend WithEvents CheckBoxPreviewData As System.Windows.Forms.CheckBox
    ''' <summary>
    ''' InitializeComponent attaches this menu to TreeViewConnections, so a right-click in the tree
    ''' opens it. Its six items use the same texts as the six side buttons, with a separator between
    ''' the connection items and the query items.
    ''' </summary>
    Friend WithEvents ContextMenuStripType As ContextMenuStrip
    Friend WithEvents ToolStripMenuItemAddConnection As ToolStripMenuItem
    Friend WithEvents ToolStripMenuItemEditConnection As ToolStripMenuItem
    Friend WithEvents ToolStripMenuItemRemoveConnection As ToolStripMenuItem
    Friend WithEvents ToolStripSeparator1 As ToolStripSeparator
    Friend WithEvents ToolStripMenuItemAddQuery As ToolStripMenuItem
    Friend WithEvents ToolStripMenuItemEditQuery As ToolStripMenuItem
    Friend WithEvents ToolStripMenuItemRemoveQuery As ToolStripMenuItem

    ''' <summary>
    ''' The side buttons stand in one column at x=605. The connection buttons are 29 pixels apart (y
    ''' 30, 59, 88), and there is a wider gap before the query buttons (y 131, 160, 189). TabIndex
    ''' runs from 2 to 8, top to bottom.
    ''' </summary>
    Friend WithEvents ButtonAddConnection As System.Windows.Forms.Button
    Friend WithEvents ButtonEditConnection As System.Windows.Forms.Button
    Friend WithEvents ButtonRemoveConnection As System.Windows.Forms.Button
    Friend WithEvents ButtonAddQuery As System.Windows.Forms.Button
    Friend WithEvents ButtonEditQuery As System.Windows.Forms.Button
    Friend WithEvents ButtonRemoveQuery As System.Windows.Forms.Button
    ''' <summary>
    ''' The designer starts this button disabled; only code can enable it.
    ''' </summary>
    Friend WithEvents ButtonRename As System.Windows.Forms.Button
    ''' <summary>
    ''' This panel holds only ButtonReplace, docked to fill it. It sits at the bottom left, opposite
    ''' TableLayoutPanel1 with OK and Cancel at the bottom right.
    ''' </summary>
    Friend WithEvents TableLayoutPanel2 As TableLayoutPanel
    ''' <summary>
    ''' ButtonReplace has no DialogResult, so a click only does what an attached handler does.
    ''' </summary>
    Friend WithEvents ButtonReplace As Button
#End Region

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The Finally block makes the base Dispose run even if disposing the component container
        ' throws.
        Try
            ' ContextMenuStripType and ImageList1 are created with Me.components as their
            ' container, so they are disposed here. The menu is not in the form's Controls
            ' collection, so base Dispose would not reach it.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Connections))
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.OK_Button = New System.Windows.Forms.Button()
        Me.Cancel_Button = New System.Windows.Forms.Button()
        Me.TreeViewConnections = New System.Windows.Forms.TreeView()
        Me.ContextMenuStripType = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.ToolStripMenuItemAddConnection = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItemEditConnection = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItemRemoveConnection = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.ToolStripMenuItemAddQuery = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItemEditQuery = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItemRemoveQuery = New System.Windows.Forms.ToolStripMenuItem()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.ImageList1 = New System.Windows.Forms.ImageList(Me.components)
        Me.LabelPreviewData = New System.Windows.Forms.Label()
        Me.DataGridView1 = New System.Windows.Forms.DataGridView()
        Me.CheckBoxPreviewData = New System.Windows.Forms.CheckBox()
        Me.ButtonAddConnection = New System.Windows.Forms.Button()
        Me.ButtonEditConnection = New System.Windows.Forms.Button()
        Me.ButtonRemoveConnection = New System.Windows.Forms.Button()
        Me.ButtonAddQuery = New System.Windows.Forms.Button()
        Me.ButtonEditQuery = New System.Windows.Forms.Button()
        Me.ButtonRemoveQuery = New System.Windows.Forms.Button()
        Me.ButtonRename = New System.Windows.Forms.Button()
        Me.TableLayoutPanel2 = New System.Windows.Forms.TableLayoutPanel()
        Me.ButtonReplace = New System.Windows.Forms.Button()
        Me.TableLayoutPanel1.SuspendLayout()
        Me.ContextMenuStripType.SuspendLayout()
        CType(Me.DataGridView1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TableLayoutPanel2.SuspendLayout()
        Me.SuspendLayout()
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TableLayoutPanel1.ColumnCount = 2
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.Controls.Add(Me.OK_Button, 0, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.Cancel_Button, 1, 0)
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(602, 465)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 1
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 29.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(146, 29)
        Me.TableLayoutPanel1.TabIndex = 12
        '
        'OK_Button
        '
        Me.OK_Button.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.OK_Button.Location = New System.Drawing.Point(3, 3)
        Me.OK_Button.Name = "OK_Button"
        Me.OK_Button.Size = New System.Drawing.Size(67, 23)
        Me.OK_Button.TabIndex = 0
        Me.OK_Button.Text = "OK"
        '
        'Cancel_Button
        '
        Me.Cancel_Button.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.Cancel_Button.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Cancel_Button.Location = New System.Drawing.Point(76, 3)
        Me.Cancel_Button.Name = "Cancel_Button"
        Me.Cancel_Button.Size = New System.Drawing.Size(67, 23)
        Me.Cancel_Button.TabIndex = 1
        Me.Cancel_Button.Text = "Cancel"
        '
        'TreeViewConnections
        '
        Me.TreeViewConnections.ContextMenuStrip = Me.ContextMenuStripType
        Me.TreeViewConnections.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.TreeViewConnections.HideSelection = False
        Me.TreeViewConnections.Location = New System.Drawing.Point(15, 30)
        Me.TreeViewConnections.Name = "TreeViewConnections"
        Me.TreeViewConnections.Size = New System.Drawing.Size(572, 225)
        Me.TreeViewConnections.TabIndex = 1
        '
        'ContextMenuStripType
        '
        Me.ContextMenuStripType.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripMenuItemAddConnection, Me.ToolStripMenuItemEditConnection, Me.ToolStripMenuItemRemoveConnection, Me.ToolStripSeparator1, Me.ToolStripMenuItemAddQuery, Me.ToolStripMenuItemEditQuery, Me.ToolStripMenuItemRemoveQuery})
        Me.ContextMenuStripType.Name = "ContextMenuStripType"
        Me.ContextMenuStripType.Size = New System.Drawing.Size(181, 142)
        '
        'ToolStripMenuItemAddConnection
        '
        Me.ToolStripMenuItemAddConnection.Name = "ToolStripMenuItemAddConnection"
        Me.ToolStripMenuItemAddConnection.Size = New System.Drawing.Size(180, 22)
        Me.ToolStripMenuItemAddConnection.Text = "Add connection"
        '
        'ToolStripMenuItemEditConnection
        '
        Me.ToolStripMenuItemEditConnection.Name = "ToolStripMenuItemEditConnection"
        Me.ToolStripMenuItemEditConnection.Size = New System.Drawing.Size(180, 22)
        Me.ToolStripMenuItemEditConnection.Text = "Edit connection"
        '
        'ToolStripMenuItemRemoveConnection
        '
        Me.ToolStripMenuItemRemoveConnection.Name = "ToolStripMenuItemRemoveConnection"
        Me.ToolStripMenuItemRemoveConnection.Size = New System.Drawing.Size(180, 22)
        Me.ToolStripMenuItemRemoveConnection.Text = "Remove connection"
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(177, 6)
        '
        'ToolStripMenuItemAddQuery
        '
        Me.ToolStripMenuItemAddQuery.Name = "ToolStripMenuItemAddQuery"
        Me.ToolStripMenuItemAddQuery.Size = New System.Drawing.Size(180, 22)
        Me.ToolStripMenuItemAddQuery.Text = "Add query"
        '
        'ToolStripMenuItemEditQuery
        '
        Me.ToolStripMenuItemEditQuery.Name = "ToolStripMenuItemEditQuery"
        Me.ToolStripMenuItemEditQuery.Size = New System.Drawing.Size(180, 22)
        Me.ToolStripMenuItemEditQuery.Text = "Edit query"
        '
        'ToolStripMenuItemRemoveQuery
        '
        Me.ToolStripMenuItemRemoveQuery.Name = "ToolStripMenuItemRemoveQuery"
        Me.ToolStripMenuItemRemoveQuery.Size = New System.Drawing.Size(180, 22)
        Me.ToolStripMenuItemRemoveQuery.Text = "Remove query"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.Label1.Location = New System.Drawing.Point(12, 9)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(111, 13)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Available connections"
        '
        'ImageList1
        '
        Me.ImageList1.ColorDepth = System.Windows.Forms.ColorDepth.Depth8Bit
        Me.ImageList1.ImageSize = New System.Drawing.Size(16, 16)
        Me.ImageList1.TransparentColor = System.Drawing.Color.Transparent
        '
        'LabelPreviewData
        '
        Me.LabelPreviewData.AutoSize = True
        Me.LabelPreviewData.Location = New System.Drawing.Point(12, 276)
        Me.LabelPreviewData.Name = "LabelPreviewData"
        Me.LabelPreviewData.Size = New System.Drawing.Size(69, 13)
        Me.LabelPreviewData.TabIndex = 9
        Me.LabelPreviewData.Text = "Preview data"
        '
        'DataGridView1
        '
        Me.DataGridView1.AllowUserToAddRows = False
        Me.DataGridView1.AllowUserToDeleteRows = False
        Me.DataGridView1.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.AllCells
        Me.DataGridView1.BackgroundColor = System.Drawing.SystemColors.Control
        Me.DataGridView1.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.DataGridView1.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DataGridView1.EditMode = System.Windows.Forms.DataGridViewEditMode.EditProgrammatically
        Me.DataGridView1.Location = New System.Drawing.Point(15, 297)
        Me.DataGridView1.Name = "DataGridView1"
        Me.DataGridView1.ReadOnly = True
        Me.DataGridView1.RowHeadersVisible = False
        Me.DataGridView1.Size = New System.Drawing.Size(731, 155)
        Me.DataGridView1.TabIndex = 11
        '
        'CheckBoxPreviewData
        '
        Me.CheckBoxPreviewData.AutoSize = True
        Me.CheckBoxPreviewData.Checked = True
        Me.CheckBoxPreviewData.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CheckBoxPreviewData.Location = New System.Drawing.Point(655, 276)
        Me.CheckBoxPreviewData.Name = "CheckBoxPreviewData"
        Me.CheckBoxPreviewData.Size = New System.Drawing.Size(88, 17)
        Me.CheckBoxPreviewData.TabIndex = 10
        Me.CheckBoxPreviewData.Text = "Preview data"
        Me.CheckBoxPreviewData.UseVisualStyleBackColor = True
        '
        'ButtonAddConnection
        '
        Me.ButtonAddConnection.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.ButtonAddConnection.Location = New System.Drawing.Point(605, 30)
        Me.ButtonAddConnection.Name = "ButtonAddConnection"
        Me.ButtonAddConnection.Size = New System.Drawing.Size(140, 23)
        Me.ButtonAddConnection.TabIndex = 2
        Me.ButtonAddConnection.Text = "Add connection"
        Me.ButtonAddConnection.UseVisualStyleBackColor = True
        '
        'ButtonEditConnection
        '
        Me.ButtonEditConnection.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.ButtonEditConnection.Location = New System.Drawing.Point(605, 59)
        Me.ButtonEditConnection.Name = "ButtonEditConnection"
        Me.ButtonEditConnection.Size = New System.Drawing.Size(140, 23)
        Me.ButtonEditConnection.TabIndex = 3
        Me.ButtonEditConnection.Text = "Edit connection"
        Me.ButtonEditConnection.UseVisualStyleBackColor = True
        '
        'ButtonRemoveConnection
        '
        Me.ButtonRemoveConnection.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.ButtonRemoveConnection.Location = New System.Drawing.Point(605, 88)
        Me.ButtonRemoveConnection.Name = "ButtonRemoveConnection"
        Me.ButtonRemoveConnection.Size = New System.Drawing.Size(140, 23)
        Me.ButtonRemoveConnection.TabIndex = 4
        Me.ButtonRemoveConnection.Text = "Remove connection"
        Me.ButtonRemoveConnection.UseVisualStyleBackColor = True
        '
        'ButtonAddQuery
        '
        Me.ButtonAddQuery.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.ButtonAddQuery.Location = New System.Drawing.Point(605, 131)
        Me.ButtonAddQuery.Name = "ButtonAddQuery"
        Me.ButtonAddQuery.Size = New System.Drawing.Size(140, 23)
        Me.ButtonAddQuery.TabIndex = 5
        Me.ButtonAddQuery.Text = "Add query"
        Me.ButtonAddQuery.UseVisualStyleBackColor = True
        '
        'ButtonEditQuery
        '
        Me.ButtonEditQuery.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.ButtonEditQuery.Location = New System.Drawing.Point(605, 160)
        Me.ButtonEditQuery.Name = "ButtonEditQuery"
        Me.ButtonEditQuery.Size = New System.Drawing.Size(140, 23)
        Me.ButtonEditQuery.TabIndex = 6
        Me.ButtonEditQuery.Text = "Edit query"
        Me.ButtonEditQuery.UseVisualStyleBackColor = True
        '
        'ButtonRemoveQuery
        '
        Me.ButtonRemoveQuery.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.ButtonRemoveQuery.Location = New System.Drawing.Point(605, 189)
        Me.ButtonRemoveQuery.Name = "ButtonRemoveQuery"
        Me.ButtonRemoveQuery.Size = New System.Drawing.Size(140, 23)
        Me.ButtonRemoveQuery.TabIndex = 7
        Me.ButtonRemoveQuery.Text = "Remove query"
        Me.ButtonRemoveQuery.UseVisualStyleBackColor = True
        '
        'ButtonRename
        '
        Me.ButtonRename.Enabled = False
        Me.ButtonRename.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.ButtonRename.Location = New System.Drawing.Point(605, 232)
        Me.ButtonRename.Name = "ButtonRename"
        Me.ButtonRename.Size = New System.Drawing.Size(140, 23)
        Me.ButtonRename.TabIndex = 8
        Me.ButtonRename.Text = "Rename"
        Me.ButtonRename.UseVisualStyleBackColor = True
        '
        'TableLayoutPanel2
        '
        Me.TableLayoutPanel2.ColumnCount = 1
        Me.TableLayoutPanel2.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel2.Controls.Add(Me.ButtonReplace, 0, 0)
        Me.TableLayoutPanel2.Location = New System.Drawing.Point(13, 465)
        Me.TableLayoutPanel2.Name = "TableLayoutPanel2"
        Me.TableLayoutPanel2.RowCount = 1
        Me.TableLayoutPanel2.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel2.Size = New System.Drawing.Size(67, 29)
        Me.TableLayoutPanel2.TabIndex = 11
        '
        'ButtonReplace
        '
        Me.ButtonReplace.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ButtonReplace.Location = New System.Drawing.Point(3, 3)
        Me.ButtonReplace.Name = "ButtonReplace"
        Me.ButtonReplace.Size = New System.Drawing.Size(61, 23)
        Me.ButtonReplace.TabIndex = 0
        Me.ButtonReplace.Text = "Replace"
        '
        'Connections
        '
        Me.AcceptButton = Me.OK_Button
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.Cancel_Button
        Me.ClientSize = New System.Drawing.Size(760, 506)
        Me.Controls.Add(Me.ButtonRename)
        Me.Controls.Add(Me.ButtonRemoveQuery)
        Me.Controls.Add(Me.ButtonEditQuery)
        Me.Controls.Add(Me.ButtonAddQuery)
        Me.Controls.Add(Me.ButtonRemoveConnection)
        Me.Controls.Add(Me.ButtonEditConnection)
        Me.Controls.Add(Me.ButtonAddConnection)
        Me.Controls.Add(Me.CheckBoxPreviewData)
        Me.Controls.Add(Me.DataGridView1)
        Me.Controls.Add(Me.LabelPreviewData)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.TreeViewConnections)
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.Controls.Add(Me.TableLayoutPanel2)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "Connections"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Tag = ""
        Me.Text = "Connections"
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.ContextMenuStripType.ResumeLayout(False)
        CType(Me.DataGridView1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TableLayoutPanel2.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    ''' <summary>
    ''' The panel is anchored bottom and right, so OK and Cancel stay in the lower right corner. Its
    ''' two 50 percent columns split its 146 pixels between the two 67-pixel buttons.
    ''' </summary>
    Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
    ''' <summary>
    ''' OK_Button sets no DialogResult, unlike Cancel_Button. Pressing OK or Enter closes the dialog
    ''' only if code sets DialogResult or calls Close.
    ''' </summary>
    Friend WithEvents OK_Button As System.Windows.Forms.Button
    ''' <summary>
    ''' Its DialogResult is Cancel and it is the form's CancelButton. Clicking it or pressing Escape
    ''' therefore closes a modally shown dialog with DialogResult.Cancel, with no handler needed.
    ''' </summary>
    Friend WithEvents Cancel_Button As System.Windows.Forms.Button
    ''' <summary>
    ''' HideSelection is off, so the selected node stays highlighted while the buttons have focus.
    ''' </summary>
    Friend WithEvents TreeViewConnections As System.Windows.Forms.TreeView
    Friend WithEvents Label1 As System.Windows.Forms.Label
    ''' <summary>
    ''' InitializeComponent sets only the 16 by 16 size, 8-bit depth and transparent color. It adds
    ''' no images and assigns the list to no control.
    ''' </summary>
    Friend WithEvents ImageList1 As System.Windows.Forms.ImageList
    ''' <summary>
    ''' This label (y=276) shares one row with CheckBoxPreviewData, which is at the right edge. Both
    ''' sit just above the preview grid at y=297.
    ''' </summary>
    Friend WithEvents LabelPreviewData As System.Windows.Forms.Label

End Class
