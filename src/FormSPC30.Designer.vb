<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FormSPC30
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
      Me.cbbCOM = New System.Windows.Forms.ComboBox()
      Me.GroupBox1 = New System.Windows.Forms.GroupBox()
      Me.Label3 = New System.Windows.Forms.Label()
      Me.Label2 = New System.Windows.Forms.Label()
      Me.lblModelName = New System.Windows.Forms.Label()
      Me.lblFullVersion = New System.Windows.Forms.Label()
      Me.btnAutoFindPort = New System.Windows.Forms.Button()
      Me.btnSpecifyFindPort = New System.Windows.Forms.Button()
      Me.GroupBox2 = New System.Windows.Forms.GroupBox()
      Me.lblC = New System.Windows.Forms.Label()
      Me.lblB = New System.Windows.Forms.Label()
      Me.lblA = New System.Windows.Forms.Label()
      Me.btnEND = New System.Windows.Forms.Button()
      Me.btnUPDATE = New System.Windows.Forms.Button()
      Me.ProgressBar_ProgramFlash = New System.Windows.Forms.ProgressBar()
      Me.ProgressBar_ChipErase = New System.Windows.Forms.ProgressBar()
      Me.ProgressBar1 = New System.Windows.Forms.ProgressBar()
      Me.Label1 = New System.Windows.Forms.Label()
      Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
      Me.GroupBox1.SuspendLayout()
      Me.GroupBox2.SuspendLayout()
      Me.SuspendLayout()
      '
      'cbbCOM
      '
      Me.cbbCOM.Font = New System.Drawing.Font("細明體", 14.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(136, Byte))
      Me.cbbCOM.FormattingEnabled = True
      Me.cbbCOM.Location = New System.Drawing.Point(18, 31)
      Me.cbbCOM.Name = "cbbCOM"
      Me.cbbCOM.Size = New System.Drawing.Size(100, 27)
      Me.cbbCOM.TabIndex = 0
      '
      'GroupBox1
      '
      Me.GroupBox1.Controls.Add(Me.Label3)
      Me.GroupBox1.Controls.Add(Me.Label2)
      Me.GroupBox1.Controls.Add(Me.lblModelName)
      Me.GroupBox1.Controls.Add(Me.lblFullVersion)
      Me.GroupBox1.Controls.Add(Me.btnAutoFindPort)
      Me.GroupBox1.Controls.Add(Me.btnSpecifyFindPort)
      Me.GroupBox1.Controls.Add(Me.cbbCOM)
      Me.GroupBox1.Location = New System.Drawing.Point(12, 12)
      Me.GroupBox1.Name = "GroupBox1"
      Me.GroupBox1.Size = New System.Drawing.Size(347, 130)
      Me.GroupBox1.TabIndex = 1
      Me.GroupBox1.TabStop = False
      Me.GroupBox1.Text = "GroupBox1"
      '
      'Label3
      '
      Me.Label3.AutoSize = True
      Me.Label3.Font = New System.Drawing.Font("新細明體", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(136, Byte))
      Me.Label3.Location = New System.Drawing.Point(186, 90)
      Me.Label3.Name = "Label3"
      Me.Label3.Size = New System.Drawing.Size(41, 15)
      Me.Label3.TabIndex = 6
      Me.Label3.Text = "版本:"
      '
      'Label2
      '
      Me.Label2.AutoSize = True
      Me.Label2.Font = New System.Drawing.Font("細明體", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(136, Byte))
      Me.Label2.Location = New System.Drawing.Point(23, 90)
      Me.Label2.Name = "Label2"
      Me.Label2.Size = New System.Drawing.Size(47, 15)
      Me.Label2.TabIndex = 5
      Me.Label2.Text = "機名:"
      '
      'lblModelName
      '
      Me.lblModelName.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
      Me.lblModelName.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
      Me.lblModelName.Font = New System.Drawing.Font("細明體", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(136, Byte))
      Me.lblModelName.Location = New System.Drawing.Point(76, 84)
      Me.lblModelName.Name = "lblModelName"
      Me.lblModelName.Size = New System.Drawing.Size(87, 25)
      Me.lblModelName.TabIndex = 4
      '
      'lblFullVersion
      '
      Me.lblFullVersion.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
      Me.lblFullVersion.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
      Me.lblFullVersion.Font = New System.Drawing.Font("細明體", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(136, Byte))
      Me.lblFullVersion.Location = New System.Drawing.Point(241, 84)
      Me.lblFullVersion.Name = "lblFullVersion"
      Me.lblFullVersion.Size = New System.Drawing.Size(85, 25)
      Me.lblFullVersion.TabIndex = 3
      '
      'btnAutoFindPort
      '
      Me.btnAutoFindPort.Location = New System.Drawing.Point(232, 31)
      Me.btnAutoFindPort.Name = "btnAutoFindPort"
      Me.btnAutoFindPort.Size = New System.Drawing.Size(94, 27)
      Me.btnAutoFindPort.TabIndex = 2
      Me.btnAutoFindPort.Text = "Button2"
      Me.btnAutoFindPort.UseVisualStyleBackColor = True
      '
      'btnSpecifyFindPort
      '
      Me.btnSpecifyFindPort.Location = New System.Drawing.Point(139, 31)
      Me.btnSpecifyFindPort.Name = "btnSpecifyFindPort"
      Me.btnSpecifyFindPort.Size = New System.Drawing.Size(78, 27)
      Me.btnSpecifyFindPort.TabIndex = 1
      Me.btnSpecifyFindPort.Text = "Button1"
      Me.btnSpecifyFindPort.UseVisualStyleBackColor = True
      '
      'GroupBox2
      '
      Me.GroupBox2.Controls.Add(Me.lblC)
      Me.GroupBox2.Controls.Add(Me.lblB)
      Me.GroupBox2.Controls.Add(Me.lblA)
      Me.GroupBox2.Controls.Add(Me.btnEND)
      Me.GroupBox2.Controls.Add(Me.btnUPDATE)
      Me.GroupBox2.Controls.Add(Me.ProgressBar_ProgramFlash)
      Me.GroupBox2.Controls.Add(Me.ProgressBar_ChipErase)
      Me.GroupBox2.Controls.Add(Me.ProgressBar1)
      Me.GroupBox2.Location = New System.Drawing.Point(12, 157)
      Me.GroupBox2.Name = "GroupBox2"
      Me.GroupBox2.Size = New System.Drawing.Size(346, 164)
      Me.GroupBox2.TabIndex = 2
      Me.GroupBox2.TabStop = False
      Me.GroupBox2.Text = "GroupBox2"
      '
      'lblC
      '
      Me.lblC.AutoSize = True
      Me.lblC.Font = New System.Drawing.Font("細明體", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(136, Byte))
      Me.lblC.Location = New System.Drawing.Point(18, 86)
      Me.lblC.Name = "lblC"
      Me.lblC.Size = New System.Drawing.Size(47, 12)
      Me.lblC.TabIndex = 7
      Me.lblC.Text = "Step 3:"
      '
      'lblB
      '
      Me.lblB.AutoSize = True
      Me.lblB.Font = New System.Drawing.Font("細明體", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(136, Byte))
      Me.lblB.Location = New System.Drawing.Point(18, 60)
      Me.lblB.Name = "lblB"
      Me.lblB.Size = New System.Drawing.Size(47, 12)
      Me.lblB.TabIndex = 6
      Me.lblB.Text = "Step 2:"
      '
      'lblA
      '
      Me.lblA.AutoSize = True
      Me.lblA.Font = New System.Drawing.Font("細明體", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(136, Byte))
      Me.lblA.Location = New System.Drawing.Point(18, 33)
      Me.lblA.Name = "lblA"
      Me.lblA.Size = New System.Drawing.Size(47, 12)
      Me.lblA.TabIndex = 5
      Me.lblA.Text = "Step 1:"
      '
      'btnEND
      '
      Me.btnEND.Location = New System.Drawing.Point(232, 118)
      Me.btnEND.Name = "btnEND"
      Me.btnEND.Size = New System.Drawing.Size(89, 28)
      Me.btnEND.TabIndex = 4
      Me.btnEND.Text = "Button1"
      Me.btnEND.UseVisualStyleBackColor = True
      '
      'btnUPDATE
      '
      Me.btnUPDATE.Location = New System.Drawing.Point(18, 118)
      Me.btnUPDATE.Name = "btnUPDATE"
      Me.btnUPDATE.Size = New System.Drawing.Size(160, 28)
      Me.btnUPDATE.TabIndex = 3
      Me.btnUPDATE.Text = "Button1"
      Me.btnUPDATE.UseVisualStyleBackColor = True
      '
      'ProgressBar_ProgramFlash
      '
      Me.ProgressBar_ProgramFlash.Location = New System.Drawing.Point(83, 82)
      Me.ProgressBar_ProgramFlash.Name = "ProgressBar_ProgramFlash"
      Me.ProgressBar_ProgramFlash.Size = New System.Drawing.Size(243, 21)
      Me.ProgressBar_ProgramFlash.TabIndex = 2
      '
      'ProgressBar_ChipErase
      '
      Me.ProgressBar_ChipErase.Location = New System.Drawing.Point(83, 55)
      Me.ProgressBar_ChipErase.Name = "ProgressBar_ChipErase"
      Me.ProgressBar_ChipErase.Size = New System.Drawing.Size(243, 21)
      Me.ProgressBar_ChipErase.TabIndex = 1
      '
      'ProgressBar1
      '
      Me.ProgressBar1.Location = New System.Drawing.Point(83, 28)
      Me.ProgressBar1.Name = "ProgressBar1"
      Me.ProgressBar1.Size = New System.Drawing.Size(243, 21)
      Me.ProgressBar1.TabIndex = 0
      '
      'Label1
      '
      Me.Label1.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
      Me.Label1.Font = New System.Drawing.Font("細明體", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(136, Byte))
      Me.Label1.Location = New System.Drawing.Point(12, 337)
      Me.Label1.Name = "Label1"
      Me.Label1.Size = New System.Drawing.Size(347, 24)
      Me.Label1.TabIndex = 3
      Me.Label1.Text = "Label1"
      '
      'ToolTip1
      '
      Me.ToolTip1.UseAnimation = False
      '
      'FormSPC30
      '
      Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
      Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
      Me.ClientSize = New System.Drawing.Size(373, 378)
      Me.Controls.Add(Me.Label1)
      Me.Controls.Add(Me.GroupBox2)
      Me.Controls.Add(Me.GroupBox1)
      Me.Name = "FormSPC30"
      Me.Text = "SPC30"
      Me.GroupBox1.ResumeLayout(False)
      Me.GroupBox1.PerformLayout()
      Me.GroupBox2.ResumeLayout(False)
      Me.GroupBox2.PerformLayout()
      Me.ResumeLayout(False)

   End Sub
   Friend WithEvents cbbCOM As System.Windows.Forms.ComboBox
   Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
   Friend WithEvents lblFullVersion As System.Windows.Forms.Label
   Friend WithEvents btnAutoFindPort As System.Windows.Forms.Button
   Friend WithEvents btnSpecifyFindPort As System.Windows.Forms.Button
   Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
   Friend WithEvents Label1 As System.Windows.Forms.Label
   Friend WithEvents lblModelName As System.Windows.Forms.Label
   Friend WithEvents btnUPDATE As System.Windows.Forms.Button
   Friend WithEvents ProgressBar_ProgramFlash As System.Windows.Forms.ProgressBar
   Friend WithEvents ProgressBar_ChipErase As System.Windows.Forms.ProgressBar
   Friend WithEvents ProgressBar1 As System.Windows.Forms.ProgressBar
   Friend WithEvents Label3 As System.Windows.Forms.Label
   Friend WithEvents Label2 As System.Windows.Forms.Label
   Friend WithEvents btnEND As System.Windows.Forms.Button
   Friend WithEvents lblC As System.Windows.Forms.Label
   Friend WithEvents lblB As System.Windows.Forms.Label
   Friend WithEvents lblA As System.Windows.Forms.Label
   Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip

End Class
