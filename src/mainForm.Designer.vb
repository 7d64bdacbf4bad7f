<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class mainForm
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(mainForm))
        Me.ProgressBar1update = New System.Windows.Forms.ProgressBar
        Me.BackgroundWorker1 = New System.ComponentModel.BackgroundWorker
        Me.Label4update = New System.Windows.Forms.Label
        Me.SaveFileDialog1 = New System.Windows.Forms.SaveFileDialog
        Me.btnstartupdate = New System.Windows.Forms.Button
        Me.Label1update = New System.Windows.Forms.Label
        Me.btnCancel = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'ProgressBar1update
        '
        Me.ProgressBar1update.Location = New System.Drawing.Point(12, 28)
        Me.ProgressBar1update.Name = "ProgressBar1update"
        Me.ProgressBar1update.Size = New System.Drawing.Size(275, 23)
        Me.ProgressBar1update.Style = System.Windows.Forms.ProgressBarStyle.Continuous
        Me.ProgressBar1update.TabIndex = 3
        '
        'BackgroundWorker1
        '
        Me.BackgroundWorker1.WorkerReportsProgress = True
        Me.BackgroundWorker1.WorkerSupportsCancellation = True
        '
        'Label4update
        '
        Me.Label4update.AutoSize = True
        Me.Label4update.Location = New System.Drawing.Point(12, 12)
        Me.Label4update.Name = "Label4update"
        Me.Label4update.Size = New System.Drawing.Size(23, 13)
        Me.Label4update.TabIndex = 6
        Me.Label4update.Text = "lbl4"
        '
        'SaveFileDialog1
        '
        Me.SaveFileDialog1.Title = "Where do you want to save the file?"
        '
        'btnstartupdate
        '
        Me.btnstartupdate.Location = New System.Drawing.Point(212, 64)
        Me.btnstartupdate.Name = "btnstartupdate"
        Me.btnstartupdate.Size = New System.Drawing.Size(75, 23)
        Me.btnstartupdate.TabIndex = 10
        Me.btnstartupdate.Text = "Start Update"
        Me.btnstartupdate.UseVisualStyleBackColor = True
        '
        'Label1update
        '
        Me.Label1update.AutoSize = True
        Me.Label1update.Location = New System.Drawing.Point(9, 69)
        Me.Label1update.Name = "Label1update"
        Me.Label1update.Size = New System.Drawing.Size(159, 13)
        Me.Label1update.TabIndex = 11
        Me.Label1update.Text = "Click ""Start Update"" to continue"
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(212, 93)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(75, 23)
        Me.btnCancel.TabIndex = 12
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'mainForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(305, 129)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.Label1update)
        Me.Controls.Add(Me.btnstartupdate)
        Me.Controls.Add(Me.Label4update)
        Me.Controls.Add(Me.ProgressBar1update)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "mainForm"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "CryTools Updating..."
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents ProgressBar1update As System.Windows.Forms.ProgressBar
    Friend WithEvents BackgroundWorker1 As System.ComponentModel.BackgroundWorker
    Friend WithEvents Label4update As System.Windows.Forms.Label
    Friend WithEvents SaveFileDialog1 As System.Windows.Forms.SaveFileDialog
    Friend WithEvents btnstartupdate As System.Windows.Forms.Button
    Friend WithEvents Label1update As System.Windows.Forms.Label
    Friend WithEvents btnCancel As System.Windows.Forms.Button
End Class
