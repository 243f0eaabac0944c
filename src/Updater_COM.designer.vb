<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Updater_COM
    Inherits System.Windows.Forms.UserControl

    'UserControl reemplaza a Dispose para limpiar la lista de componentes.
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

    'Requerido por el Diseñador de Windows Forms
    Private components As System.ComponentModel.IContainer

    'NOTA: el Diseñador de Windows Forms necesita el siguiente procedimiento
    'Se puede modificar usando el Diseñador de Windows Forms.  
    'No lo modifique con el editor de código.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.B_Update_Starten = New System.Windows.Forms.Button()
        Me.ProgressBar1 = New System.Windows.Forms.ProgressBar()
        Me.OpenFileDialog1 = New System.Windows.Forms.OpenFileDialog()
        Me.Label_Update = New System.Windows.Forms.Label()
        Me.Label = New System.Windows.Forms.GroupBox()
        Me.TextBox_Message = New System.Windows.Forms.RichTextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.CB_Com_Ports = New System.Windows.Forms.ComboBox()
        Me.ContextMenuStrip1 = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.Label.SuspendLayout()
        Me.SuspendLayout()
        '
        'B_Update_Starten
        '
        Me.B_Update_Starten.Location = New System.Drawing.Point(90, 44)
        Me.B_Update_Starten.Name = "B_Update_Starten"
        Me.B_Update_Starten.Size = New System.Drawing.Size(411, 23)
        Me.B_Update_Starten.TabIndex = 0
        Me.B_Update_Starten.Text = "Starten"
        Me.B_Update_Starten.UseVisualStyleBackColor = True
        '
        'ProgressBar1
        '
        Me.ProgressBar1.Location = New System.Drawing.Point(9, 298)
        Me.ProgressBar1.Name = "ProgressBar1"
        Me.ProgressBar1.Size = New System.Drawing.Size(492, 23)
        Me.ProgressBar1.TabIndex = 1
        Me.ProgressBar1.Visible = False
        '
        'OpenFileDialog1
        '
        Me.OpenFileDialog1.FileName = "OpenFileDialog1"
        '
        'Label_Update
        '
        Me.Label_Update.AutoSize = True
        Me.Label_Update.Location = New System.Drawing.Point(6, 70)
        Me.Label_Update.Name = "Label_Update"
        Me.Label_Update.Size = New System.Drawing.Size(37, 13)
        Me.Label_Update.TabIndex = 3
        Me.Label_Update.Text = "Status"
        '
        'Label
        '
        Me.Label.Controls.Add(Me.TextBox_Message)
        Me.Label.Controls.Add(Me.Label2)
        Me.Label.Controls.Add(Me.Label1)
        Me.Label.Controls.Add(Me.CB_Com_Ports)
        Me.Label.Controls.Add(Me.ProgressBar1)
        Me.Label.Controls.Add(Me.Label_Update)
        Me.Label.Controls.Add(Me.B_Update_Starten)
        Me.Label.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Label.Location = New System.Drawing.Point(0, 0)
        Me.Label.Name = "Label"
        Me.Label.Size = New System.Drawing.Size(507, 327)
        Me.Label.TabIndex = 4
        Me.Label.TabStop = False
        Me.Label.Text = "Start Firmware Update"
        '
        'TextBox_Message
        '
        Me.TextBox_Message.Location = New System.Drawing.Point(9, 87)
        Me.TextBox_Message.Name = "TextBox_Message"
        Me.TextBox_Message.Size = New System.Drawing.Size(492, 205)
        Me.TextBox_Message.TabIndex = 7
        Me.TextBox_Message.Text = ""
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(87, 30)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(87, 13)
        Me.Label2.TabIndex = 6
        Me.Label2.Text = "Firmware Update"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(6, 30)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(59, 13)
        Me.Label1.TabIndex = 5
        Me.Label1.Text = "COM - Port"
        '
        'CB_Com_Ports
        '
        Me.CB_Com_Ports.FormattingEnabled = True
        Me.CB_Com_Ports.Location = New System.Drawing.Point(9, 46)
        Me.CB_Com_Ports.Name = "CB_Com_Ports"
        Me.CB_Com_Ports.Size = New System.Drawing.Size(75, 21)
        Me.CB_Com_Ports.TabIndex = 4
        '
        'ContextMenuStrip1
        '
        Me.ContextMenuStrip1.Name = "ContextMenuStrip1"
        Me.ContextMenuStrip1.Size = New System.Drawing.Size(61, 4)
        '
        'Updater_COM
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.Label)
        Me.Name = "Updater_COM"
        Me.Size = New System.Drawing.Size(507, 327)
        Me.Label.ResumeLayout(False)
        Me.Label.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents B_Update_Starten As System.Windows.Forms.Button
    Friend WithEvents ProgressBar1 As System.Windows.Forms.ProgressBar
    Friend WithEvents OpenFileDialog1 As System.Windows.Forms.OpenFileDialog
    Friend WithEvents Label_Update As System.Windows.Forms.Label
    Public WithEvents Label As System.Windows.Forms.GroupBox
    Friend WithEvents CB_Com_Ports As System.Windows.Forms.ComboBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents TextBox_Message As System.Windows.Forms.RichTextBox
    Friend WithEvents ContextMenuStrip1 As System.Windows.Forms.ContextMenuStrip
End Class
