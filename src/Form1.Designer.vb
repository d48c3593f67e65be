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
        Me.Label4 = New System.Windows.Forms.Label()
        Me.cboDatabas = New System.Windows.Forms.ComboBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.cboUsers = New System.Windows.Forms.ComboBox()
        Me.BtnClose = New System.Windows.Forms.Button()
        Me.BtnInfo = New System.Windows.Forms.Button()
        Me.BtnCheck = New System.Windows.Forms.Button()
        Me.ListView3 = New System.Windows.Forms.ListView()
        Me.BtnStart = New System.Windows.Forms.Button()
        Me.lblTabell = New System.Windows.Forms.Label()
        Me.lblCounter = New System.Windows.Forms.Label()
        Me.ProgressBar1 = New System.Windows.Forms.ProgressBar()
        Me.ListMS = New System.Windows.Forms.ListView()
        Me.ListEP = New System.Windows.Forms.ListView()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.lblCntSQL = New System.Windows.Forms.Label()
        Me.lblCntExchange = New System.Windows.Forms.Label()
        Me.ImageList1 = New System.Windows.Forms.ImageList(Me.components)
        Me.SuspendLayout()
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label4.Location = New System.Drawing.Point(13, 723)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(58, 13)
        Me.Label4.TabIndex = 37
        Me.Label4.Text = "Database:"
        '
        'cboDatabas
        '
        Me.cboDatabas.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cboDatabas.FormattingEnabled = True
        Me.cboDatabas.Location = New System.Drawing.Point(87, 720)
        Me.cboDatabas.Name = "cboDatabas"
        Me.cboDatabas.Size = New System.Drawing.Size(156, 21)
        Me.cboDatabas.TabIndex = 36
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label5.Location = New System.Drawing.Point(280, 723)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(61, 13)
        Me.Label5.TabIndex = 35
        Me.Label5.Text = "Username:"
        '
        'cboUsers
        '
        Me.cboUsers.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboUsers.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cboUsers.FormattingEnabled = True
        Me.cboUsers.Location = New System.Drawing.Point(357, 720)
        Me.cboUsers.Name = "cboUsers"
        Me.cboUsers.Size = New System.Drawing.Size(197, 21)
        Me.cboUsers.TabIndex = 34
        '
        'BtnClose
        '
        Me.BtnClose.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.BtnClose.Location = New System.Drawing.Point(1115, 714)
        Me.BtnClose.Name = "BtnClose"
        Me.BtnClose.Size = New System.Drawing.Size(82, 30)
        Me.BtnClose.TabIndex = 33
        Me.BtnClose.Text = "CLOSE"
        Me.BtnClose.UseVisualStyleBackColor = True
        '
        'BtnInfo
        '
        Me.BtnInfo.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.BtnInfo.Location = New System.Drawing.Point(1027, 714)
        Me.BtnInfo.Name = "BtnInfo"
        Me.BtnInfo.Size = New System.Drawing.Size(82, 30)
        Me.BtnInfo.TabIndex = 32
        Me.BtnInfo.Text = "INFO"
        Me.BtnInfo.UseVisualStyleBackColor = True
        '
        'BtnCheck
        '
        Me.BtnCheck.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.BtnCheck.Location = New System.Drawing.Point(927, 714)
        Me.BtnCheck.Name = "BtnCheck"
        Me.BtnCheck.Size = New System.Drawing.Size(94, 30)
        Me.BtnCheck.TabIndex = 31
        Me.BtnCheck.Text = "READ TEST"
        Me.BtnCheck.UseVisualStyleBackColor = True
        '
        'ListView3
        '
        Me.ListView3.HideSelection = False
        Me.ListView3.Location = New System.Drawing.Point(12, 435)
        Me.ListView3.Name = "ListView3"
        Me.ListView3.Size = New System.Drawing.Size(1184, 265)
        Me.ListView3.TabIndex = 29
        Me.ListView3.UseCompatibleStateImageBehavior = False
        Me.ListView3.View = System.Windows.Forms.View.Details
        '
        'BtnStart
        '
        Me.BtnStart.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.BtnStart.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.BtnStart.Location = New System.Drawing.Point(543, 376)
        Me.BtnStart.Name = "BtnStart"
        Me.BtnStart.Size = New System.Drawing.Size(122, 30)
        Me.BtnStart.TabIndex = 28
        Me.BtnStart.Text = "START SYNC"
        Me.BtnStart.UseVisualStyleBackColor = True
        '
        'lblTabell
        '
        Me.lblTabell.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblTabell.Location = New System.Drawing.Point(470, 350)
        Me.lblTabell.Name = "lblTabell"
        Me.lblTabell.Size = New System.Drawing.Size(266, 14)
        Me.lblTabell.TabIndex = 27
        Me.lblTabell.Text = "Calendar"
        Me.lblTabell.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblCounter
        '
        Me.lblCounter.AutoSize = True
        Me.lblCounter.Location = New System.Drawing.Point(742, 324)
        Me.lblCounter.Name = "lblCounter"
        Me.lblCounter.Size = New System.Drawing.Size(28, 13)
        Me.lblCounter.TabIndex = 26
        Me.lblCounter.Text = "0 (0)"
        '
        'ProgressBar1
        '
        Me.ProgressBar1.Location = New System.Drawing.Point(473, 321)
        Me.ProgressBar1.Name = "ProgressBar1"
        Me.ProgressBar1.Size = New System.Drawing.Size(263, 16)
        Me.ProgressBar1.TabIndex = 25
        '
        'ListMS
        '
        Me.ListMS.HideSelection = False
        Me.ListMS.Location = New System.Drawing.Point(615, 35)
        Me.ListMS.Name = "ListMS"
        Me.ListMS.Size = New System.Drawing.Size(582, 266)
        Me.ListMS.TabIndex = 24
        Me.ListMS.UseCompatibleStateImageBehavior = False
        Me.ListMS.View = System.Windows.Forms.View.Details
        '
        'ListEP
        '
        Me.ListEP.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ListEP.HideSelection = False
        Me.ListEP.Location = New System.Drawing.Point(12, 35)
        Me.ListEP.Name = "ListEP"
        Me.ListEP.Size = New System.Drawing.Size(582, 266)
        Me.ListEP.TabIndex = 23
        Me.ListEP.UseCompatibleStateImageBehavior = False
        Me.ListEP.View = System.Windows.Forms.View.Details
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.Location = New System.Drawing.Point(612, 19)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(128, 14)
        Me.Label2.TabIndex = 22
        Me.Label2.Text = "Outlook (Exchange)"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(12, 19)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(129, 14)
        Me.Label1.TabIndex = 21
        Me.Label1.Text = "Easy Planning (SQL)"
        '
        'lblCntSQL
        '
        Me.lblCntSQL.Location = New System.Drawing.Point(493, 20)
        Me.lblCntSQL.Name = "lblCntSQL"
        Me.lblCntSQL.Size = New System.Drawing.Size(101, 13)
        Me.lblCntSQL.TabIndex = 42
        Me.lblCntSQL.Text = "0"
        Me.lblCntSQL.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lblCntExchange
        '
        Me.lblCntExchange.Location = New System.Drawing.Point(1096, 19)
        Me.lblCntExchange.Name = "lblCntExchange"
        Me.lblCntExchange.Size = New System.Drawing.Size(101, 13)
        Me.lblCntExchange.TabIndex = 43
        Me.lblCntExchange.Text = "0"
        Me.lblCntExchange.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'ImageList1
        '
        Me.ImageList1.ImageStream = CType(resources.GetObject("ImageList1.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.ImageList1.TransparentColor = System.Drawing.Color.Transparent
        Me.ImageList1.Images.SetKeyName(0, "DelTask.png")
        Me.ImageList1.Images.SetKeyName(1, "DelTask.png")
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1209, 763)
        Me.Controls.Add(Me.lblCntExchange)
        Me.Controls.Add(Me.lblCntSQL)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.cboDatabas)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.cboUsers)
        Me.Controls.Add(Me.BtnClose)
        Me.Controls.Add(Me.BtnInfo)
        Me.Controls.Add(Me.BtnCheck)
        Me.Controls.Add(Me.ListView3)
        Me.Controls.Add(Me.BtnStart)
        Me.Controls.Add(Me.lblTabell)
        Me.Controls.Add(Me.lblCounter)
        Me.Controls.Add(Me.ProgressBar1)
        Me.Controls.Add(Me.ListMS)
        Me.Controls.Add(Me.ListEP)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "Form1"
        Me.Text = "Sync Master"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Label4 As Label
    Friend WithEvents cboDatabas As ComboBox
    Friend WithEvents Label5 As Label
    Friend WithEvents cboUsers As ComboBox
    Friend WithEvents BtnClose As Button
    Friend WithEvents BtnInfo As Button
    Friend WithEvents BtnCheck As Button
    Friend WithEvents ListView3 As ListView
    Friend WithEvents BtnStart As Button
    Friend WithEvents lblTabell As Label
    Friend WithEvents lblCounter As Label
    Friend WithEvents ProgressBar1 As ProgressBar
    Friend WithEvents ListMS As ListView
    Friend WithEvents ListEP As ListView
    Friend WithEvents Label2 As Label
    Friend WithEvents Label1 As Label
    Friend WithEvents lblCntSQL As Label
    Friend WithEvents lblCntExchange As Label
    Friend WithEvents ImageList1 As ImageList
End Class
