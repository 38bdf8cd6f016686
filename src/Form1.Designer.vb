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
        Me.Aviso = New System.Windows.Forms.ListBox()
        Me.PicFotoSistema = New System.Windows.Forms.PictureBox()
        Me.TimerSplash = New System.Windows.Forms.Timer(Me.components)
        CType(Me.PicFotoSistema, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'Aviso
        '
        Me.Aviso.BackColor = System.Drawing.Color.MidnightBlue
        Me.Aviso.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Aviso.ForeColor = System.Drawing.Color.White
        Me.Aviso.FormattingEnabled = True
        Me.Aviso.Location = New System.Drawing.Point(11, 264)
        Me.Aviso.Name = "Aviso"
        Me.Aviso.Size = New System.Drawing.Size(294, 186)
        Me.Aviso.TabIndex = 0
        '
        'PicFotoSistema
        '
        Me.PicFotoSistema.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.PicFotoSistema.Image = CType(resources.GetObject("PicFotoSistema.Image"), System.Drawing.Image)
        Me.PicFotoSistema.InitialImage = Nothing
        Me.PicFotoSistema.Location = New System.Drawing.Point(11, 11)
        Me.PicFotoSistema.Margin = New System.Windows.Forms.Padding(2)
        Me.PicFotoSistema.MaximumSize = New System.Drawing.Size(294, 238)
        Me.PicFotoSistema.MinimumSize = New System.Drawing.Size(294, 238)
        Me.PicFotoSistema.Name = "PicFotoSistema"
        Me.PicFotoSistema.Size = New System.Drawing.Size(294, 238)
        Me.PicFotoSistema.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.PicFotoSistema.TabIndex = 65
        Me.PicFotoSistema.TabStop = False
        '
        'TimerSplash
        '
        Me.TimerSplash.Enabled = True
        Me.TimerSplash.Interval = 1000
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(318, 461)
        Me.Controls.Add(Me.PicFotoSistema)
        Me.Controls.Add(Me.Aviso)
        Me.ForeColor = System.Drawing.Color.White
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "Form1"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "25/04/2025 ás 12:00:00"
        CType(Me.PicFotoSistema, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents Aviso As ListBox
    Friend WithEvents PicFotoSistema As PictureBox
    Friend WithEvents TimerSplash As Timer
End Class
