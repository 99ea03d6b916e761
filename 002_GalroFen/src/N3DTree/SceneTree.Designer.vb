Namespace N3DTree
	<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
	Partial Class SceneTree
		Inherits System.Windows.Forms.TreeView

#Region " Component Designer generated code "

		<System.Diagnostics.DebuggerNonUserCode()> _
		Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
			Try
				If disposing Then
					If Not (components Is Nothing) Then
						components.Dispose()
					End If
				End If
			Finally
				MyBase.Dispose(disposing)
			End Try
		End Sub

		'Richiesto da Progettazione Windows Form
		Private components As System.ComponentModel.IContainer

		'NOTA: la procedura che segue è richiesta da Progettazione Windows Form
		'Può essere modificata utilizzando Progettazione Windows Form.  
		'Non modificarla nell'editor del codice.
		<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
            Me.components = New System.ComponentModel.Container
            Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(SceneTree))
            Me.ImageList1 = New System.Windows.Forms.ImageList(Me.components)
            Me.SuspendLayout()
            '
            'ImageList1
            '
            Me.ImageList1.ImageStream = CType(resources.GetObject("ImageList1.ImageStream"), System.Windows.Forms.ImageListStreamer)
            Me.ImageList1.TransparentColor = System.Drawing.Color.Transparent
            Me.ImageList1.Images.SetKeyName(0, "CartellaChiusa")
            Me.ImageList1.Images.SetKeyName(1, "CartellaAperta")
            Me.ImageList1.Images.SetKeyName(2, "Objects")
            Me.ImageList1.Images.SetKeyName(3, "Lights")
            Me.ImageList1.Images.SetKeyName(4, "Cameras")
            '
            'SceneTree
            '
            Me.HideSelection = False
            Me.ResumeLayout(False)

        End Sub
		Friend WithEvents ImageList1 As System.Windows.Forms.ImageList

#End Region

	End Class
End Namespace
