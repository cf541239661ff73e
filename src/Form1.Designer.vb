<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form1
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
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Form1))
        Me.killSwitchTimer = New System.Windows.Forms.Timer(Me.components)
        Me.statGrid = New System.Windows.Forms.DataGridView()
        Me.TimeCol = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.statCol = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.updateButton = New System.Windows.Forms.Button()
        Me.ProgressBar1 = New System.Windows.Forms.ProgressBar()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        CType(Me.statGrid, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'statGrid
        '
        Me.statGrid.AllowUserToAddRows = False
        Me.statGrid.AllowUserToDeleteRows = False
        Me.statGrid.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.Fill
        Me.statGrid.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.statGrid.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.TimeCol, Me.statCol})
        Me.statGrid.Location = New System.Drawing.Point(58, 57)
        Me.statGrid.Name = "statGrid"
        Me.statGrid.ReadOnly = True
        Me.statGrid.RowTemplate.Height = 24
        Me.statGrid.Size = New System.Drawing.Size(829, 345)
        Me.statGrid.TabIndex = 0
        '
        'TimeCol
        '
        Me.TimeCol.HeaderText = "Time"
        Me.TimeCol.Name = "TimeCol"
        Me.TimeCol.ReadOnly = True
        '
        'statCol
        '
        Me.statCol.HeaderText = "Status"
        Me.statCol.Name = "statCol"
        Me.statCol.ReadOnly = True
        '
        'updateButton
        '
        Me.updateButton.BackColor = System.Drawing.Color.AliceBlue
        Me.updateButton.Location = New System.Drawing.Point(795, 347)
        Me.updateButton.Name = "updateButton"
        Me.updateButton.Size = New System.Drawing.Size(75, 23)
        Me.updateButton.TabIndex = 1
        Me.updateButton.Text = "Update"
        Me.updateButton.UseVisualStyleBackColor = False
        '
        'ProgressBar1
        '
        Me.ProgressBar1.Location = New System.Drawing.Point(58, 468)
        Me.ProgressBar1.Name = "ProgressBar1"
        Me.ProgressBar1.Size = New System.Drawing.Size(829, 23)
        Me.ProgressBar1.TabIndex = 2
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.ForeColor = System.Drawing.Color.White
        Me.Label1.Location = New System.Drawing.Point(53, 440)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(164, 25)
        Me.Label1.TabIndex = 3
        Me.Label1.Text = "Update Progress:"
        '
        'Timer1
        '
        Me.Timer1.Interval = 6000
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.DarkBlue
        Me.ClientSize = New System.Drawing.Size(930, 503)
        Me.ControlBox = False
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.ProgressBar1)
        Me.Controls.Add(Me.updateButton)
        Me.Controls.Add(Me.statGrid)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "Form1"
        Me.Text = "ValvaTra"
        CType(Me.statGrid, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents killSwitchTimer As System.Windows.Forms.Timer
    Friend WithEvents statGrid As System.Windows.Forms.DataGridView
    Friend WithEvents TimeCol As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents statCol As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents updateButton As System.Windows.Forms.Button
    Friend WithEvents ProgressBar1 As System.Windows.Forms.ProgressBar
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Timer1 As System.Windows.Forms.Timer

End Class
