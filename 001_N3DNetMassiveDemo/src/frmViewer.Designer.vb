<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmViewer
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmViewer))
        Me.N3DViewer1 = New GalroFen.N3DViewer()
        Me.cmbDefinition = New System.Windows.Forms.ComboBox
        Me.cmdMaterialColor = New System.Windows.Forms.Button
        Me.cmbMaterial = New System.Windows.Forms.ComboBox
        Me.Label1 = New System.Windows.Forms.Label
        Me.Label2 = New System.Windows.Forms.Label
        Me.ColorDialog1 = New System.Windows.Forms.ColorDialog
        Me.StatusStrip1 = New System.Windows.Forms.StatusStrip
        Me.lblStatus = New System.Windows.Forms.ToolStripStatusLabel
        Me.lblPoligons = New System.Windows.Forms.ToolStripStatusLabel
        Me.lblRayNumber = New System.Windows.Forms.ToolStripStatusLabel
        Me.cmdRT = New System.Windows.Forms.Button
        Me.picRT = New System.Windows.Forms.PictureBox
        Me.cmdViewer = New System.Windows.Forms.Button
        Me.N3DViewer2 = New GalroFen.N3DViewer
        Me.StatusStrip1.SuspendLayout()
        CType(Me.picRT, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'N3DViewer1
        '
        Me.N3DViewer1.BackgroundImage = CType(resources.GetObject("N3DViewer1.BackgroundImage"), System.Drawing.Image)
        Me.N3DViewer1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.N3DViewer1.Camera = Nothing
        Me.N3DViewer1.Cursor = System.Windows.Forms.Cursors.Default
        Me.N3DViewer1.DirectX = False
        Me.N3DViewer1.DXZBuffer = True
        Me.N3DViewer1.HitTest = False
        Me.N3DViewer1.Location = New System.Drawing.Point(0, 56)
        Me.N3DViewer1.Name = "N3DViewer1"
        Me.N3DViewer1.SetVisible_AAControl = False
        Me.N3DViewer1.SetVisible_ABufferControl = False
        Me.N3DViewer1.SetVisible_CameraControls = False
        Me.N3DViewer1.SetVisible_DXControls = False
        Me.N3DViewer1.SetVisible_RenderTypeControl = True
        Me.N3DViewer1.SetVisible_ZBufferControl = False
        Me.N3DViewer1.SetVisible_ZoomControl = False
        Me.N3DViewer1.Size = New System.Drawing.Size(450, 450)
        Me.N3DViewer1.TabIndex = 0
        '
        'cmbDefinition
        '
        Me.cmbDefinition.Cursor = System.Windows.Forms.Cursors.Hand
        Me.cmbDefinition.DisplayMember = "16"
        Me.cmbDefinition.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbDefinition.FormattingEnabled = True
        Me.cmbDefinition.Items.AddRange(New Object() {"4", "8", "16", "32", "64"})
        Me.cmbDefinition.Location = New System.Drawing.Point(168, 61)
        Me.cmbDefinition.Name = "cmbDefinition"
        Me.cmbDefinition.Size = New System.Drawing.Size(47, 21)
        Me.cmbDefinition.TabIndex = 29
        '
        'cmdMaterialColor
        '
        Me.cmdMaterialColor.Cursor = System.Windows.Forms.Cursors.Hand
        Me.cmdMaterialColor.Location = New System.Drawing.Point(392, 59)
        Me.cmdMaterialColor.Name = "cmdMaterialColor"
        Me.cmdMaterialColor.Size = New System.Drawing.Size(19, 21)
        Me.cmdMaterialColor.TabIndex = 38
        Me.cmdMaterialColor.Text = "C"
        Me.cmdMaterialColor.UseVisualStyleBackColor = True
        '
        'cmbMaterial
        '
        Me.cmbMaterial.Cursor = System.Windows.Forms.Cursors.Hand
        Me.cmbMaterial.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbMaterial.FormattingEnabled = True
        Me.cmbMaterial.Items.AddRange(New Object() {"Phong", "Ashikhmin", "Blinn-OrenNayar", "Phong-Noise"})
        Me.cmbMaterial.Location = New System.Drawing.Point(287, 60)
        Me.cmbMaterial.Name = "cmbMaterial"
        Me.cmbMaterial.Size = New System.Drawing.Size(99, 21)
        Me.cmbMaterial.TabIndex = 37
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.BackColor = System.Drawing.Color.White
        Me.Label1.Location = New System.Drawing.Point(237, 64)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(44, 13)
        Me.Label1.TabIndex = 39
        Me.Label1.Text = "Material"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.BackColor = System.Drawing.Color.White
        Me.Label2.Location = New System.Drawing.Point(128, 64)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(34, 13)
        Me.Label2.TabIndex = 39
        Me.Label2.Text = "Detail"
        '
        'StatusStrip1
        '
        Me.StatusStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.lblStatus, Me.lblPoligons, Me.lblRayNumber})
        Me.StatusStrip1.Location = New System.Drawing.Point(0, 506)
        Me.StatusStrip1.Name = "StatusStrip1"
        Me.StatusStrip1.Size = New System.Drawing.Size(450, 22)
        Me.StatusStrip1.TabIndex = 40
        Me.StatusStrip1.Text = "StatusStrip1"
        '
        'lblStatus
        '
        Me.lblStatus.BorderSides = System.Windows.Forms.ToolStripStatusLabelBorderSides.Right
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(42, 17)
        Me.lblStatus.Text = "Status"
        '
        'lblPoligons
        '
        Me.lblPoligons.BorderSides = System.Windows.Forms.ToolStripStatusLabelBorderSides.Right
        Me.lblPoligons.Name = "lblPoligons"
        Me.lblPoligons.Size = New System.Drawing.Size(54, 17)
        Me.lblPoligons.Text = "Poligons:"
        '
        'lblRayNumber
        '
        Me.lblRayNumber.BorderSides = System.Windows.Forms.ToolStripStatusLabelBorderSides.Right
        Me.lblRayNumber.Name = "lblRayNumber"
        Me.lblRayNumber.Size = New System.Drawing.Size(67, 17)
        Me.lblRayNumber.Text = "RayNumber"
        '
        'cmdRT
        '
        Me.cmdRT.Cursor = System.Windows.Forms.Cursors.Hand
        Me.cmdRT.Font = New System.Drawing.Font("Comic Sans MS", 11.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdRT.Location = New System.Drawing.Point(250, 0)
        Me.cmdRT.Name = "cmdRT"
        Me.cmdRT.Size = New System.Drawing.Size(159, 55)
        Me.cmdRT.TabIndex = 41
        Me.cmdRT.Text = "     RENDER      1.6 billion polygons "
        Me.cmdRT.UseVisualStyleBackColor = True
        '
        'picRT
        '
        Me.picRT.BackColor = System.Drawing.Color.White
        Me.picRT.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.picRT.Location = New System.Drawing.Point(78, 150)
        Me.picRT.Name = "picRT"
        Me.picRT.Size = New System.Drawing.Size(320, 329)
        Me.picRT.TabIndex = 42
        Me.picRT.TabStop = False
        Me.picRT.Visible = False
        '
        'cmdViewer
        '
        Me.cmdViewer.Cursor = System.Windows.Forms.Cursors.Hand
        Me.cmdViewer.Font = New System.Drawing.Font("Comic Sans MS", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdViewer.Location = New System.Drawing.Point(46, 0)
        Me.cmdViewer.Name = "cmdViewer"
        Me.cmdViewer.Size = New System.Drawing.Size(159, 55)
        Me.cmdViewer.TabIndex = 41
        Me.cmdViewer.Text = "VIEWER"
        Me.cmdViewer.UseVisualStyleBackColor = True
        '
        'N3DViewer2
        '
        Me.N3DViewer2.BackgroundImage = CType(resources.GetObject("N3DViewer2.BackgroundImage"), System.Drawing.Image)
        Me.N3DViewer2.Camera = Nothing
        Me.N3DViewer2.Cursor = System.Windows.Forms.Cursors.Default
        Me.N3DViewer2.DirectX = False
        Me.N3DViewer2.DXZBuffer = True
        Me.N3DViewer2.HitTest = False
        Me.N3DViewer2.Location = New System.Drawing.Point(66, 0)
        Me.N3DViewer2.Name = "N3DViewer2"
        Me.N3DViewer2.SetVisible_AAControl = True
        Me.N3DViewer2.SetVisible_ABufferControl = True
        Me.N3DViewer2.SetVisible_CameraControls = True
        Me.N3DViewer2.SetVisible_DXControls = True
        Me.N3DViewer2.SetVisible_RenderTypeControl = True
        Me.N3DViewer2.SetVisible_ZBufferControl = True
        Me.N3DViewer2.SetVisible_ZoomControl = True
        Me.N3DViewer2.Size = New System.Drawing.Size(33, 25)
        Me.N3DViewer2.TabIndex = 43
        '
        'frmViewer
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(450, 528)
        Me.Controls.Add(Me.cmdViewer)
        Me.Controls.Add(Me.N3DViewer2)
        Me.Controls.Add(Me.picRT)
        Me.Controls.Add(Me.StatusStrip1)
        Me.Controls.Add(Me.cmdRT)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.cmdMaterialColor)
        Me.Controls.Add(Me.cmbMaterial)
        Me.Controls.Add(Me.cmbDefinition)
        Me.Controls.Add(Me.N3DViewer1)
        Me.Name = "frmViewer"
        Me.Text = "N3D.Net Massive Demo"
        Me.StatusStrip1.ResumeLayout(False)
        Me.StatusStrip1.PerformLayout()
        CType(Me.picRT, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

#Region "Viewers, Cameras"
    Friend WithEvents N3DViewer1 As GalroFen.N3DViewer

#End Region
    Friend WithEvents cmbDefinition As System.Windows.Forms.ComboBox
    Friend WithEvents cmdMaterialColor As System.Windows.Forms.Button
    Friend WithEvents cmbMaterial As System.Windows.Forms.ComboBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents ColorDialog1 As System.Windows.Forms.ColorDialog
    Friend WithEvents StatusStrip1 As System.Windows.Forms.StatusStrip
    Friend WithEvents lblStatus As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents lblPoligons As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents lblRayNumber As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents cmdRT As System.Windows.Forms.Button
    Friend WithEvents picRT As System.Windows.Forms.PictureBox
    Friend WithEvents cmdViewer As System.Windows.Forms.Button
    Friend WithEvents N3DViewer2 As GalroFen.N3DViewer

End Class
