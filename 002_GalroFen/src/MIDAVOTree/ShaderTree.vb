' Shows the shader graph of a material or of a single map as a WinForms tree and reports which
' map, node or input connection the user picks. Each build clears the tree and the lookup
' collections, adds one branch per map, and descends depth-first from the map's input connection
' through the linked nodes and their visible input connections. The Tag string of every tree node
' is also the key under which its model object is stored, which is how a clicked tree node is
' turned back into an object for SelectChanged. The two toolbar toggles change only the label
' text, so they call Rebuild, which replays the maps already shown.
Imports GalroFen.MIDAVOTree.ShaderTree
Imports N3Dv1.N3DMap.BaseMap
Imports N3Dv1.N3DNode
Imports N3Dv1.N3DNode.N3DConnection
Imports N3Dv1.MIDAVOFilter.GlobalFilters
Imports N3Dv1.N3DMaterial


Namespace MIDAVOTree
Public Class ShaderTree
    Inherits System.Windows.Forms.UserControl


#Region " Events "


    ''' <summary>
    ''' Raised when Rebuild or BuildByMaterial finishes, but not after BuildByMap.
    ''' </summary>
    Public Event Changed()
    ''' <summary>
    ''' Raised when a tree node is clicked, and after any key release while some node is selected.
    ''' </summary>
    Public Event SelectChanged(ByVal sender As Object, ByVal e As ShaderTreeMouseClickEventArgs)
    '
#End Region

#Region " Properties "
    '
    Private m_arConnections As New Collection
    ''' <summary>
    ''' Each collection is keyed by the Tag string of the tree node that shows the object, so the
    ''' Tag of a clicked node retrieves its model object; all four are emptied together before every
    ''' build.
    ''' </summary>
    Private m_arMaps As New Collection
    Private m_arShaders As New Collection
    Private m_arNodes As New Collection

#End Region

#Region " Public Methods "

    ''' <summary>
    ''' The maps are copied to a local collection first because the clear below empties m_arMaps,
    ''' the only record of what is shown; each map is then rebuilt in the same order with the
    ''' current toggle settings.
    ''' </summary>
    Public Sub Rebuild()

        '-------------------------------------------------------------------------------
        '   .Salvo la struttura delle mappe
        '   .Esegue il rebuild del treeView
        '   .Ripristina la struttura delle mappe
        '
        '   22-06-2007
        '-------------------------------------------------------------------------------

        Dim colMapStructure As New Collection

        For Each myMap As N3Dv1.N3DMap.BaseMap In m_arMaps
            colMapStructure.Add(myMap)
        Next

        tvwEditor.Nodes.Clear()

        '
        m_arConnections.Clear()
        m_arMaps.Clear()
        m_arShaders.Clear()
        m_arNodes.Clear()

        For Each myMap As N3Dv1.N3DMap.BaseMap In colMapStructure
            AggiornaRamoMappa(myMap)
        Next
        'rest
        colMapStructure = Nothing

        RaiseEvent Changed()

    End Sub

    ''' <summary>
    ''' Replaces the view with one branch per map of the material, in the material's order;
    ''' v_Material is read without a check, so it must not be Nothing.
    ''' </summary>
    Public Sub BuildByMaterial(ByVal v_Material As N3Dv1.N3DMaterial.BaseMaterial)

        'pulisco la vista
        tvwEditor.Nodes.Clear()
        m_arConnections.Clear()
        m_arMaps.Clear()
        m_arShaders.Clear()
        m_arNodes.Clear()

        'carico
        For Each myMap As N3Dv1.N3DMap.BaseMap In v_Material.Maps

            AggiornaRamoMappa(myMap)

        Next

        RaiseEvent Changed()


    End Sub
    ''' <summary>
    ''' Shows a single map, and leaves the view empty when v_Map is Nothing.
    ''' </summary>
    Public Sub BuildByMap(ByVal v_Map As N3Dv1.N3DMap.BaseMap)

        'pulisco la vista
        tvwEditor.Nodes.Clear()
        m_arConnections.Clear()
        m_arMaps.Clear()
        m_arShaders.Clear()
        m_arNodes.Clear()

        If Not v_Map Is Nothing Then
            AggiornaRamoMappa(v_Map)
        End If

    End Sub

#End Region

#Region " Private Methods "

    '
    Private Sub AggiornaRamoMappa(ByVal myMap As N3Dv1.N3DMap.BaseMap)

        '-------------------------------------------------------------------------------
        '   Parametri
        '       .Map
        '
        '   Costruisce il ramo della mappa
        '   e lo aggiunge al tree.
        '-------------------------------------------------------------------------------

        'Map root
        Dim tvwMapRoot As TreeNode = tvwEditor.Nodes.Add(getNodeText(myMap))
        ' The tag doubles as the key in m_arMaps, and Collection.Add throws on a repeated key, so
        ' the same map instance twice in one build raises an exception here.
        tvwMapRoot.Tag = "Map" & "-" & myMap.GetHashCode
        tvwMapRoot.ForeColor = System.Drawing.Color.Green
        m_arMaps.Add(myMap, CStr(tvwMapRoot.Tag))

        'InConnection
        Dim tvwShaderConnection As TreeNode = tvwMapRoot.Nodes.Add("In" & getNodeText(myMap.InConnection))
        ' Connection tags append the full type name after the hash code, e.g. "InConnection-1234-"
        ' followed by the name; the click handler looks only at the "InConnection" prefix.
        tvwShaderConnection.Tag = "InConnection" & "-" & myMap.InConnection.GetHashCode & "-" & myMap.InConnection.GetType.FullName
        m_arConnections.Add(myMap.InConnection, CStr(tvwShaderConnection.Tag))

        'Link
        If Not myMap.InConnection.LinkedConnection Is Nothing Then
            ' Only a linked input gets a subtree, which continues from the Node of the linked
            ' connection.
            CreaAlbero(tvwShaderConnection, myMap.InConnection.LinkedConnection.Node)
            tvwShaderConnection.Expand()
        End If

        tvwMapRoot.Expand()

    End Sub
    '
    Private Sub CreaAlbero(ByVal v_TvwNode As TreeNode, ByVal v_Node As N3Dv1.N3DNode.BaseNode)

        ' Recursive step: adds the node under v_TvwNode, then one child per visible input
        ' connection, and descends again through each linked one.
        Dim tvwShaderNode As TreeNode = v_TvwNode.Nodes.Add(getNodeText(v_Node))
        tvwShaderNode.Tag = "Node" & "-" & v_Node.GetHashCode
        ' A node reached through two connections in the same build repeats its key, and
        ' Collection.Add throws at that point.
        m_arNodes.Add(v_Node, CStr(tvwShaderNode.Tag))
        tvwShaderNode.ForeColor = System.Drawing.Color.Blue

        '
        Dim tvwShaderConnection As TreeNode
        For Each myConn As N3Dv1.N3DNode.N3DConnection.BaseConnection In v_Node.InConnections

            'Connection
            If myConn.Hide = False Then

                ' The Key is prepended because getNodeText gives connections no name part, so with
                ' both toggles off the label is the key alone.
                tvwShaderConnection = tvwShaderNode.Nodes.Add(myConn.Key & getNodeText(myConn))
                tvwShaderConnection.Tag = "InConnection" & "-" & myConn.GetHashCode & "-" & myConn.GetType.FullName
                m_arConnections.Add(myConn, CStr(tvwShaderConnection.Tag))

                If Not myConn.LinkedConnection Is Nothing Then
                    CreaAlbero(tvwShaderConnection, myConn.LinkedConnection.Node)
                    tvwShaderConnection.Expand()
                End If

            End If
            '
        Next

        tvwShaderNode.Expand()
    End Sub
    '
    Private Function getNodeText(ByVal objType As Object) As String

        ' The label is the name, then " (full type name)" when the type toggle is checked, then a
        ' value part when the value toggle is checked; e.g. a map named Diffuse with intensity 0.5
        ' and both toggles on reads "Diffuse (<type>) {0.5}".
        Dim strDes As String = ""
        Dim strType As String = ""
        Dim strValue As String = ""

        If TypeOf objType Is N3Dv1.N3DMap.BaseMap Then

            'Map
            Dim myMap As N3Dv1.N3DMap.BaseMap = CType(objType, N3Dv1.N3DMap.BaseMap)

            strDes = myMap.Name

            If tsType.Checked Then strType = " (" & myMap.GetType.FullName & ")"
            If tsValue.Checked Then strValue = " {" & myMap.Intensity & "}"

        ElseIf TypeOf objType Is N3Dv1.N3DNode.N3DConnection.BaseConnection Then

            'Connection
            Dim myConn As N3Dv1.N3DNode.N3DConnection.BaseConnection = CType(objType, N3Dv1.N3DNode.N3DConnection.BaseConnection)

            If tsType.Checked Then strType = " (" & myConn.GetType.FullName & ")"
            ' For a linked connection the value part is a single space, because GetStringValue
            ' returns an empty string for it.
            If tsValue.Checked Then strValue = " " & GetStringValue(myConn)

        ElseIf TypeOf objType Is N3Dv1.N3DNode.BaseNode Then

            'Node
            Dim myNode As N3Dv1.N3DNode.BaseNode = CType(objType, N3Dv1.N3DNode.BaseNode)

            strDes = myNode.Name

            ' Nodes never get a value part, even with the value toggle on.
            If tsType.Checked Then strType = " (" & myNode.GetType.FullName & ")"

        Else
            '
            '   Can't Prosess
            '
            Return objType.GetType.FullName
        End If
        '
        Return strDes & strType & strValue

    End Function
    '
    Private Function GetStringValue(ByVal objConn As N3Dv1.N3DNode.N3DConnection.BaseConnection) As String

        '-------------------------------------------------------------------------------
        '   Metodo per la restituzione del valore
        '   per tutti i tipi supportati.
        '-------------------------------------------------------------------------------

        If isConnectionLinked(objConn) = True Then Return ""

        Select Case objConn.GetType.FullName

            Case "N3Dv1.N3DNode.N3DConnection.BaseCamera", _
             "N3Dv1.N3DNode.N3DConnection.BaseInstance", _
             "N3Dv1.N3DNode.N3DConnection.RenderSession"

                Return "<object>"

            Case "N3Dv1.N3DNode.N3DConnection.Color"

                Dim val As N3Dv1.N3DColor.ColorF = CType(objConn, N3Dv1.N3DNode.N3DConnection.BaseConnection(Of N3Dv1.N3DColor.ColorF)).GetValue
                ' A colour that is Nothing leaves the Select and reaches the final Return "",
                ' giving an empty value part.
                If Not IsNothing(val) Then
                    Return "{" & val.R & ";" & val.G & ";" & val.B & "}"
                End If

            Case "N3Dv1.N3DNode.N3DConnection.Point3D"

                Dim val As N3Dv1.Point3D = CType(objConn, N3Dv1.N3DNode.N3DConnection.BaseConnection(Of N3Dv1.Point3D)).GetValue()
                Return "{" & val.X & ";" & val.Y & ";" & val.Z & "}"

            Case "N3Dv1.N3DNode.N3DConnection.PointF2D"

                Dim val As N3Dv1.PointF2D = CType(objConn, N3Dv1.N3DNode.N3DConnection.BaseConnection(Of N3Dv1.PointF2D)).GetValue()
                Return "{" & val.X & ";" & val.Y & "}"

            Case "N3Dv1.N3DNode.N3DConnection.Single"

                Return "{" & CType(objConn, N3Dv1.N3DNode.N3DConnection.BaseConnection(Of Single)).GetValue() & "}"

            Case "N3Dv1.N3DNode.N3DConnection.String"

                Return "{" & CType(objConn, N3Dv1.N3DNode.N3DConnection.BaseConnection(Of String)).GetValue() & "}"

            Case "N3Dv1.N3DNode.N3DConnection.Integer"

                Return "{" & CType(objConn, N3Dv1.N3DNode.N3DConnection.BaseConnection(Of Integer)).GetValue() & "}"

            Case Else

                Return "<none>"

        End Select

        Return ""

    End Function
    '
    Private Function isConnectionLinked(ByVal objConn As N3Dv1.N3DNode.N3DConnection.BaseConnection) As Boolean
        '
        Return Not objConn.LinkedConnection Is Nothing
        '
    End Function

#End Region

#Region " Events "

    ''' <summary>
    ''' The Tag prefix picks both the collection to look in and the SelectionEnum value sent with
    ''' SelectChanged; every node the builders create has such a Tag. The node is then selected
    ''' explicitly, since a TreeView does not move its selection on a right click.
    ''' </summary>
    Private Sub tvwEditor_NodeMouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeNodeMouseClickEventArgs) Handles tvwEditor.NodeMouseClick
        '
        If CType(e.Node.Tag, String).StartsWith("Node") Then
            '
            RaiseEvent SelectChanged(Me, New ShaderTreeMouseClickEventArgs(m_arNodes.Item(CType(e.Node.Tag, String)), ShaderTreeMouseClickEventArgs.SelectionEnum.Node, e))
            '
        ElseIf CType(e.Node.Tag, String).StartsWith("InConnection") Then
            '
            RaiseEvent SelectChanged(Me, New ShaderTreeMouseClickEventArgs(m_arConnections.Item(CType(e.Node.Tag, String)), ShaderTreeMouseClickEventArgs.SelectionEnum.inConnection, e))
            '
        ElseIf CType(e.Node.Tag, String).StartsWith("Map") Then
            '
            RaiseEvent SelectChanged(Me, New ShaderTreeMouseClickEventArgs(m_arMaps.Item(CType(e.Node.Tag, String)), ShaderTreeMouseClickEventArgs.SelectionEnum.Map, e))
            '
        End If
        '
        Me.tvwEditor.SelectedNode = e.Node
        '
    End Sub
    '
    Private Sub tvwEditor_KeyUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles tvwEditor.KeyUp
        '
        CheckNodeSelection(tvwEditor.Nodes)
        '
    End Sub
    '
    Private Function CheckNodeSelection(ByVal objNodes As Windows.Forms.TreeNodeCollection) As Boolean
        '
        For Each myNode As TreeNode In objNodes
            ' Depth-first search for the selected node: the first one found goes through the click
            ' handler with no button and zero clicks and coordinates, and True ends the search at
            ' every level of recursion.
            If myNode.IsSelected Then
                tvwEditor_NodeMouseClick(tvwEditor, New TreeNodeMouseClickEventArgs(myNode, Windows.Forms.MouseButtons.None, 0, 0, 0))
                Return True
            ElseIf CheckNodeSelection(myNode.Nodes) Then
                Return True
            End If
        Next
        '
        Return False
        '
    End Function
    '
    Private Sub tsType_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tsType.Click
        ' A toggle change affects only label text, so the tree is rebuilt from the maps it already
        ' shows.
        Me.Rebuild()
    End Sub
    '
    Private Sub tsValue_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tsValue.Click
        Me.Rebuild()
    End Sub
    '

    'ridimensiona il tree view
    Private Sub MIDAVOShaderTree_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        ' Places the tree one pixel below the toolbar and lets it fill the remaining width and
        ' height.
        tvwEditor.Location = New System.Drawing.Point(0, ToolStrip1.Height + 1)
        tvwEditor.Size = New System.Drawing.Size(Me.Width, Me.Height - (ToolStrip1.Height + 1))
    End Sub

#End Region

#Region " MIDAVOShaderTreeMouseClickEventArgs "

    Public Class ShaderTreeMouseClickEventArgs
        Inherits N3DElementClickEventArgs(Of SelectionEnum)

        Public Enum SelectionEnum
            inConnection = 0
            Map = 1
            Node = 2
        End Enum

        ''' <summary>
        ''' Accepting only MouseEventArgs here is what makes the cast in the shadowing EventArgs
        ''' property hold; a TreeNodeMouseClickEventArgs qualifies because it derives from
        ''' MouseEventArgs.
        ''' </summary>
        Public Sub New(ByVal SelectionObject As Object, ByVal SelectionType As SelectionEnum, ByVal e As MouseEventArgs)
            MyBase.New(SelectionObject, SelectionType, e)
        End Sub

        Public Shadows ReadOnly Property EventArgs() As MouseEventArgs
            Get
                Return CType(MyBase.EventArgs, MouseEventArgs)
            End Get
        End Property

    End Class

#End Region

End Class
End Namespace
