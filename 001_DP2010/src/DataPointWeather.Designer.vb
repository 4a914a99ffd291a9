<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DataPointWeather
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(DataPointWeather))
        Me.LabelWeatherLocation = New System.Windows.Forms.Label()
        Me.TextBoxWeatherLocation = New System.Windows.Forms.TextBox()
        Me.LabelCelciusOrFahrenheit = New System.Windows.Forms.Label()
        Me.ComboBoxCelciusOrFahrenheit = New System.Windows.Forms.ComboBox()
        Me.LabelImperialOrMetric = New System.Windows.Forms.Label()
        Me.ComboBoxImperialOrMetric = New System.Windows.Forms.ComboBox()
        Me.LabelLanguage = New System.Windows.Forms.Label()
        Me.ComboBoxLanguage = New System.Windows.Forms.ComboBox()
        Me.LabelIconSet = New System.Windows.Forms.Label()
        Me.TextBoxIconSet = New System.Windows.Forms.TextBox()
        Me.LabelRefreshRate = New System.Windows.Forms.Label()
        Me.NumericUpDownRefreshRate = New System.Windows.Forms.NumericUpDown()
        Me.LabelRefreshRateUnits = New System.Windows.Forms.Label()
        Me.ButtonAdvanced = New System.Windows.Forms.Button()
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.OK_Button = New System.Windows.Forms.Button()
        Me.Cancel_Button = New System.Windows.Forms.Button()
        Me.TableLayoutPanel1.SuspendLayout()
        CType(Me.NumericUpDownRefreshRate, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'LabelWeatherLocation
        '
        Me.LabelWeatherLocation.AutoSize = True
        Me.LabelWeatherLocation.Location = New System.Drawing.Point(12, 18)
        Me.LabelWeatherLocation.Text = "Location:"
        Me.LabelWeatherLocation.Name = "LabelWeatherLocation"
        Me.LabelWeatherLocation.TabIndex = 0
        '
        'TextBoxWeatherLocation
        '
        Me.TextBoxWeatherLocation.Location = New System.Drawing.Point(150, 15)
        Me.TextBoxWeatherLocation.Size = New System.Drawing.Size(300, 20)
        Me.TextBoxWeatherLocation.Name = "TextBoxWeatherLocation"
        Me.TextBoxWeatherLocation.TabIndex = 1
        '
        'LabelCelciusOrFahrenheit
        '
        Me.LabelCelciusOrFahrenheit.AutoSize = True
        Me.LabelCelciusOrFahrenheit.Location = New System.Drawing.Point(12, 45)
        Me.LabelCelciusOrFahrenheit.Text = "Temperature:"
        Me.LabelCelciusOrFahrenheit.Name = "LabelCelciusOrFahrenheit"
        Me.LabelCelciusOrFahrenheit.TabIndex = 2
        '
        'ComboBoxCelciusOrFahrenheit
        '
        Me.ComboBoxCelciusOrFahrenheit.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ComboBoxCelciusOrFahrenheit.FormattingEnabled = True
        Me.ComboBoxCelciusOrFahrenheit.Items.AddRange(New Object() {"Celsius", "Fahrenheit"})
        Me.ComboBoxCelciusOrFahrenheit.Location = New System.Drawing.Point(150, 42)
        Me.ComboBoxCelciusOrFahrenheit.Size = New System.Drawing.Size(300, 21)
        Me.ComboBoxCelciusOrFahrenheit.Name = "ComboBoxCelciusOrFahrenheit"
        Me.ComboBoxCelciusOrFahrenheit.TabIndex = 3
        '
        'LabelImperialOrMetric
        '
        Me.LabelImperialOrMetric.AutoSize = True
        Me.LabelImperialOrMetric.Location = New System.Drawing.Point(12, 72)
        Me.LabelImperialOrMetric.Text = "Distances:"
        Me.LabelImperialOrMetric.Name = "LabelImperialOrMetric"
        Me.LabelImperialOrMetric.TabIndex = 4
        '
        'ComboBoxImperialOrMetric
        '
        Me.ComboBoxImperialOrMetric.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ComboBoxImperialOrMetric.FormattingEnabled = True
        Me.ComboBoxImperialOrMetric.Items.AddRange(New Object() {"Kilometres", "Miles"})
        Me.ComboBoxImperialOrMetric.Location = New System.Drawing.Point(150, 69)
        Me.ComboBoxImperialOrMetric.Size = New System.Drawing.Size(300, 21)
        Me.ComboBoxImperialOrMetric.Name = "ComboBoxImperialOrMetric"
        Me.ComboBoxImperialOrMetric.TabIndex = 5
        '
        'LabelLanguage
        '
        Me.LabelLanguage.AutoSize = True
        Me.LabelLanguage.Location = New System.Drawing.Point(12, 99)
        Me.LabelLanguage.Text = "Language:"
        Me.LabelLanguage.Name = "LabelLanguage"
        Me.LabelLanguage.TabIndex = 6
        '
        'ComboBoxLanguage
        '
        Me.ComboBoxLanguage.FormattingEnabled = True
        Me.ComboBoxLanguage.Items.AddRange(New Object() {"en", "de", "fr", "es", "it", "nl", "pt", "sv", "da", "no", "fi", "pl", "tr", "ru", "ja", "zh"})
        Me.ComboBoxLanguage.Location = New System.Drawing.Point(150, 96)
        Me.ComboBoxLanguage.Size = New System.Drawing.Size(300, 21)
        Me.ComboBoxLanguage.Name = "ComboBoxLanguage"
        Me.ComboBoxLanguage.TabIndex = 7
        '
        'LabelIconSet
        '
        Me.LabelIconSet.AutoSize = True
        Me.LabelIconSet.Location = New System.Drawing.Point(12, 126)
        Me.LabelIconSet.Text = "Icon set:"
        Me.LabelIconSet.Name = "LabelIconSet"
        Me.LabelIconSet.TabIndex = 8
        '
        'TextBoxIconSet
        '
        Me.TextBoxIconSet.Location = New System.Drawing.Point(150, 123)
        Me.TextBoxIconSet.Size = New System.Drawing.Size(300, 20)
        Me.TextBoxIconSet.Name = "TextBoxIconSet"
        Me.TextBoxIconSet.TabIndex = 9
        '
        'LabelRefreshRate
        '
        Me.LabelRefreshRate.AutoSize = True
        Me.LabelRefreshRate.Location = New System.Drawing.Point(12, 153)
        Me.LabelRefreshRate.Text = "Refresh every:"
        Me.LabelRefreshRate.Name = "LabelRefreshRate"
        Me.LabelRefreshRate.TabIndex = 10
        '
        'NumericUpDownRefreshRate
        '
        Me.NumericUpDownRefreshRate.Location = New System.Drawing.Point(150, 150)
        Me.NumericUpDownRefreshRate.Maximum = New Decimal(New Integer() {86400, 0, 0, 0})
        Me.NumericUpDownRefreshRate.Size = New System.Drawing.Size(80, 20)
        Me.NumericUpDownRefreshRate.Name = "NumericUpDownRefreshRate"
        Me.NumericUpDownRefreshRate.TabIndex = 11
        '
        'LabelRefreshRateUnits
        '
        Me.LabelRefreshRateUnits.AutoSize = True
        Me.LabelRefreshRateUnits.Location = New System.Drawing.Point(236, 153)
        Me.LabelRefreshRateUnits.Text = "seconds"
        Me.LabelRefreshRateUnits.Name = "LabelRefreshRateUnits"
        Me.LabelRefreshRateUnits.TabIndex = 12
        '
        'ButtonAdvanced
        '
        Me.ButtonAdvanced.Location = New System.Drawing.Point(12, 193)
        Me.ButtonAdvanced.Size = New System.Drawing.Size(90, 23)
        Me.ButtonAdvanced.Text = "Advanced..."
        Me.ButtonAdvanced.UseVisualStyleBackColor = True
        Me.ButtonAdvanced.Name = "ButtonAdvanced"
        Me.ButtonAdvanced.TabIndex = 13
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.Controls.Add(Me.OK_Button, 0, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.Cancel_Button, 1, 0)
        Me.TableLayoutPanel1.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TableLayoutPanel1.ColumnCount = 2
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(302, 193)
        Me.TableLayoutPanel1.RowCount = 1
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(146, 29)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.TabIndex = 14
        '
        'OK_Button
        '
        Me.OK_Button.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.OK_Button.Location = New System.Drawing.Point(3, 3)
        Me.OK_Button.Size = New System.Drawing.Size(67, 23)
        Me.OK_Button.Text = "OK"
        Me.OK_Button.Name = "OK_Button"
        Me.OK_Button.TabIndex = 0
        '
        'Cancel_Button
        '
        Me.Cancel_Button.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.Cancel_Button.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Cancel_Button.Location = New System.Drawing.Point(76, 3)
        Me.Cancel_Button.Size = New System.Drawing.Size(67, 23)
        Me.Cancel_Button.Text = "Cancel"
        Me.Cancel_Button.Name = "Cancel_Button"
        Me.Cancel_Button.TabIndex = 1
        '
        'DataPointWeather
        '
        Me.AcceptButton = Me.OK_Button
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.Cancel_Button
        Me.ClientSize = New System.Drawing.Size(460, 232)
        Me.Controls.Add(Me.LabelWeatherLocation)
        Me.Controls.Add(Me.TextBoxWeatherLocation)
        Me.Controls.Add(Me.LabelCelciusOrFahrenheit)
        Me.Controls.Add(Me.ComboBoxCelciusOrFahrenheit)
        Me.Controls.Add(Me.LabelImperialOrMetric)
        Me.Controls.Add(Me.ComboBoxImperialOrMetric)
        Me.Controls.Add(Me.LabelLanguage)
        Me.Controls.Add(Me.ComboBoxLanguage)
        Me.Controls.Add(Me.LabelIconSet)
        Me.Controls.Add(Me.TextBoxIconSet)
        Me.Controls.Add(Me.LabelRefreshRate)
        Me.Controls.Add(Me.NumericUpDownRefreshRate)
        Me.Controls.Add(Me.LabelRefreshRateUnits)
        Me.Controls.Add(Me.ButtonAdvanced)
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "DataPointWeather"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Weather"
        CType(Me.NumericUpDownRefreshRate, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.TableLayoutPanel1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents LabelWeatherLocation As System.Windows.Forms.Label
    Friend WithEvents TextBoxWeatherLocation As System.Windows.Forms.TextBox
    Friend WithEvents LabelCelciusOrFahrenheit As System.Windows.Forms.Label
    Friend WithEvents ComboBoxCelciusOrFahrenheit As System.Windows.Forms.ComboBox
    Friend WithEvents LabelImperialOrMetric As System.Windows.Forms.Label
    Friend WithEvents ComboBoxImperialOrMetric As System.Windows.Forms.ComboBox
    Friend WithEvents LabelLanguage As System.Windows.Forms.Label
    Friend WithEvents ComboBoxLanguage As System.Windows.Forms.ComboBox
    Friend WithEvents LabelIconSet As System.Windows.Forms.Label
    Friend WithEvents TextBoxIconSet As System.Windows.Forms.TextBox
    Friend WithEvents LabelRefreshRate As System.Windows.Forms.Label
    Friend WithEvents NumericUpDownRefreshRate As System.Windows.Forms.NumericUpDown
    Friend WithEvents LabelRefreshRateUnits As System.Windows.Forms.Label
    Friend WithEvents ButtonAdvanced As System.Windows.Forms.Button
    Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents OK_Button As System.Windows.Forms.Button
    Friend WithEvents Cancel_Button As System.Windows.Forms.Button

End Class
