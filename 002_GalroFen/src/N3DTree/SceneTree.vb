' Fills a tree view from a Scene and turns clicks and key presses on its nodes back into scene
' objects, which it reports through the SelectChanged event. BuildByScene walks the scene's
' children into Objects, Lights and Cameras folders. Each node gets a backslash-separated Tag that
' records its path: a type name, then an instance hash code, then a Constraints segment, then a
' constraint hash code. The handlers read the Tag by its segment count, so that count decides both
' the folder icons and what a selection refers to. MouseDown and KeyUp both feed NodeMouseClick,
' which sets Selection for a node and raises the event.
Imports N3Dv1.N3DInstance
Imports N3Dv1.N3DElement
Imports N3Dv1.N3DNode
Imports N3Dv1.N3DConstraint.Instance
Imports N3Dv1

Namespace N3DTree
	Public Class SceneTree

#Region "Class Definitions"

		''' <summary>
		''' Carries what was picked in the tree: the scene, one of its Objects/Lights/Cameras
		''' members, an instance or a constraint, together with a SelectionEnum kind and the mouse
		''' arguments.
		''' </summary>
		Public Class SceneTreeMouseClickEventArgs
			Inherits N3DElementClickEventArgs(Of SelectionEnum)

			''' <summary>
			''' NodeMouseClick picks the kind from the Tag depth of the clicked node, and none means
			''' nothing is selected.
			''' </summary>
			Public Enum SelectionEnum
				none
				Scene
				Objects
				[Object]
				Cameras
				Camera
				Lights
				Light
				Instance
				Constraints
				Constraint
				Children
			End Enum
			Public Sub New(ByVal SelectionObject As Object, ByVal SelectionType As SelectionEnum, ByVal e As MouseEventArgs)
				MyBase.New(SelectionObject, SelectionType, e)
			End Sub
			''' <summary>
			''' Re-exposes the base arguments typed as MouseEventArgs; selections made from the
			''' keyboard carry MouseButtons.None and zero coordinates here.
			''' </summary>
			Overloads ReadOnly Property EventArgs() As MouseEventArgs
				Get
					Return MyBase.EventArgs
				End Get
			End Property
		End Class

		Public Delegate Sub SelectChangedEventHandler(ByVal sender As Object, ByVal e As SceneTreeMouseClickEventArgs)

#End Region

#Region "Component"

        Public Sub New()
            MyBase.New()

            'Il controllo InitializeComponent() è richiesto da Progettazione Windows Form.
            InitializeComponent()

        End Sub

#End Region


#Region "Public Class"

		''' <summary>
		''' Raised for each dispatched node click, for each key release that finds a selected node,
		''' and for each mouse-down on empty space.
		''' </summary>
		Public Event SelectChanged As SelectChangedEventHandler

		''' <summary>
		''' Never Nothing: it starts as a none selection and is only ever replaced by new instances.
		''' </summary>
		Public ReadOnly Property Selection() As SceneTreeMouseClickEventArgs
			Get
				Return m_Selection
			End Get
		End Property


		''' <summary>
		''' Setting the scene does not redraw the tree, so call ReBuild or BuildByScene afterwards.
		''' </summary>
		Public Property Scene() As Scene
			Get
				Return m_Scene
			End Get
			Set(ByVal Value As Scene)
				m_Scene = Value
			End Set
		End Property

		Public Sub ReBuild()
            If (m_Scene Is Nothing) Then Throw New System.Exception("The Scene is null!")
            BuildByScene(m_Scene)
		End Sub

		''' <summary>
		''' Discards all nodes and rebuilds from v_Scene, which also becomes the stored Scene. The
		''' root Tag "Scene" has one segment, so a click on it selects the whole scene.
		''' </summary>
		Public Sub BuildByScene(ByVal v_Scene As Scene)
			m_Scene = v_Scene
			Nodes.Clear()

			Dim RootNode As TreeNode = Nodes.Add("Scene")
            RootNode.Tag = "Scene"

			Me.ImageList = Me.ImageList1

			' Each folder takes only those direct children of the scene whose type matches, while
			' deeper children are added under their parent whatever their type.
			GetTreeByChildrenByTypeFirstLevel("Objects", GetType(N3DInstance.[Object]), RootNode, m_Scene)
			GetTreeByChildrenByTypeFirstLevel("Lights", GetType(N3DInstance.BaseLight), RootNode, m_Scene)
			GetTreeByChildrenByTypeFirstLevel("Cameras", GetType(N3DInstance.BaseCamera), RootNode, m_Scene)

			RootNode.Expand()

			' seleziona l'elemento selezionato nella scena
			If m_Scene.AllInstances.SelectedItem IsNot Nothing Then
				' The second Tag segment of an instance node is its hash code, so matching on the
				' selected item's hash code highlights that node.
				Me.SelectNodeByTag(m_Scene.AllInstances.SelectedItem.GetHashCode.ToString)
			End If
		End Sub

        ''' <summary>
        ''' Works in two modes. Given the Scene, it creates the DesTipo folder and recurses into the
        ''' matching children with no type filter. Given any other instance, it adds that instance's
        ''' node, its child nodes and a Constraints folder. DesTipo is passed down unchanged, so a
        ''' nested child's Tag is still Objects\&lt;hash&gt;, with two segments, and resolves
        ''' through AllInstances like a top-level instance.
        ''' </summary>
        Private Sub GetTreeByChildrenByTypeFirstLevel(ByVal DesTipo As String, ByVal myType As Type, ByVal objNodeRoot As TreeNode, ByVal objInstance As BaseInstance)
            If TypeOf (objInstance) Is Scene Then
                Dim NodeParent As TreeNode = objNodeRoot.Nodes.Add(DesTipo)
                NodeParent.Tag = DesTipo
                NodeParent.ImageKey = "CartellaChiusa"
                NodeParent.SelectedImageKey = "CartellaChiusa"

                For Each Child As BaseInstance In objInstance.Children
                    If Me.SearchBaseType(Child.GetType, myType) Then
                        GetTreeByChildrenByTypeFirstLevel(DesTipo, Nothing, NodeParent, Child)
                    End If
                Next

                NodeParent.Expand()
            Else
                Dim CanView As Boolean = False
                ' An instance that cannot be selected or does not fire mouse events is left out,
                ' together with all its children and constraints.
                CanView = (objInstance.CanSelect) And (objInstance.CanFireEventsMouse)

                If CanView Then
                    Dim NodeInstance As TreeNode = objNodeRoot.Nodes.Add(objInstance.Name)
                    NodeInstance.Tag = DesTipo & "\" & objInstance.GetHashCode.ToString

                    Dim myImage As String = ""
                    ' Instances that are none of the three kinds get an empty image key.
                    If TypeOf objInstance Is BaseLight Then
                        myImage = "Lights"
                    ElseIf TypeOf objInstance Is BaseCamera Then
                        myImage = "Cameras"
                    ElseIf TypeOf objInstance Is N3DInstance.[Object] Then
                        myImage = "Objects"
                    Else
                        myImage = ""
                    End If

                    NodeInstance.ImageKey = myImage
                    NodeInstance.SelectedImageKey = myImage


                    ' Genera i Children
                    For Each Child As BaseInstance In objInstance.Children
                        GetTreeByChildrenByTypeFirstLevel(DesTipo, Nothing, NodeInstance, Child)
                    Next


                    ' Variabile intermedia
                    Dim NodeParent As TreeNode = NodeInstance.Nodes.Add("Constraints")
                    NodeParent.Tag = DesTipo & "\" & objInstance.GetHashCode.ToString & "\Constraints"
                    NodeParent.ImageKey = "CartellaChiusa"
                    NodeParent.SelectedImageKey = "CartellaChiusa"
                    ' Genera i constraints
                    For Each Constraint As BaseConstraint In objInstance.Constraints
                        Dim NodeConstraint As TreeNode = NodeParent.Nodes.Add(Constraint.Name)
                        ' Four segments: type, instance hash, Constraints, constraint hash.
                        ' NodeMouseClick reads segments 2 and 4.
                        NodeConstraint.Tag = CStr(NodeParent.Tag) & "\" & Constraint.GetHashCode.ToString
                    Next
                End If
            End If
        End Sub

		''' <summary>
		''' Climbs the base-type chain of myType looking for Search, and a Search of Nothing matches
		''' everything. The walk stops with False once the base type lies in a System. or Microsoft.
		''' namespace. Example: C inherits B, which inherits A, and Search is A. C matches neither
		''' test, so the call recurses on B, whose base equals A, giving True.
		''' </summary>
		Private Function SearchBaseType(ByRef myType As Type, ByVal Search As Type) As Boolean
			If Search Is Nothing Then
				Return True
			End If

			If myType Is Nothing Then
				Return False
			ElseIf myType.BaseType Is Nothing Then
				Return False
			ElseIf myType.BaseType.FullName.StartsWith("System.") Then
				Return False
			ElseIf myType.BaseType.FullName.StartsWith("Microsoft.") Then
				Return False
			ElseIf myType.Equals(Search) Then
				Return True
			ElseIf myType.BaseType.Equals(Search) Then
				Return True
			End If

			Return Me.SearchBaseType(myType.BaseType, Search)
		End Function


		Private m_Scene As Scene
#End Region

#Region "Private Properties"
		Private m_Selection As New SceneTreeMouseClickEventArgs(Nothing, SceneTreeMouseClickEventArgs.SelectionEnum.none, New MouseEventArgs(MouseButtons.None, 0, 0, 0, 0))
#End Region

#Region "Scroll Folder Image"
		''' <summary>
		''' Tags with one segment (the root and the type folders) or three segments (Constraints
		''' folders) are folders and show the closed folder image.
		''' </summary>
		Private Sub SceneTree_AfterCollapse(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles Me.AfterCollapse
			' Imposta l'immmagine della cartella
			Select Case GetTreeElementLength(e.Node.Tag)
				Case 1, 3
					e.Node.ImageKey = "CartellaChiusa"
					e.Node.SelectedImageKey = "CartellaChiusa"
			End Select
		End Sub

		''' <summary>
		''' Same folder test as on collapse, switching to the open folder image.
		''' </summary>
		Private Sub SceneTree_AfterExpand(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles Me.AfterExpand
			' Imposta l'immmagine della cartella
			Select Case GetTreeElementLength(e.Node.Tag)
				Case 1, 3
					e.Node.ImageKey = "CartellaAperta"
					e.Node.SelectedImageKey = "CartellaAperta"
			End Select
		End Sub
#End Region

#Region "Event KeyUp"
		''' <summary>
		''' Replays the current selection as a click with no mouse button, so arrow-key navigation
		''' updates Selection and raises SelectChanged.
		''' </summary>
		Private Sub SceneTree_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyUp
			CheckNodeSelection(Nodes)
		End Sub

		''' <summary>
		''' A depth-first search that dispatches only the first selected node it finds and returns
		''' True to stop the outer loops.
		''' </summary>
		Private Function CheckNodeSelection(ByVal objNodes As TreeNodeCollection) As Boolean
			For Each objNode As TreeNode In objNodes
				If objNode.IsSelected Then
					SceneTree_NodeMouseClick(Me, New TreeNodeMouseClickEventArgs(objNode, MouseButtons.None, 0, 0, 0))
					Return True
				Else
					If CheckNodeSelection(objNode.Nodes) Then
						Return True
					End If
				End If
			Next
			Return False
		End Function
#End Region

#Region "Event MouseDown"
		''' <summary>
		''' Dispatches the node under the pointer only when it differs from the current selection. A
		''' press on empty space resets the selection to none and raises the event.
		''' </summary>
		Private Sub SceneTree_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDown
			Dim hitInfo As TreeViewHitTestInfo = HitTest(e.Location)
			If hitInfo.Node IsNot Nothing Then
				If SelectedNode IsNot Nothing Then
					If Not hitInfo.Node.Equals(SelectedNode) Then
						SelectedNode = hitInfo.Node
						SceneTree_NodeMouseClick(sender, New TreeNodeMouseClickEventArgs(hitInfo.Node, e.Button, e.Clicks, e.X, e.Y))
					End If
				Else
					SelectedNode = hitInfo.Node
					SceneTree_NodeMouseClick(sender, New TreeNodeMouseClickEventArgs(hitInfo.Node, e.Button, e.Clicks, e.X, e.Y))
				End If
			Else
				m_Selection = New SceneTreeMouseClickEventArgs(Nothing, SceneTreeMouseClickEventArgs.SelectionEnum.none, e)
				RaiseEvent SelectChanged(Me, m_Selection)
			End If
		End Sub
#End Region

#Region "Event Click"
		''' <summary>
		''' Maps the node Tag to a selection. One segment maps by name, two to an instance looked up
		''' by hash code in AllInstances, three to that instance as the Constraints kind, and four
		''' to a constraint looked up by hash code in the instance's Constraints.
		''' </summary>
		Private Sub SceneTree_NodeMouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeNodeMouseClickEventArgs) Handles Me.NodeMouseClick
			Select Case GetTreeElementLength(e.Node.Tag)

				Case 1
					Select Case GetTreeElement(e.Node.Tag, 1)
						Case "Objects"
							m_Selection = New SceneTreeMouseClickEventArgs(m_Scene.Objects, SceneTreeMouseClickEventArgs.SelectionEnum.Objects, e)
						Case "Lights"
							m_Selection = New SceneTreeMouseClickEventArgs(m_Scene.Lights, SceneTreeMouseClickEventArgs.SelectionEnum.Lights, e)
						Case "Cameras"
							m_Selection = New SceneTreeMouseClickEventArgs(m_Scene.Cameras, SceneTreeMouseClickEventArgs.SelectionEnum.Cameras, e)
						Case "Scene"
							m_Selection = New SceneTreeMouseClickEventArgs(m_Scene, SceneTreeMouseClickEventArgs.SelectionEnum.Scene, e)
					End Select
				Case 2
					Dim HashCode_Instance As New HashCodeType(CInt(GetTreeElement(e.Node.Tag, 2)))
					m_Selection = New SceneTreeMouseClickEventArgs(m_Scene.AllInstances(HashCode_Instance), SceneTreeMouseClickEventArgs.SelectionEnum.Instance, e)
				Case 3
					Dim HashCode_Instance As New HashCodeType(CInt(GetTreeElement(e.Node.Tag, 2)))
					m_Selection = New SceneTreeMouseClickEventArgs(m_Scene.AllInstances(HashCode_Instance), SceneTreeMouseClickEventArgs.SelectionEnum.Constraints, e)
				Case 4
					Dim HashCode_Instance As New HashCodeType(CInt(GetTreeElement(e.Node.Tag, 2)))
					Dim HashCode_Constraint As New HashCodeType(CInt(GetTreeElement(e.Node.Tag, 4)))
					m_Selection = New SceneTreeMouseClickEventArgs(CType(m_Scene.AllInstances(HashCode_Instance), N3Dv1.N3DInstance.BaseInstance).Constraints(HashCode_Constraint), SceneTreeMouseClickEventArgs.SelectionEnum.Constraint, e)
			End Select

			RaiseEvent SelectChanged(Me, m_Selection)

			SelectedNode = e.Node
		End Sub
#End Region

#Region "GetTreeElementByTag"
		''' <summary>
		''' Position is 1-based, and a position past the last segment returns an empty string.
		''' Example: for Tag Objects\42, Position 2 gives 42.
		''' </summary>
		Private Function GetTreeElement(ByVal Tag As String, ByVal Position As UInt32) As String
			Dim str() As String = Split(Tag, "\")
			If Position <= str.Length Then
				Return str(Position - 1)
			End If
			Return ""
		End Function
		''' <summary>
		''' Counts the backslash-separated segments; this count is the depth key used by the click
		''' and folder handlers.
		''' </summary>
		Private Function GetTreeElementLength(ByVal Tag As String) As Integer
			Dim str() As String = Split(Tag, "\")
			Return str.Length
		End Function
#End Region

#Region "DeselectNode"
		Public Sub DeselectNode()
			Me.SelectedNode = Nothing
		End Sub
#End Region

#Region "SelectNodeByTag"
		''' <summary>
		''' Selects the first node, in depth-first order, whose second Tag segment equals sTag. A
		''' parent is tested before its children, so an instance hash selects the instance node
		''' rather than its Constraints folder or constraints, which share that segment.
		''' </summary>
		Public Function SelectNodeByTag(ByVal sTag As String) As Boolean
			Return Me.SelectNodeByTag(Nodes, sTag)
		End Function

		Private Function SelectNodeByTag(ByVal objNodes As TreeNodeCollection, ByVal sTag As String) As Boolean
			For Each objNode As TreeNode In objNodes
				If GetTreeElementLength(objNode.Tag) >= 2 Then
					If sTag = GetTreeElement(objNode.Tag, 2) Then
						SelectedNode = objNode
						Return True
					End If
				End If

				If SelectNodeByTag(objNode.Nodes, sTag) Then
					Return True
				End If
			Next

			Return False
		End Function
#End Region

	End Class

End Namespace
