<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FmodSpectrum
    Inherits System.Windows.Forms.UserControl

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

    Private components As System.ComponentModel.IContainer

    'REMARQUE : la procédure Windows Form Designer est nécessaire à l'Eiditeur de Windows Form.
    'Elle peut être modifiée dans l'éditeur de Windows Form.  
    'Ne la modifiez pas à l'caide de l'éditeur de code.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Me.picSpectrum = New System.Windows.Forms.PictureBox
        Me.VBarGraphe2 = New GarbeVel.VbarGraphe(Me.components)
        Me.VBarGraphe1 = New GarbeVel.VbarGraphe(Me.components)
        CType(Me.picSpectrum, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.VBarGraphe2, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.VBarGraphe1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'picSpectrum
        '
        Me.picSpectrum.BackColor = System.Drawing.SystemColors.ButtonHighlight
        Me.picSpectrum.Location = New System.Drawing.Point(0, 0)
        Me.picSpectrum.Margin = New System.Windows.Forms.Padding(0)
        Me.picSpectrum.Name = "picSpectrum"
        Me.picSpectrum.Size = New System.Drawing.Size(317, 132)
        Me.picSpectrum.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.picSpectrum.TabIndex = 0
        Me.picSpectrum.TabStop = False
        '
        'VBarGraphe2
        '
        Me.VBarGraphe2.Bloquage = True
        Me.VBarGraphe2.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.VBarGraphe2.CouleurBas = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.VBarGraphe2.CouleurBasGris = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(165, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.VBarGraphe2.Location = New System.Drawing.Point(0, 90)
        Me.VBarGraphe2.Margin = New System.Windows.Forms.Padding(0)
        Me.VBarGraphe2.MinimumSize = New System.Drawing.Size(343, 90)
        Me.VBarGraphe2.Name = "VBarGraphe2"
        Me.VBarGraphe2.Size = New System.Drawing.Size(346, 90)
        Me.VBarGraphe2.TabIndex = 2
        Me.VBarGraphe2.TabStop = False
        Me.VBarGraphe2.TempMaintiend = 30
        '
        'VBarGraphe1
        '
        Me.VBarGraphe1.Bloquage = True
        Me.VBarGraphe1.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.VBarGraphe1.CouleurBas = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.VBarGraphe1.CouleurBasGris = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(165, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.VBarGraphe1.Location = New System.Drawing.Point(0, 0)
        Me.VBarGraphe1.Margin = New System.Windows.Forms.Padding(0)
        Me.VBarGraphe1.MinimumSize = New System.Drawing.Size(343, 90)
        Me.VBarGraphe1.Name = "VBarGraphe1"
        Me.VBarGraphe1.Size = New System.Drawing.Size(346, 90)
        Me.VBarGraphe1.TabIndex = 1
        Me.VBarGraphe1.TabStop = False
        Me.VBarGraphe1.TempMaintiend = 30
        '
        'FmodSpectrum
        '
        Me.Controls.Add(Me.VBarGraphe2)
        Me.Controls.Add(Me.VBarGraphe1)
        Me.Controls.Add(Me.picSpectrum)
        Me.MinimumSize = New System.Drawing.Size(343, 180)
        Me.Name = "FmodSpectrum"
        Me.Size = New System.Drawing.Size(346, 200)
        CType(Me.picSpectrum, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.VBarGraphe2, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.VBarGraphe1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents picSpectrum As System.Windows.Forms.PictureBox
    Friend WithEvents VBarGraphe1 As VbarGraphe
    Friend WithEvents VBarGraphe2 As VbarGraphe

End Class
