Namespace starter
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMain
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
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMain))
        Me.lbl_title = New System.Windows.Forms.Label
        Me.prg_total = New System.Windows.Forms.ProgressBar
        Me.prg_files = New System.Windows.Forms.ProgressBar
        Me.lbl_files = New System.Windows.Forms.Label
        Me.lbl_file = New System.Windows.Forms.Label
        Me.prg_file = New System.Windows.Forms.ProgressBar
        Me.btn_quit = New System.Windows.Forms.Button
        Me.timer_begin = New System.Windows.Forms.Timer(Me.components)
        Me.btn_run = New System.Windows.Forms.Button
        Me.chk_confirm = New System.Windows.Forms.CheckBox
        Me.SuspendLayout()
        '
        'lbl_title
        '
        Me.lbl_title.AutoSize = True
        Me.lbl_title.Font = New System.Drawing.Font("Calibri", 13.8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lbl_title.Location = New System.Drawing.Point(12, 9)
        Me.lbl_title.Name = "lbl_title"
        Me.lbl_title.Size = New System.Drawing.Size(156, 29)
        Me.lbl_title.TabIndex = 0
        Me.lbl_title.Text = "Check Update:"
        '
        'prg_total
        '
        Me.prg_total.Location = New System.Drawing.Point(359, 15)
        Me.prg_total.Name = "prg_total"
        Me.prg_total.Size = New System.Drawing.Size(256, 23)
        Me.prg_total.TabIndex = 1
        '
        'prg_files
        '
        Me.prg_files.Location = New System.Drawing.Point(15, 97)
        Me.prg_files.Name = "prg_files"
        Me.prg_files.Size = New System.Drawing.Size(600, 23)
        Me.prg_files.TabIndex = 2
        Me.prg_files.Visible = False
        '
        'lbl_files
        '
        Me.lbl_files.AutoSize = True
        Me.lbl_files.Font = New System.Drawing.Font("Calibri", 13.8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lbl_files.Location = New System.Drawing.Point(12, 65)
        Me.lbl_files.Name = "lbl_files"
        Me.lbl_files.Size = New System.Drawing.Size(63, 29)
        Me.lbl_files.TabIndex = 3
        Me.lbl_files.Text = "Files:"
        Me.lbl_files.Visible = False
        '
        'lbl_file
        '
        Me.lbl_file.AutoSize = True
        Me.lbl_file.Font = New System.Drawing.Font("Calibri", 13.8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lbl_file.Location = New System.Drawing.Point(12, 123)
        Me.lbl_file.Name = "lbl_file"
        Me.lbl_file.Size = New System.Drawing.Size(54, 29)
        Me.lbl_file.TabIndex = 5
        Me.lbl_file.Text = "File:"
        Me.lbl_file.Visible = False
        '
        'prg_file
        '
        Me.prg_file.Location = New System.Drawing.Point(15, 154)
        Me.prg_file.Name = "prg_file"
        Me.prg_file.Size = New System.Drawing.Size(600, 23)
        Me.prg_file.TabIndex = 4
        Me.prg_file.Visible = False
        '
        'btn_quit
        '
        Me.btn_quit.Font = New System.Drawing.Font("Calibri", 13.8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btn_quit.Location = New System.Drawing.Point(450, 239)
        Me.btn_quit.Name = "btn_quit"
        Me.btn_quit.Size = New System.Drawing.Size(165, 52)
        Me.btn_quit.TabIndex = 6
        Me.btn_quit.Text = "Quit"
        Me.btn_quit.UseVisualStyleBackColor = True
        '
        'timer_begin
        '
        Me.timer_begin.Interval = 10
        '
        'btn_run
        '
        Me.btn_run.Enabled = False
        Me.btn_run.Font = New System.Drawing.Font("Calibri", 13.8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btn_run.Location = New System.Drawing.Point(15, 238)
        Me.btn_run.Name = "btn_run"
        Me.btn_run.Size = New System.Drawing.Size(165, 52)
        Me.btn_run.TabIndex = 7
        Me.btn_run.Text = "Run"
        Me.btn_run.UseVisualStyleBackColor = True
        Me.btn_run.Visible = False
        '
        'chk_confirm
        '
        Me.chk_confirm.AutoSize = True
        Me.chk_confirm.Checked = True
        Me.chk_confirm.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chk_confirm.Font = New System.Drawing.Font("Calibri", 13.8!)
        Me.chk_confirm.Location = New System.Drawing.Point(15, 199)
        Me.chk_confirm.Name = "chk_confirm"
        Me.chk_confirm.Size = New System.Drawing.Size(114, 33)
        Me.chk_confirm.TabIndex = 8
        Me.chk_confirm.Text = "Confirm"
        Me.chk_confirm.UseVisualStyleBackColor = True
        Me.chk_confirm.Visible = False
        '
        'frmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(628, 302)
        Me.Controls.Add(Me.chk_confirm)
        Me.Controls.Add(Me.btn_run)
        Me.Controls.Add(Me.btn_quit)
        Me.Controls.Add(Me.lbl_file)
        Me.Controls.Add(Me.prg_file)
        Me.Controls.Add(Me.lbl_files)
        Me.Controls.Add(Me.prg_files)
        Me.Controls.Add(Me.prg_total)
        Me.Controls.Add(Me.lbl_title)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "frmMain"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Starter"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lbl_title As System.Windows.Forms.Label
    Friend WithEvents prg_total As System.Windows.Forms.ProgressBar
    Friend WithEvents prg_files As System.Windows.Forms.ProgressBar
    Friend WithEvents lbl_files As System.Windows.Forms.Label
    Friend WithEvents lbl_file As System.Windows.Forms.Label
    Friend WithEvents prg_file As System.Windows.Forms.ProgressBar
    Friend WithEvents btn_quit As System.Windows.Forms.Button
    Friend WithEvents timer_begin As System.Windows.Forms.Timer
    Friend WithEvents btn_run As System.Windows.Forms.Button
    Friend WithEvents chk_confirm As System.Windows.Forms.CheckBox

End Class
End Namespace
