<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmUnlock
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmUnlock))
        Me.lblPanel2C = New System.Windows.Forms.Label()
        Me.txtOverride = New System.Windows.Forms.TextBox()
        Me.lblPanel2D = New System.Windows.Forms.Label()
        Me.txtUnlock = New System.Windows.Forms.TextBox()
        Me.btnOK = New System.Windows.Forms.Button()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.btnRefresh = New System.Windows.Forms.Button()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'lblPanel2C
        '
        Me.lblPanel2C.AutoSize = True
        Me.lblPanel2C.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblPanel2C.ForeColor = System.Drawing.Color.Navy
        Me.lblPanel2C.Location = New System.Drawing.Point(197, 17)
        Me.lblPanel2C.Name = "lblPanel2C"
        Me.lblPanel2C.Size = New System.Drawing.Size(103, 16)
        Me.lblPanel2C.TabIndex = 72
        Me.lblPanel2C.Text = "Override Code:"
        '
        'txtOverride
        '
        Me.txtOverride.BackColor = System.Drawing.SystemColors.Window
        Me.txtOverride.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtOverride.Location = New System.Drawing.Point(200, 36)
        Me.txtOverride.Name = "txtOverride"
        Me.txtOverride.ReadOnly = True
        Me.txtOverride.Size = New System.Drawing.Size(139, 26)
        Me.txtOverride.TabIndex = 1
        Me.txtOverride.TabStop = False
        Me.txtOverride.Text = "1A2B3C"
        Me.txtOverride.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'lblPanel2D
        '
        Me.lblPanel2D.AutoSize = True
        Me.lblPanel2D.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblPanel2D.ForeColor = System.Drawing.Color.Navy
        Me.lblPanel2D.Location = New System.Drawing.Point(197, 78)
        Me.lblPanel2D.Name = "lblPanel2D"
        Me.lblPanel2D.Size = New System.Drawing.Size(91, 16)
        Me.lblPanel2D.TabIndex = 73
        Me.lblPanel2D.Text = "Unlock Code:"
        '
        'txtUnlock
        '
        Me.txtUnlock.CharacterCasing = System.Windows.Forms.CharacterCasing.Upper
        Me.txtUnlock.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtUnlock.Location = New System.Drawing.Point(200, 97)
        Me.txtUnlock.Name = "txtUnlock"
        Me.txtUnlock.Size = New System.Drawing.Size(139, 26)
        Me.txtUnlock.TabIndex = 2
        '
        'btnOK
        '
        Me.btnOK.BackColor = System.Drawing.Color.LightGray
        Me.btnOK.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnOK.ForeColor = System.Drawing.SystemColors.ActiveCaptionText
        Me.btnOK.Location = New System.Drawing.Point(31, 96)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(147, 27)
        Me.btnOK.TabIndex = 4
        Me.btnOK.Text = "OK"
        Me.btnOK.UseVisualStyleBackColor = False
        '
        'Label1
        '
        Me.Label1.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(31, 23)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(147, 71)
        Me.Label1.TabIndex = 77
        Me.Label1.Text = "This feature requires an Unlock code from CYBELIO. If you need access please call AD" & _
    "PC at (800)555-0100."
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.BottomLeft
        '
        'btnRefresh
        '
        Me.btnRefresh.Font = New System.Drawing.Font("Calibri", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnRefresh.Image = CType(resources.GetObject("btnRefresh.Image"), System.Drawing.Image)
        Me.btnRefresh.Location = New System.Drawing.Point(345, 36)
        Me.btnRefresh.Name = "btnRefresh"
        Me.btnRefresh.Size = New System.Drawing.Size(32, 26)
        Me.btnRefresh.TabIndex = 3
        Me.btnRefresh.TabStop = False
        Me.btnRefresh.UseVisualStyleBackColor = True
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Font = New System.Drawing.Font("Arial Narrow", 9.75!, System.Drawing.FontStyle.Italic, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label3.Location = New System.Drawing.Point(294, 78)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(78, 16)
        Me.Label3.TabIndex = 80
        Me.Label3.Text = "Authorizing . . ."
        '
        'frmUnlock
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.Gainsboro
        Me.ClientSize = New System.Drawing.Size(394, 135)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.btnRefresh)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.txtUnlock)
        Me.Controls.Add(Me.lblPanel2C)
        Me.Controls.Add(Me.txtOverride)
        Me.Controls.Add(Me.lblPanel2D)
        Me.Font = New System.Drawing.Font("Verdana", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Margin = New System.Windows.Forms.Padding(4)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmUnlock"
        Me.Padding = New System.Windows.Forms.Padding(2)
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "CYBELIO Unlock"
        Me.TopMost = True
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lblPanel2C As System.Windows.Forms.Label
    Friend WithEvents txtOverride As System.Windows.Forms.TextBox
    Friend WithEvents lblPanel2D As System.Windows.Forms.Label
    Friend WithEvents txtUnlock As System.Windows.Forms.TextBox
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents btnRefresh As System.Windows.Forms.Button
    Friend WithEvents Label3 As System.Windows.Forms.Label
End Class
