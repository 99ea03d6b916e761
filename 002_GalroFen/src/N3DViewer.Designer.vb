<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class N3DViewer

#Region " Windows Form Designer generated code "

    Inherits System.Windows.Forms.UserControl

    'Il controllo UserControl esegue l'override del metodo Dispose per pulire l'elenco dei componenti
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                DirectCast(m_ViewPort, N3Dv1.N3DDispose).Dispose()
                components.Dispose()
            End If
        End If
        m_ViewPort = Nothing
        If g_N3DViewerHandleForRunTime = Me.GetHashCode Then
            RemoveHandler Application.Idle, AddressOf OnApplicationIdle
            g_N3DViewerHandleForRunTime = -1
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Richiesto da Progettazione Windows Form
    Private components As System.ComponentModel.IContainer

    'NOTA: la procedura che segue è richiesta dalla Progettazione Windows Form
    'Può essere modificata in Progettazione Windows Form.  
    'Non modificarla nella finestra dell'editor del codice.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(N3DViewer))
        Me.tbZoom = New System.Windows.Forms.TrackBar
        Me.lblZoom = New System.Windows.Forms.Label
        Me.PictureBox1 = New System.Windows.Forms.PictureBox
        Me.cmbRenderType = New System.Windows.Forms.ComboBox
        Me.chkAA = New System.Windows.Forms.CheckBox
        Me.chkZBuffer = New System.Windows.Forms.CheckBox
        Me.chkABuffer = New System.Windows.Forms.CheckBox
        Me.chkDX = New System.Windows.Forms.CheckBox
        Me.cmdCaps = New System.Windows.Forms.Button
        Me.chkDXZ = New System.Windows.Forms.CheckBox
        Me.pnlOptions = New System.Windows.Forms.Panel
        Me.FlowLayoutPanel1 = New System.Windows.Forms.FlowLayoutPanel
        Me.chkSimpleMaterial = New System.Windows.Forms.CheckBox
        Me.chkRealTime = New System.Windows.Forms.CheckBox
        Me.Label2 = New System.Windows.Forms.Label
        Me.cmbCameras = New System.Windows.Forms.ComboBox
        Me.Label1 = New System.Windows.Forms.Label
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.lblCamera = New System.Windows.Forms.Label
        Me.TimerFPS = New System.Windows.Forms.Timer(Me.components)
        Me.lblFPS = New System.Windows.Forms.Label
        CType(Me.tbZoom, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlOptions.SuspendLayout()
        Me.FlowLayoutPanel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'tbZoom
        '
        Me.tbZoom.AutoSize = False
        Me.tbZoom.BackColor = System.Drawing.Color.White
        Me.tbZoom.Cursor = System.Windows.Forms.Cursors.Hand
        Me.tbZoom.Location = New System.Drawing.Point(55, 24)
        Me.tbZoom.Maximum = 179
        Me.tbZoom.Minimum = 1
        Me.tbZoom.Name = "tbZoom"
        Me.tbZoom.Size = New System.Drawing.Size(87, 20)
        Me.tbZoom.TabIndex = 17
        Me.tbZoom.TickFrequency = 5
        Me.tbZoom.Value = 100
        '
        'lblZoom
        '
        Me.lblZoom.AutoSize = True
        Me.lblZoom.BackColor = System.Drawing.Color.Transparent
        Me.lblZoom.Location = New System.Drawing.Point(3, 31)
        Me.lblZoom.Name = "lblZoom"
        Me.lblZoom.Size = New System.Drawing.Size(34, 13)
        Me.lblZoom.TabIndex = 19
        Me.lblZoom.Text = "Zoom"
        '
        'PictureBox1
        '
        Me.PictureBox1.BackgroundImage = CType(resources.GetObject("PictureBox1.BackgroundImage"), System.Drawing.Image)
        Me.PictureBox1.Location = New System.Drawing.Point(0, 6)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(301, 240)
        Me.PictureBox1.TabIndex = 21
        Me.PictureBox1.TabStop = False
        '
        'cmbRenderType
        '
        Me.cmbRenderType.Cursor = System.Windows.Forms.Cursors.Hand
        Me.cmbRenderType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbRenderType.FormattingEnabled = True
        Me.cmbRenderType.Items.AddRange(New Object() {"WireFrame", "FastShade", "VertexShade", "PixelShade"})
        Me.cmbRenderType.Location = New System.Drawing.Point(55, 49)
        Me.cmbRenderType.Name = "cmbRenderType"
        Me.cmbRenderType.Size = New System.Drawing.Size(87, 21)
        Me.cmbRenderType.TabIndex = 22
        '
        'chkAA
        '
        Me.chkAA.AutoSize = True
        Me.chkAA.BackColor = System.Drawing.Color.Transparent
        Me.chkAA.Cursor = System.Windows.Forms.Cursors.Hand
        Me.chkAA.Location = New System.Drawing.Point(3, 3)
        Me.chkAA.Name = "chkAA"
        Me.chkAA.Size = New System.Drawing.Size(40, 17)
        Me.chkAA.TabIndex = 23
        Me.chkAA.Text = "AA"
        Me.chkAA.UseVisualStyleBackColor = False
        '
        'chkZBuffer
        '
        Me.chkZBuffer.AutoSize = True
        Me.chkZBuffer.BackColor = System.Drawing.Color.Transparent
        Me.chkZBuffer.Cursor = System.Windows.Forms.Cursors.Hand
        Me.chkZBuffer.Location = New System.Drawing.Point(116, 3)
        Me.chkZBuffer.Name = "chkZBuffer"
        Me.chkZBuffer.Size = New System.Drawing.Size(61, 17)
        Me.chkZBuffer.TabIndex = 24
        Me.chkZBuffer.Text = "ZBuffer"
        Me.chkZBuffer.UseVisualStyleBackColor = False
        '
        'chkABuffer
        '
        Me.chkABuffer.AutoSize = True
        Me.chkABuffer.BackColor = System.Drawing.Color.Transparent
        Me.chkABuffer.Cursor = System.Windows.Forms.Cursors.Hand
        Me.chkABuffer.Location = New System.Drawing.Point(49, 3)
        Me.chkABuffer.Name = "chkABuffer"
        Me.chkABuffer.Size = New System.Drawing.Size(61, 17)
        Me.chkABuffer.TabIndex = 25
        Me.chkABuffer.Text = "ABuffer"
        Me.chkABuffer.UseVisualStyleBackColor = False
        '
        'chkDX
        '
        Me.chkDX.AutoSize = True
        Me.chkDX.BackColor = System.Drawing.Color.White
        Me.chkDX.Cursor = System.Windows.Forms.Cursors.Hand
        Me.chkDX.Location = New System.Drawing.Point(3, 26)
        Me.chkDX.Name = "chkDX"
        Me.chkDX.Size = New System.Drawing.Size(41, 17)
        Me.chkDX.TabIndex = 26
        Me.chkDX.Text = "DX"
        Me.chkDX.UseVisualStyleBackColor = False
        '
        'cmdCaps
        '
        Me.cmdCaps.Cursor = System.Windows.Forms.Cursors.Hand
        Me.cmdCaps.Location = New System.Drawing.Point(153, 26)
        Me.cmdCaps.Name = "cmdCaps"
        Me.cmdCaps.Size = New System.Drawing.Size(36, 20)
        Me.cmdCaps.TabIndex = 28
        Me.cmdCaps.Text = "DX"
        Me.cmdCaps.UseVisualStyleBackColor = True
        '
        'chkDXZ
        '
        Me.chkDXZ.AutoSize = True
        Me.chkDXZ.BackColor = System.Drawing.Color.Transparent
        Me.chkDXZ.Checked = True
        Me.chkDXZ.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkDXZ.Cursor = System.Windows.Forms.Cursors.Hand
        Me.chkDXZ.Location = New System.Drawing.Point(3, 52)
        Me.chkDXZ.Name = "chkDXZ"
        Me.chkDXZ.Size = New System.Drawing.Size(55, 17)
        Me.chkDXZ.TabIndex = 29
        Me.chkDXZ.Text = "DXZB"
        Me.chkDXZ.UseVisualStyleBackColor = False
        '
        'pnlOptions
        '
        Me.pnlOptions.BackColor = System.Drawing.Color.White
        Me.pnlOptions.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.pnlOptions.Controls.Add(Me.FlowLayoutPanel1)
        Me.pnlOptions.Controls.Add(Me.Label2)
        Me.pnlOptions.Controls.Add(Me.lblZoom)
        Me.pnlOptions.Controls.Add(Me.tbZoom)
        Me.pnlOptions.Controls.Add(Me.cmbCameras)
        Me.pnlOptions.Controls.Add(Me.Label1)
        Me.pnlOptions.Controls.Add(Me.cmbRenderType)
        Me.pnlOptions.Cursor = System.Windows.Forms.Cursors.Hand
        Me.pnlOptions.Location = New System.Drawing.Point(0, 0)
        Me.pnlOptions.Name = "pnlOptions"
        Me.pnlOptions.Size = New System.Drawing.Size(350, 81)
        Me.pnlOptions.TabIndex = 31
        '
        'FlowLayoutPanel1
        '
        Me.FlowLayoutPanel1.Controls.Add(Me.chkAA)
        Me.FlowLayoutPanel1.Controls.Add(Me.chkABuffer)
        Me.FlowLayoutPanel1.Controls.Add(Me.chkZBuffer)
        Me.FlowLayoutPanel1.Controls.Add(Me.chkDX)
        Me.FlowLayoutPanel1.Controls.Add(Me.chkSimpleMaterial)
        Me.FlowLayoutPanel1.Controls.Add(Me.cmdCaps)
        Me.FlowLayoutPanel1.Controls.Add(Me.chkDXZ)
        Me.FlowLayoutPanel1.Controls.Add(Me.chkRealTime)
        Me.FlowLayoutPanel1.Location = New System.Drawing.Point(148, 0)
        Me.FlowLayoutPanel1.Name = "FlowLayoutPanel1"
        Me.FlowLayoutPanel1.Size = New System.Drawing.Size(197, 79)
        Me.FlowLayoutPanel1.TabIndex = 38
        '
        'chkSimpleMaterial
        '
        Me.chkSimpleMaterial.AutoSize = True
        Me.chkSimpleMaterial.Location = New System.Drawing.Point(50, 26)
        Me.chkSimpleMaterial.Name = "chkSimpleMaterial"
        Me.chkSimpleMaterial.Size = New System.Drawing.Size(97, 17)
        Me.chkSimpleMaterial.TabIndex = 37
        Me.chkSimpleMaterial.Text = "Simple Material"
        Me.chkSimpleMaterial.UseVisualStyleBackColor = True
        '
        'chkRealTime
        '
        Me.chkRealTime.AutoSize = True
        Me.chkRealTime.Location = New System.Drawing.Point(64, 52)
        Me.chkRealTime.Name = "chkRealTime"
        Me.chkRealTime.Size = New System.Drawing.Size(74, 17)
        Me.chkRealTime.TabIndex = 38
        Me.chkRealTime.Text = "Real-Time"
        Me.chkRealTime.UseVisualStyleBackColor = True
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.BackColor = System.Drawing.Color.Transparent
        Me.Label2.Location = New System.Drawing.Point(2, 8)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(43, 13)
        Me.Label2.TabIndex = 36
        Me.Label2.Text = "Camera"
        '
        'cmbCameras
        '
        Me.cmbCameras.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbCameras.FormattingEnabled = True
        Me.cmbCameras.Location = New System.Drawing.Point(55, 2)
        Me.cmbCameras.Name = "cmbCameras"
        Me.cmbCameras.Size = New System.Drawing.Size(87, 21)
        Me.cmbCameras.TabIndex = 35
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(3, 52)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(34, 13)
        Me.Label1.TabIndex = 31
        Me.Label1.Text = "Mode"
        '
        'Timer1
        '
        Me.Timer1.Interval = 1000
        '
        'lblCamera
        '
        Me.lblCamera.AutoSize = True
        Me.lblCamera.BackColor = System.Drawing.Color.White
        Me.lblCamera.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.lblCamera.Location = New System.Drawing.Point(0, 249)
        Me.lblCamera.Name = "lblCamera"
        Me.lblCamera.Size = New System.Drawing.Size(74, 13)
        Me.lblCamera.TabIndex = 32
        Me.lblCamera.Text = "Camera Name"
        '
        'TimerFPS
        '
        Me.TimerFPS.Interval = 1000
        '
        'lblFPS
        '
        Me.lblFPS.AutoSize = True
        Me.lblFPS.BackColor = System.Drawing.Color.White
        Me.lblFPS.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.lblFPS.Location = New System.Drawing.Point(0, 236)
        Me.lblFPS.Name = "lblFPS"
        Me.lblFPS.Size = New System.Drawing.Size(30, 13)
        Me.lblFPS.TabIndex = 33
        Me.lblFPS.Text = "0 fps"
        Me.lblFPS.Visible = False
        '
        'N3DViewer
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackgroundImage = CType(resources.GetObject("$this.BackgroundImage"), System.Drawing.Image)
        Me.Controls.Add(Me.lblFPS)
        Me.Controls.Add(Me.lblCamera)
        Me.Controls.Add(Me.pnlOptions)
        Me.Controls.Add(Me.PictureBox1)
        Me.Name = "N3DViewer"
        Me.Size = New System.Drawing.Size(350, 262)
        CType(Me.tbZoom, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlOptions.ResumeLayout(False)
        Me.pnlOptions.PerformLayout()
        Me.FlowLayoutPanel1.ResumeLayout(False)
        Me.FlowLayoutPanel1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

#End Region

    Friend WithEvents tbZoom As System.Windows.Forms.TrackBar
    Friend WithEvents lblZoom As System.Windows.Forms.Label
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents cmbRenderType As System.Windows.Forms.ComboBox
    Friend WithEvents chkAA As System.Windows.Forms.CheckBox
    Friend WithEvents chkZBuffer As System.Windows.Forms.CheckBox
    Friend WithEvents chkABuffer As System.Windows.Forms.CheckBox
    Friend WithEvents chkDX As System.Windows.Forms.CheckBox
    Friend WithEvents cmdCaps As System.Windows.Forms.Button
    Friend WithEvents chkDXZ As System.Windows.Forms.CheckBox
    Friend WithEvents pnlOptions As System.Windows.Forms.Panel
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents cmbCameras As System.Windows.Forms.ComboBox
    Friend WithEvents lblCamera As System.Windows.Forms.Label
    Friend WithEvents chkSimpleMaterial As System.Windows.Forms.CheckBox
    Friend WithEvents FlowLayoutPanel1 As System.Windows.Forms.FlowLayoutPanel
    Friend WithEvents TimerFPS As System.Windows.Forms.Timer
    Friend WithEvents lblFPS As System.Windows.Forms.Label
    Friend WithEvents chkRealTime As System.Windows.Forms.CheckBox

End Class
