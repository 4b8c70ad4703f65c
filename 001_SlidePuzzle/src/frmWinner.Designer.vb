Namespace SlidePuzzle
Partial Class frmWinner
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    Friend WithEvents PictureBox2 As System.Windows.Forms.PictureBox
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents cmdOk As System.Windows.Forms.Button
    Friend WithEvents lblMoves As System.Windows.Forms.Label
    Friend WithEvents lblPlayTime As System.Windows.Forms.Label
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(frmWinner))
        Me.PictureBox2 = New System.Windows.Forms.PictureBox
        Me.lblMoves = New System.Windows.Forms.Label
        Me.Label6 = New System.Windows.Forms.Label
        Me.cmdOk = New System.Windows.Forms.Button
        Me.lblPlayTime = New System.Windows.Forms.Label
        Me.SuspendLayout()
        '
        'PictureBox2
        '
        Me.PictureBox2.Image = CType(resources.GetObject("PictureBox2.Image"), System.Drawing.Image)
        Me.PictureBox2.Location = New System.Drawing.Point(8, 8)
        Me.PictureBox2.Name = "PictureBox2"
        Me.PictureBox2.Size = New System.Drawing.Size(160, 224)
        Me.PictureBox2.TabIndex = 1
        Me.PictureBox2.TabStop = False
        '
        'lblMoves
        '
        Me.lblMoves.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblMoves.Location = New System.Drawing.Point(168, 48)
        Me.lblMoves.Name = "lblMoves"
        Me.lblMoves.Size = New System.Drawing.Size(296, 17)
        Me.lblMoves.TabIndex = 7
        Me.lblMoves.Text = "Number of moves:"
        '
        'Label6
        '
        Me.Label6.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label6.Location = New System.Drawing.Point(168, 8)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(296, 16)
        Me.Label6.TabIndex = 5
        Me.Label6.Text = "We have a winner!"
        '
        'cmdOk
        '
        Me.cmdOk.Location = New System.Drawing.Point(304, 184)
        Me.cmdOk.Name = "cmdOk"
        Me.cmdOk.Size = New System.Drawing.Size(88, 32)
        Me.cmdOk.TabIndex = 8
        Me.cmdOk.Text = "Ok"
        '
        'lblPlayTime
        '
        Me.lblPlayTime.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblPlayTime.Location = New System.Drawing.Point(168, 72)
        Me.lblPlayTime.Name = "lblPlayTime"
        Me.lblPlayTime.Size = New System.Drawing.Size(296, 17)
        Me.lblPlayTime.TabIndex = 9
        Me.lblPlayTime.Text = "Play time:"
        '
        'frmWinner
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(400, 222)
        Me.Controls.Add(Me.lblPlayTime)
        Me.Controls.Add(Me.cmdOk)
        Me.Controls.Add(Me.lblMoves)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.PictureBox2)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Name = "frmWinner"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Congratulations!"
        Me.ResumeLayout(False)

    End Sub

End Class
End Namespace
