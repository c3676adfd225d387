Option Strict On

Partial Class fReg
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
    Friend WithEvents btnClose As System.Windows.Forms.Button
    Friend WithEvents lnkIllegal As System.Windows.Forms.LinkLabel
    Friend WithEvents picLogo As System.Windows.Forms.PictureBox
    Friend WithEvents lblInfo As System.Windows.Forms.Label
    Friend WithEvents lnkFracturedWebsite As System.Windows.Forms.LinkLabel
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(fReg))
        Me.btnClose = New System.Windows.Forms.Button
        Me.lnkIllegal = New System.Windows.Forms.LinkLabel
        Me.picLogo = New System.Windows.Forms.PictureBox
        Me.lblInfo = New System.Windows.Forms.Label
        Me.lnkFracturedWebsite = New System.Windows.Forms.LinkLabel
        Me.SuspendLayout()
        '
        'btnClose
        '
        Me.btnClose.Location = New System.Drawing.Point(280, 112)
        Me.btnClose.Name = "btnClose"
        Me.btnClose.TabIndex = 0
        Me.btnClose.Text = "&Close"
        '
        'lnkIllegal
        '
        Me.lnkIllegal.LinkBehavior = System.Windows.Forms.LinkBehavior.HoverUnderline
        Me.lnkIllegal.Location = New System.Drawing.Point(8, 120)
        Me.lnkIllegal.Name = "lnkIllegal"
        Me.lnkIllegal.Size = New System.Drawing.Size(128, 16)
        Me.lnkIllegal.TabIndex = 1
        Me.lnkIllegal.TabStop = True
        Me.lnkIllegal.Text = "Report Illegal Software"
        '
        'picLogo
        '
        Me.picLogo.BackColor = System.Drawing.SystemColors.Control
        Me.picLogo.Image = CType(resources.GetObject("picLogo.Image"), System.Drawing.Image)
        Me.picLogo.Location = New System.Drawing.Point(8, 8)
        Me.picLogo.Name = "picLogo"
        Me.picLogo.Size = New System.Drawing.Size(160, 64)
        Me.picLogo.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.picLogo.TabIndex = 2
        Me.picLogo.TabStop = False
        '
        'lblInfo
        '
        Me.lblInfo.Location = New System.Drawing.Point(176, 8)
        Me.lblInfo.Name = "lblInfo"
        Me.lblInfo.Size = New System.Drawing.Size(176, 96)
        Me.lblInfo.TabIndex = 3
        Me.lblInfo.Text = "Label1"
        '
        'lnkFracturedWebsite
        '
        Me.lnkFracturedWebsite.LinkBehavior = System.Windows.Forms.LinkBehavior.HoverUnderline
        Me.lnkFracturedWebsite.Location = New System.Drawing.Point(8, 96)
        Me.lnkFracturedWebsite.Name = "lnkFracturedWebsite"
        Me.lnkFracturedWebsite.Size = New System.Drawing.Size(168, 16)
        Me.lnkFracturedWebsite.TabIndex = 4
        Me.lnkFracturedWebsite.TabStop = True
        Me.lnkFracturedWebsite.Text = "Visit Brightline Software"
        '
        'fReg
        '
        Me.AcceptButton = Me.btnClose
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 14)
        Me.ClientSize = New System.Drawing.Size(362, 141)
        Me.ControlBox = False
        Me.Controls.Add(Me.lnkFracturedWebsite)
        Me.Controls.Add(Me.lblInfo)
        Me.Controls.Add(Me.picLogo)
        Me.Controls.Add(Me.lnkIllegal)
        Me.Controls.Add(Me.btnClose)
        Me.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "fReg"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "WARNING: Trial Version Only - Do Not Redistribute"
        Me.ResumeLayout(False)

    End Sub

End Class
