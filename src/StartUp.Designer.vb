<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class StartUp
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
        Me.Con_Timer = New System.Windows.Forms.Timer(Me.components)
        Me.lb_Count = New System.Windows.Forms.Label
        Me.Label1 = New System.Windows.Forms.Label
        Me.Label2 = New System.Windows.Forms.Label
        Me.lb_Count1 = New System.Windows.Forms.Label
        Me.SuspendLayout()
        '
        'Con_Timer
        '
        Me.Con_Timer.Interval = 1000
        Me.Con_Timer.Tag = "True"
        '
        'lb_Count
        '
        Me.lb_Count.Location = New System.Drawing.Point(12, 9)
        Me.lb_Count.Name = "lb_Count"
        Me.lb_Count.Size = New System.Drawing.Size(100, 23)
        Me.lb_Count.TabIndex = 0
        Me.lb_Count.Text = "0"
        Me.lb_Count.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(118, 15)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(41, 13)
        Me.Label1.TabIndex = 1
        Me.Label1.Text = "שדרים"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(124, 34)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(35, 13)
        Me.Label2.TabIndex = 3
        Me.Label2.Text = "באפר"
        '
        'lb_Count1
        '
        Me.lb_Count1.Location = New System.Drawing.Point(12, 28)
        Me.lb_Count1.Name = "lb_Count1"
        Me.lb_Count1.Size = New System.Drawing.Size(100, 23)
        Me.lb_Count1.TabIndex = 2
        Me.lb_Count1.Text = "0"
        Me.lb_Count1.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'StartUp
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.Red
        Me.ClientSize = New System.Drawing.Size(169, 74)
        Me.Controls.Add(Me.lb_Count1)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.lb_Count)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Name = "StartUp"
        Me.Text = "StartUp"
        Me.WindowState = System.Windows.Forms.FormWindowState.Minimized
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Con_Timer As System.Windows.Forms.Timer
    Friend WithEvents lb_Count As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents lb_Count1 As System.Windows.Forms.Label

End Class
