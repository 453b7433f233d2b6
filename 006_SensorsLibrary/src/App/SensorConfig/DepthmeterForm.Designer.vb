Namespace App.SensorConfig
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class DepthmeterForm
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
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
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.NUD_Pressure = New System.Windows.Forms.NumericUpDown()
        Me.NUD_Temperature = New System.Windows.Forms.NumericUpDown()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Lb_Address = New System.Windows.Forms.Label()
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.PressureDown = New System.Windows.Forms.Button()
        Me.TemperatureDown = New System.Windows.Forms.Button()
        Me.PressureUp = New System.Windows.Forms.Button()
        Me.TemperatureUp = New System.Windows.Forms.Button()
        CType(Me.NUD_Pressure, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.NUD_Temperature, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TableLayoutPanel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'NUD_Pressure
        '
        Me.NUD_Pressure.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.NUD_Pressure.DecimalPlaces = 2
        Me.NUD_Pressure.Increment = New Decimal(New Integer() {2, 0, 0, 131072})
        Me.NUD_Pressure.Location = New System.Drawing.Point(179, 138)
        Me.NUD_Pressure.Margin = New System.Windows.Forms.Padding(10)
        Me.NUD_Pressure.Minimum = New Decimal(New Integer() {0, 0, 0, 131072})
        Me.NUD_Pressure.Name = "NUD_Pressure"
        Me.NUD_Pressure.Size = New System.Drawing.Size(67, 20)
        Me.NUD_Pressure.TabIndex = 2
        Me.NUD_Pressure.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'NUD_Temperature
        '
        Me.NUD_Temperature.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.NUD_Temperature.DecimalPlaces = 1
        Me.NUD_Temperature.Increment = New Decimal(New Integer() {1, 0, 0, 65536})
        Me.NUD_Temperature.Location = New System.Drawing.Point(178, 238)
        Me.NUD_Temperature.Margin = New System.Windows.Forms.Padding(10)
        Me.NUD_Temperature.Name = "NUD_Temperature"
        Me.NUD_Temperature.Size = New System.Drawing.Size(69, 20)
        Me.NUD_Temperature.TabIndex = 5
        Me.NUD_Temperature.Value = New Decimal(New Integer() {25, 0, 0, 0})
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(10, 109)
        Me.Label1.Margin = New System.Windows.Forms.Padding(10)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(54, 13)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Pressure:"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(10, 208)
        Me.Label2.Margin = New System.Windows.Forms.Padding(10)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(73, 13)
        Me.Label2.TabIndex = 0
        Me.Label2.Text = "Temperature:"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(10, 10)
        Me.Label3.Margin = New System.Windows.Forms.Padding(10)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(51, 13)
        Me.Label3.TabIndex = 0
        Me.Label3.Text = "Address:"
        '
        'Lb_Address
        '
        Me.Lb_Address.AutoSize = True
        Me.Lb_Address.Location = New System.Drawing.Point(103, 10)
        Me.Lb_Address.Margin = New System.Windows.Forms.Padding(10)
        Me.Lb_Address.Name = "Lb_Address"
        Me.Lb_Address.Size = New System.Drawing.Size(13, 13)
        Me.Lb_Address.TabIndex = 0
        Me.Lb_Address.Text = "0"
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.AutoSize = True
        Me.TableLayoutPanel1.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.TableLayoutPanel1.ColumnCount = 4
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.TableLayoutPanel1.Controls.Add(Me.Label3, 0, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.Lb_Address, 1, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.Label1, 0, 1)
        Me.TableLayoutPanel1.Controls.Add(Me.Label2, 0, 2)
        Me.TableLayoutPanel1.Controls.Add(Me.NUD_Pressure, 2, 1)
        Me.TableLayoutPanel1.Controls.Add(Me.NUD_Temperature, 2, 2)
        Me.TableLayoutPanel1.Controls.Add(Me.PressureDown, 1, 1)
        Me.TableLayoutPanel1.Controls.Add(Me.TemperatureDown, 1, 2)
        Me.TableLayoutPanel1.Controls.Add(Me.PressureUp, 3, 1)
        Me.TableLayoutPanel1.Controls.Add(Me.TemperatureUp, 3, 2)
        Me.TableLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(0, 0)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 3
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 33.33334!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 33.33333!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 33.33334!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(328, 299)
        Me.TableLayoutPanel1.TabIndex = 0
        '
        'PressureDown
        '
        Me.PressureDown.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.PressureDown.Location = New System.Drawing.Point(96, 123)
        Me.PressureDown.Name = "PressureDown"
        Me.PressureDown.Size = New System.Drawing.Size(50, 50)
        Me.PressureDown.TabIndex = 1
        Me.PressureDown.Text = "-"
        Me.PressureDown.UseVisualStyleBackColor = True
        '
        'TemperatureDown
        '
        Me.TemperatureDown.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.TemperatureDown.Location = New System.Drawing.Point(96, 223)
        Me.TemperatureDown.Name = "TemperatureDown"
        Me.TemperatureDown.Size = New System.Drawing.Size(50, 50)
        Me.TemperatureDown.TabIndex = 4
        Me.TemperatureDown.Text = "-"
        Me.TemperatureDown.UseVisualStyleBackColor = True
        '
        'PressureUp
        '
        Me.PressureUp.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.PressureUp.Location = New System.Drawing.Point(279, 123)
        Me.PressureUp.Name = "PressureUp"
        Me.PressureUp.Size = New System.Drawing.Size(46, 50)
        Me.PressureUp.TabIndex = 3
        Me.PressureUp.Text = "+"
        Me.PressureUp.UseVisualStyleBackColor = True
        '
        'TemperatureUp
        '
        Me.TemperatureUp.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.TemperatureUp.Location = New System.Drawing.Point(279, 223)
        Me.TemperatureUp.Name = "TemperatureUp"
        Me.TemperatureUp.Size = New System.Drawing.Size(46, 50)
        Me.TemperatureUp.TabIndex = 6
        Me.TemperatureUp.Text = "+"
        Me.TemperatureUp.UseVisualStyleBackColor = True
        '
        'KellerTestWindow
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.AutoSize = True
        Me.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.ClientSize = New System.Drawing.Size(328, 299)
        Me.ControlBox = False
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "KellerTestWindow"
        Me.Text = "Keller Test Window"
        CType(Me.NUD_Pressure, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.NUD_Temperature, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.TableLayoutPanel1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents NUD_Pressure As System.Windows.Forms.NumericUpDown
    Friend WithEvents NUD_Temperature As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Lb_Address As System.Windows.Forms.Label
    Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents PressureDown As System.Windows.Forms.Button
    Friend WithEvents TemperatureDown As System.Windows.Forms.Button
    Friend WithEvents PressureUp As System.Windows.Forms.Button
    Friend WithEvents TemperatureUp As System.Windows.Forms.Button
End Class
End Namespace
