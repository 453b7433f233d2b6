Namespace App.SensorConfig
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class SensorPanel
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
        Me.Value1Spinner = New System.Windows.Forms.NumericUpDown()
        Me.Value2Spinner = New System.Windows.Forms.NumericUpDown()
        Me.Value1Label = New System.Windows.Forms.Label()
        Me.Value2Label = New System.Windows.Forms.Label()
        Me.HeaderLabel = New System.Windows.Forms.Label()
        Me.AddressValueLabel = New System.Windows.Forms.Label()
        Me.LayoutPanel = New System.Windows.Forms.TableLayoutPanel()
        Me.Unit2Box = New System.Windows.Forms.TextBox()
        Me.Unit1Box = New System.Windows.Forms.TextBox()
        Me.Value3Label = New System.Windows.Forms.Label()
        Me.Value4Label = New System.Windows.Forms.Label()
        Me.Value3Spinner = New System.Windows.Forms.NumericUpDown()
        Me.Value4Spinner = New System.Windows.Forms.NumericUpDown()
        Me.Unit3Box = New System.Windows.Forms.TextBox()
        Me.Unit4Box = New System.Windows.Forms.TextBox()
        CType(Me.Value1Spinner, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.Value2Spinner, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.LayoutPanel.SuspendLayout()
        CType(Me.Value3Spinner, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.Value4Spinner, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'Value1Spinner
        '
        Me.Value1Spinner.DecimalPlaces = 1
        Me.Value1Spinner.Increment = New Decimal(New Integer() {5, 0, 0, 65536})
        Me.Value1Spinner.Location = New System.Drawing.Point(81, 65)
        Me.Value1Spinner.Margin = New System.Windows.Forms.Padding(10)
        Me.Value1Spinner.Maximum = New Decimal(New Integer() {10000, 0, 0, 0})
        Me.Value1Spinner.Name = "NUD_Value1"
        Me.Value1Spinner.Size = New System.Drawing.Size(67, 20)
        Me.Value1Spinner.TabIndex = 3
        Me.Value1Spinner.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'Value2Spinner
        '
        Me.Value2Spinner.DecimalPlaces = 1
        Me.Value2Spinner.Increment = New Decimal(New Integer() {5, 0, 0, 65536})
        Me.Value2Spinner.Location = New System.Drawing.Point(81, 120)
        Me.Value2Spinner.Margin = New System.Windows.Forms.Padding(10)
        Me.Value2Spinner.Maximum = New Decimal(New Integer() {10000, 0, 0, 0})
        Me.Value2Spinner.Name = "NUD_Value2"
        Me.Value2Spinner.Size = New System.Drawing.Size(69, 20)
        Me.Value2Spinner.TabIndex = 6
        Me.Value2Spinner.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'Value1Label
        '
        Me.Value1Label.AutoSize = True
        Me.Value1Label.Location = New System.Drawing.Point(10, 65)
        Me.Value1Label.Margin = New System.Windows.Forms.Padding(10)
        Me.Value1Label.Name = "Label2"
        Me.Value1Label.Size = New System.Drawing.Size(46, 13)
        Me.Value1Label.TabIndex = 2
        Me.Value1Label.Text = "Value 1"
        '
        'Value2Label
        '
        Me.Value2Label.AutoSize = True
        Me.Value2Label.Location = New System.Drawing.Point(10, 120)
        Me.Value2Label.Margin = New System.Windows.Forms.Padding(10)
        Me.Value2Label.Name = "Label3"
        Me.Value2Label.Size = New System.Drawing.Size(46, 13)
        Me.Value2Label.TabIndex = 5
        Me.Value2Label.Text = "Value 2"
        '
        'HeaderLabel
        '
        Me.HeaderLabel.AutoSize = True
        Me.HeaderLabel.Location = New System.Drawing.Point(10, 10)
        Me.HeaderLabel.Margin = New System.Windows.Forms.Padding(10)
        Me.HeaderLabel.Name = "Label1"
        Me.HeaderLabel.Size = New System.Drawing.Size(51, 13)
        Me.HeaderLabel.TabIndex = 0
        Me.HeaderLabel.Text = "Address:"
        '
        'AddressValueLabel
        '
        Me.AddressValueLabel.AutoSize = True
        Me.AddressValueLabel.Location = New System.Drawing.Point(81, 10)
        Me.AddressValueLabel.Margin = New System.Windows.Forms.Padding(10)
        Me.AddressValueLabel.Name = "Lb_Address"
        Me.AddressValueLabel.Size = New System.Drawing.Size(13, 13)
        Me.AddressValueLabel.TabIndex = 1
        Me.AddressValueLabel.Text = "0"
        '
        'LayoutPanel
        '
        Me.LayoutPanel.AutoSize = True
        Me.LayoutPanel.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.LayoutPanel.ColumnCount = 3
        Me.LayoutPanel.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.LayoutPanel.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.LayoutPanel.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.LayoutPanel.Controls.Add(Me.Value4Label, 0, 4)
        Me.LayoutPanel.Controls.Add(Me.Unit2Box, 2, 2)
        Me.LayoutPanel.Controls.Add(Me.Unit1Box, 2, 1)
        Me.LayoutPanel.Controls.Add(Me.HeaderLabel, 0, 0)
        Me.LayoutPanel.Controls.Add(Me.AddressValueLabel, 1, 0)
        Me.LayoutPanel.Controls.Add(Me.Value1Spinner, 1, 1)
        Me.LayoutPanel.Controls.Add(Me.Value1Label, 0, 1)
        Me.LayoutPanel.Controls.Add(Me.Value2Spinner, 1, 2)
        Me.LayoutPanel.Controls.Add(Me.Value2Label, 0, 2)
        Me.LayoutPanel.Controls.Add(Me.Value3Label, 0, 3)
        Me.LayoutPanel.Controls.Add(Me.Value3Spinner, 1, 3)
        Me.LayoutPanel.Controls.Add(Me.Value4Spinner, 1, 4)
        Me.LayoutPanel.Controls.Add(Me.Unit3Box, 2, 3)
        Me.LayoutPanel.Controls.Add(Me.Unit4Box, 2, 4)
        Me.LayoutPanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.LayoutPanel.Location = New System.Drawing.Point(0, 0)
        Me.LayoutPanel.Name = "TableLayoutPanel1"
        Me.LayoutPanel.RowCount = 5
        Me.LayoutPanel.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 20.0!))
        Me.LayoutPanel.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 20.0!))
        Me.LayoutPanel.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 20.0!))
        Me.LayoutPanel.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 20.0!))
        Me.LayoutPanel.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 20.0!))
        Me.LayoutPanel.Size = New System.Drawing.Size(240, 279)
        Me.LayoutPanel.TabIndex = 6
        '
        'Unit2Box
        '
        Me.Unit2Box.Location = New System.Drawing.Point(170, 120)
        Me.Unit2Box.Margin = New System.Windows.Forms.Padding(10)
        Me.Unit2Box.Name = "Tb_Unit2"
        Me.Unit2Box.Size = New System.Drawing.Size(67, 20)
        Me.Unit2Box.TabIndex = 7
        '
        'Unit1Box
        '
        Me.Unit1Box.Location = New System.Drawing.Point(170, 65)
        Me.Unit1Box.Margin = New System.Windows.Forms.Padding(10)
        Me.Unit1Box.Name = "Tb_Unit1"
        Me.Unit1Box.Size = New System.Drawing.Size(67, 20)
        Me.Unit1Box.TabIndex = 4
        '
        'Value3Label
        '
        Me.Value3Label.AutoSize = True
        Me.Value3Label.Location = New System.Drawing.Point(10, 175)
        Me.Value3Label.Margin = New System.Windows.Forms.Padding(10)
        Me.Value3Label.Name = "Label4"
        Me.Value3Label.Size = New System.Drawing.Size(46, 13)
        Me.Value3Label.TabIndex = 8
        Me.Value3Label.Text = "Value 3"
        '
        'Value4Label
        '
        Me.Value4Label.AutoSize = True
        Me.Value4Label.Location = New System.Drawing.Point(10, 230)
        Me.Value4Label.Margin = New System.Windows.Forms.Padding(10)
        Me.Value4Label.Name = "Label5"
        Me.Value4Label.Size = New System.Drawing.Size(46, 13)
        Me.Value4Label.TabIndex = 11
        Me.Value4Label.Text = "Value 4"
        '
        'Value3Spinner
        '
        Me.Value3Spinner.DecimalPlaces = 1
        Me.Value3Spinner.Increment = New Decimal(New Integer() {5, 0, 0, 65536})
        Me.Value3Spinner.Location = New System.Drawing.Point(81, 175)
        Me.Value3Spinner.Margin = New System.Windows.Forms.Padding(10)
        Me.Value3Spinner.Maximum = New Decimal(New Integer() {10000, 0, 0, 0})
        Me.Value3Spinner.Name = "NUD_Value3"
        Me.Value3Spinner.Size = New System.Drawing.Size(69, 20)
        Me.Value3Spinner.TabIndex = 9
        Me.Value3Spinner.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'Value4Spinner
        '
        Me.Value4Spinner.DecimalPlaces = 1
        Me.Value4Spinner.Increment = New Decimal(New Integer() {5, 0, 0, 65536})
        Me.Value4Spinner.Location = New System.Drawing.Point(81, 230)
        Me.Value4Spinner.Margin = New System.Windows.Forms.Padding(10)
        Me.Value4Spinner.Maximum = New Decimal(New Integer() {10000, 0, 0, 0})
        Me.Value4Spinner.Name = "NUD_Value4"
        Me.Value4Spinner.Size = New System.Drawing.Size(69, 20)
        Me.Value4Spinner.TabIndex = 12
        Me.Value4Spinner.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'Unit3Box
        '
        Me.Unit3Box.Location = New System.Drawing.Point(170, 175)
        Me.Unit3Box.Margin = New System.Windows.Forms.Padding(10)
        Me.Unit3Box.Name = "Tb_Unit3"
        Me.Unit3Box.Size = New System.Drawing.Size(67, 20)
        Me.Unit3Box.TabIndex = 10
        '
        'Unit4Box
        '
        Me.Unit4Box.Location = New System.Drawing.Point(170, 230)
        Me.Unit4Box.Margin = New System.Windows.Forms.Padding(10)
        Me.Unit4Box.Name = "Tb_Unit4"
        Me.Unit4Box.Size = New System.Drawing.Size(67, 20)
        Me.Unit4Box.TabIndex = 13
        '
        'SensorPanel
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.AutoSize = True
        Me.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.ClientSize = New System.Drawing.Size(240, 279)
        Me.ControlBox = False
        Me.Controls.Add(Me.LayoutPanel)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "SensorPanel"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.Text = "Virtual sensor"
        Me.TopMost = True
        CType(Me.Value1Spinner, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.Value2Spinner, System.ComponentModel.ISupportInitialize).EndInit()
        Me.LayoutPanel.ResumeLayout(False)
        Me.LayoutPanel.PerformLayout()
        CType(Me.Value3Spinner, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.Value4Spinner, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents Value1Spinner As NumericUpDown
    Friend WithEvents Value2Spinner As NumericUpDown
    Friend WithEvents Value1Label As Label
    Friend WithEvents Value2Label As Label
    Friend WithEvents HeaderLabel As Label
    Friend WithEvents AddressValueLabel As Label
    Friend WithEvents LayoutPanel As TableLayoutPanel
    Friend WithEvents Unit2Box As TextBox
    Friend WithEvents Unit1Box As TextBox
    Friend WithEvents Value3Label As Label
    Friend WithEvents Value4Label As Label
    Friend WithEvents Value3Spinner As NumericUpDown
    Friend WithEvents Value4Spinner As NumericUpDown
    Friend WithEvents Unit3Box As TextBox
    Friend WithEvents Unit4Box As TextBox
End Class
End Namespace
