<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form2
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.PickerPicUp = New System.Windows.Forms.PictureBox
        Me.PickerPicLeft = New System.Windows.Forms.PictureBox
        Me.UpLbl = New System.Windows.Forms.Label
        Me.LeftLbl = New System.Windows.Forms.Label
        Me.Button1 = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'PickerPicUp
        '
        Me.PickerPicUp.BackColor = System.Drawing.SystemColors.MenuText
        Me.PickerPicUp.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.PickerPicUp.Name = "PickerPicUp"
        Me.PickerPicUp.Size = New System.Drawing.Size(300, 300)
        Me.PickerPicUp.TabIndex = 0
        Me.PickerPicUp.TabStop = False
        '
        'PickerPicLeft
        '
        Me.PickerPicLeft.BackColor = System.Drawing.SystemColors.MenuText
        Me.PickerPicLeft.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.PickerPicLeft.Location = New System.Drawing.Point(312, 0)
        Me.PickerPicLeft.Name = "PickerPicLeft"
        Me.PickerPicLeft.Size = New System.Drawing.Size(300, 300)
        Me.PickerPicLeft.TabIndex = 1
        Me.PickerPicLeft.TabStop = False
        '
        'UpLbl
        '
        Me.UpLbl.BackColor = System.Drawing.SystemColors.Control
        Me.UpLbl.Location = New System.Drawing.Point(0, 304)
        Me.UpLbl.Name = "UpLbl"
        Me.UpLbl.Size = New System.Drawing.Size(296, 16)
        Me.UpLbl.TabIndex = 2
        '
        'LeftLbl
        '
        Me.LeftLbl.Location = New System.Drawing.Point(312, 304)
        Me.LeftLbl.Name = "LeftLbl"
        Me.LeftLbl.Size = New System.Drawing.Size(296, 16)
        Me.LeftLbl.TabIndex = 3
        '
        'Button1
        '
        Me.Button1.Location = New System.Drawing.Point(256, 328)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(88, 24)
        Me.Button1.TabIndex = 4
        Me.Button1.Text = "OK"
        '
        'Form2
        '
        Me.AcceptButton = Me.Button1
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(616, 357)
        Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.Button1, Me.LeftLbl, Me.UpLbl, Me.PickerPicLeft, Me.PickerPicUp})
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "Form2"
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.Text = "PointPicker v0.001a"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents PickerPicUp As System.Windows.Forms.PictureBox
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents LeftLbl As System.Windows.Forms.Label
    Friend WithEvents PickerPicLeft As System.Windows.Forms.PictureBox
    Friend WithEvents UpLbl As System.Windows.Forms.Label
End Class
