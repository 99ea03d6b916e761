' Spatial indexing of items by their axis-aligned bounding boxes, so that a ray query returns only
' the items whose octree cells the ray crosses. OcTree owns a root Node and inserts each item
' recursively: a cell is halved on all three axes until the depth limit is hit or the cell's
' diagonal becomes shorter than the item's, and the item is stored in every cell it overlaps.
' Optimize can then fold sparse subtrees back into their parent. Traversal stores the ray in
' fields that the recursive TraversalNode reads, and it removes duplicates because one item can
' sit in several leaves. OcTreeMesh stores integers and OcTreeScene stores scene instances, and
' each uses a faster way to find duplicates.
Namespace N3DOctree
    ''' <summary>
    ''' One octree cell: its box, up to eight child cells, and the items stored directly in it.
    ''' </summary>
    Public Class Node(Of T)
        Implements IDisposable

#Region " Variables "
        ''' <summary>
        ''' Set by Dispose so that repeated calls do nothing; Clear does not reset it.
        ''' </summary>
        Protected m_Disposed As Boolean = False

        Public Bound As BoundingBox

        ''' <summary>
        ''' Either eight slots indexed by octant bits (4 = upper X half, 2 = upper Y, 1 = upper Z),
        ''' with Nothing for children never created, or a zero-length array once the cell has been
        ''' collapsed.
        ''' </summary>
        Public children() As Node(Of T)
        ''' <summary>
        ''' Items stored at this cell; after Optimize a collapsed cell holds the merged items of its
        ''' former children.
        ''' </summary>
        Public objects As List(Of T)

        ''' <summary>
        ''' Depth at which addPrivate last stored an item here; a cell that only routes items to its
        ''' children keeps 0.
        ''' </summary>
        Public Depth As Integer
#End Region ' Variables 

        Public Sub New()
            Initialize()
        End Sub

        Private Sub Initialize()
            Try
                ' Eight empty slots; children are created only when addPrivate first routes an
                ' item into that octant.
                ReDim children(7)

                ' Clearing the old list before it is replaced means any holder of the previous
                ' reference also sees it empty.
                If objects IsNot Nothing Then
                    objects.Clear()
                    objects = Nothing
                End If

                objects = New List(Of T)
                Depth = 0

            Catch ex As Exception
                Throw New N3DException.Exception(ex)
            End Try
        End Sub

        Public Overridable Sub Clear()
            Try
                Initialize()
            Catch ex As Exception
                Throw New Exception("Clear Error", ex)
            End Try
        End Sub

#Region " Dispose Pattern Implementation "

        Public Sub Dispose() Implements IDisposable.Dispose
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub

        ''' <summary>
        ''' Disposes the whole subtree recursively before dropping this cell's own arrays, so
        ''' disposing the root releases every cell.
        ''' </summary>
        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
            If Not Me.m_Disposed Then
                If disposing Then
                    For Each oChild As Node(Of T) In children
                        If oChild IsNot Nothing Then
                            oChild.Dispose()
                        End If
                    Next
                    ' Empties the slot array first; the next step then drops the array entirely.
                    ReDim children(-1)

                    If objects IsNot Nothing Then
                        objects.Clear()
                    End If
                End If
                children = Nothing
                objects = Nothing
            End If
            ' Calling Clear after Dispose works again, because Initialize rebuilds both the slot
            ' array and the item list; OcTree relies on this to reuse the root.
            Me.m_Disposed = True
        End Sub

#End Region

#Region " Render Management "

        ''' <summary>
        ''' Appends without checking for duplicates; addPrivate reaches a given cell at most once
        ''' per Add.
        ''' </summary>
        Friend Sub push_back(ByVal dataItem As T)
            objects.Add(dataItem)
        End Sub
#End Region

    End Class


    ''' <summary>
    ''' Generic octree over items of type T, plus the ray state shared by the traversal methods.
    ''' </summary>
    Public Class OcTree(Of T)
        Inherits N3Dv1.N3DDispose

#Region " Variables "

        ''' <summary>
        ''' Depth at which insertion stops splitting; the root is depth 0.
        ''' </summary>
        Private m_MaxDepth As Integer = 4
        ''' <summary>
        ''' Upper limit on how many distinct items a group of leaf children may hold and still be
        ''' folded into their parent by Optimize.
        ''' </summary>
        Private m_MinNObjs As Integer = 1

        Protected m_Root As Node(Of T)

        ''' <summary>
        ''' Direction, origin and per-axis reciprocal of the direction of the current Traversal,
        ''' stored in fields so that the recursive TraversalNode does not have to pass them along.
        ''' </summary>
        Protected m_D As Point3D
        Protected m_O As Point3D

        Protected m_InvD As Point3D

        ''' <summary>
        ''' Live cell count: set to 1 for a new root, incremented per child created, decremented per
        ''' child disposed during optimization.
        ''' </summary>
        Private m_Nodes As Integer

#End Region

        Public Sub New()
            MyBase.New()
            Initialize()
        End Sub

#Region " Init Mesh "

        Private Sub Initialize()
            Try
                ' A previous root is disposed and reinitialized before it is dropped, so Clear
                ' releases the whole old tree.
                If m_Root IsNot Nothing Then
                    m_Root.Dispose()
                    m_Root.Clear()
                    m_Root = Nothing
                End If
                m_Root = New Node(Of T)

                m_Nodes = 1

            Catch ex As Exception
                Throw New N3DException.Exception(ex)
            End Try
        End Sub
#End Region ' Init Mesh 

#Region " Clear "

        Public Overridable Sub Clear()
            Try
                Initialize()
            Catch ex As Exception
                Throw New N3DException.Exception(ex)
            End Try
        End Sub
#End Region

#Region " Dispose "

        ''' <summary>
        ''' Disposes the root subtree and then re-empties the root through Clear before the
        ''' reference is dropped.
        ''' </summary>
        Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
            If Not Me.m_Disposed Then
                If disposing Then
                    If m_Root IsNot Nothing Then
                        m_Root.Dispose()
                        m_Root.Clear()
                    End If
                End If
                m_Root = Nothing
            End If
            Me.m_Disposed = True
        End Sub
#End Region

#Region " Properties "

        ''' <summary>
        ''' Set/Get the MaxDepth of Octree.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property MaxDepth() As Integer
            Set(ByVal Value As Integer)
                m_MaxDepth = Value
            End Set
            Get
                Return m_MaxDepth
            End Get
        End Property

        ''' <summary>
        ''' Form the split node are aren't split, if the objects contained is less or equal that m_MinNObjs.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property MinFindElements() As Integer
            Set(ByVal Value As Integer)
                m_MinNObjs = Value
            End Set
            Get
                Return m_MinNObjs
            End Get
        End Property

        ''' <summary>
        ''' Root node.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property Root() As Node(Of T)
            Get
                Return m_Root
            End Get
        End Property

        ''' <summary>
        ''' Actually, the Total nodes created in the Octree.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property NodesCount() As Integer
            Get
                Return m_Nodes
            End Get
        End Property

#End Region

#Region " Management "

        ''' <summary>
        ''' Re-Set The Root node of the Octree.
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub ResetRoot(ByVal RootBound As BoundingBox)

            If m_Root IsNot Nothing Then
                m_Root.Dispose()
                m_Root.Clear()
            End If
            ' The root object is reused: after Dispose and Clear it has eight empty slots and no
            ' items, so only its box has to be set. Call this before Add, because the root box is
            ' what the first split halves.
            m_Root.Bound = RootBound

            m_Nodes = 1
        End Sub

        ''' <summary>
        ''' add Object to the Octree.
        ''' </summary>
        ''' <param name="DataItem">Object to add.Need an unique Identifier, if the Octree is an Intersection's Octree
        ''' the DataItem is the index of Face.</param>
        ''' <param name="DataBound">Bounding Box of DataItem.</param>
        ''' <remarks></remarks>
        Public Overloads Sub Add(ByVal DataItem As T, ByVal DataBound As BoundingBox)
            ' The item's squared diagonal is computed once here and then compared against every
            ' cell on the way down.
            addPrivate(m_Root, m_Root.Bound, DataItem, DataBound, BBoxDistanceSquared(DataBound), 0)
        End Sub

        ''' <summary>
        ''' Function that optimize the Octree when the object is added, since the Node amount with Amount objects less than
        ''' MinNumObjs won't be created.
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub Optimize()
            ' The same bottom-up collapse that OptimizeNode applies to each child is applied here
            ' to the root itself.
            Dim oList As List(Of T) = OptimizeNode(m_Root)

            If oList IsNot Nothing Then

                Dim iChild As Integer = 0
                Do
                    ' A list comes back only when no root child has children of its own, so each
                    ' child disposed here is a leaf and one decrement per slot keeps the cell
                    ' count right.
                    If m_Root.children(iChild) IsNot Nothing Then
                        m_Nodes -= 1
                        m_Root.children(iChild).Dispose()
                    End If
                    iChild += 1
                Loop Until iChild > 7

                ' A zero-length slot array turns the root into a leaf; addPrivate restores the
                ' eight slots if more items are added later.
                ReDim m_Root.children(-1)

                ' The root's own items are merged in without duplicates, so none are lost when the
                ' list is replaced.
                If m_Root.objects.Count > 0 Then
                    For Each element As T In m_Root.objects
                        If Not oList.Contains(element) Then
                            oList.Add(element)
                        End If
                    Next
                End If

                m_Root.objects = oList
                oList = Nothing
            End If

            ' Forces a collection so that memory from the disposed cells is reclaimed right away.
            GC.Collect()
            GC.WaitForPendingFinalizers()
        End Sub

        ''' <summary>
        ''' Returns each item stored in a visited cell once, visiting only the cells whose boxes
        ''' pass the ray test. The ray is kept in instance fields, so one tree should run one
        ''' traversal at a time.
        ''' </summary>
        Public Overridable Function Traversal(ByVal O As Point3D, ByVal D As Point3D) As List(Of T)
            m_O = O
            m_D = D

            ' Reciprocals are precomputed once per query so that the box test does not divide at
            ' every cell.
            m_InvD.X = 1.0F / m_D.X
            m_InvD.Y = 1.0F / m_D.Y
            m_InvD.Z = 1.0F / m_D.Z

            Dim foundedObjects As New List(Of T)

            ' The result list is shared by the whole recursion and filled in place.
            TraversalNode(m_Root, foundedObjects)
            Return foundedObjects
        End Function

#End Region ' Management 

#Region " Utilities "

        ''' <summary>
        ''' Squared length of the box diagonal; the subtraction order does not matter because each
        ''' term is squared. A box 1 by 2 by 2 gives 1 + 4 + 4 = 9.
        ''' </summary>
        Private Function BBoxDistanceSquared(ByVal DataBound As BoundingBox) As Single
            Dim Dx As Single = DataBound.XMin - DataBound.XMax
            Dim Dy As Single = DataBound.YMin - DataBound.YMax
            Dim Dz As Single = DataBound.ZMin - DataBound.ZMax

            Return (Dx * Dx) + (Dy * Dy) + (Dz * Dz)
        End Function

#End Region

#Region " Management Private "

        ''' <summary>
        ''' Recursive insertion. The recursion stops at the depth limit, or when the cell's diagonal
        ''' is shorter than the item's. Otherwise it recurses into every octant the item overlaps.
        ''' Example: a 10-unit cube root and an item with extents 2, 1, 1 (diag2 = 6): cells at
        ''' depths 1, 2 and 3 have diag2 of 75, 18.75 and 4.6875, so the item lands at depth 3 when
        ''' MaxDepth is 4.
        ''' </summary>
        Private Sub addPrivate(ByVal node As Node(Of T), ByVal nodeBound As BoundingBox, ByVal dataItem As T, ByVal dataBound As BoundingBox, ByVal diag2 As Single, ByVal depth As Integer)

            Dim Dx As Single = nodeBound.XMin - nodeBound.XMax
            Dim Dy As Single = nodeBound.YMin - nodeBound.YMax
            Dim Dz As Single = nodeBound.ZMin - nodeBound.ZMax
            Dim nodeDiag2 As Single = (Dx * Dx) + (Dy * Dy) + (Dz * Dz)

            ' Comparing squared values gives the same ordering as comparing diagonals and needs no
            ' square root.
            If depth = m_MaxDepth Or nodeDiag2 < diag2 Then
                node.push_back(dataItem)
                node.Depth = depth
                Exit Sub
            End If

            ' The split point is the centre of the cell on each axis, so all eight children are
            ' equal halves.
            Dim xmid As Single = (nodeBound.XMin + nodeBound.XMax) / 2
            Dim ymid As Single = (nodeBound.YMin + nodeBound.YMax) / 2
            Dim zmid As Single = (nodeBound.ZMin + nodeBound.ZMax) / 2

            Dim octants(7) As Boolean

            ' The item overlaps the lower X half when its minimum is at or below the midpoint and
            ' the upper half when its maximum is above it; a box that straddles the midpoint sets
            ' both groups.
            octants(0) = dataBound.XMin <= xmid : octants(1) = octants(0) : octants(2) = octants(0) : octants(3) = octants(0)
            octants(4) = dataBound.XMax > xmid : octants(5) = octants(4) : octants(6) = octants(4) : octants(7) = octants(4)

            ' Octants 0, 1, 4 and 5 are the lower Y half and 2, 3, 6 and 7 the upper, matching bit
            ' 2 of the index.
            octants(0) = octants(0) And dataBound.YMin <= ymid : octants(1) = octants(1) And dataBound.YMin <= ymid : octants(4) = octants(4) And dataBound.YMin <= ymid : octants(5) = octants(5) And dataBound.YMin <= ymid
            octants(2) = octants(2) And dataBound.YMax > ymid : octants(3) = octants(3) And dataBound.YMax > ymid : octants(6) = octants(6) And dataBound.YMax > ymid : octants(7) = octants(7) And dataBound.YMax > ymid

            ' Even indices are the lower Z half and odd indices the upper, matching bit 1.
            ' Example: cell 0..10, item X 4..6, Y 1..2, Z 7..8 leaves only octants 1 and 5 true.
            octants(0) = octants(0) And dataBound.ZMin <= zmid : octants(2) = octants(2) And dataBound.ZMin <= zmid : octants(4) = octants(4) And dataBound.ZMin <= zmid : octants(6) = octants(6) And dataBound.ZMin <= zmid
            octants(1) = octants(1) And dataBound.ZMax > zmid : octants(3) = octants(3) And dataBound.ZMax > zmid : octants(5) = octants(5) And dataBound.ZMax > zmid : octants(7) = octants(7) And dataBound.ZMax > zmid

            ' A collapsed cell has a zero-length array; give it its eight slots back.
            If node.children.Length = 0 Then
                ReDim node.children(7)
            End If

            ' An item overlapping several octants is inserted into each of them, which is why
            ' every traversal removes duplicates.
            For i As Integer = 0 To 7
                If octants(i) Then
                    ' if this child node doesn't exist, create a new one
                    If node.children(i) Is Nothing Then
                        ' Children are created lazily, so untouched octants stay Nothing and do
                        ' not count toward the cell count.
                        node.children(i) = New Node(Of T)
                        m_Nodes += 1
                    End If

                    Dim childBound As BoundingBox

                    ' Bit 4 picks the upper X half. For index 5 in a 0..10 cell the child box is X
                    ' 5..10, Y 0..5, Z 5..10.
                    If (i And 4) Then
                        childBound.XMin = xmid
                    Else
                        childBound.XMin = nodeBound.XMin
                    End If

                    If (i And 4) Then
                        childBound.XMax = nodeBound.XMax
                    Else
                        childBound.XMax = xmid
                    End If

                    If (i And 2) Then
                        childBound.YMin = ymid
                    Else
                        childBound.YMin = nodeBound.YMin
                    End If

                    If (i And 2) Then
                        childBound.YMax = nodeBound.YMax
                    Else
                        childBound.YMax = ymid
                    End If

                    If (i And 1) Then
                        childBound.ZMin = zmid
                    Else
                        childBound.ZMin = nodeBound.ZMin
                    End If

                    If (i And 1) Then
                        childBound.ZMax = nodeBound.ZMax
                    Else
                        childBound.ZMax = zmid
                    End If

                    ' The box is rewritten on each visit; it is always the same half of the
                    ' parent, so the value does not change.
                    node.children(i).Bound = childBound

                    ' The original item diagonal travels down unchanged; only the cell shrinks.
                    addPrivate(node.children(i), childBound, dataItem, dataBound, diag2, depth + 1)

                End If
            Next
        End Sub

        ''' <summary>
        ''' Works bottom-up: each child subtree is optimized and possibly collapsed first. Then it
        ''' returns the distinct items of this cell's children when there are between 1 and
        ''' MinFindElements of them and no child has children. The caller uses that list to turn the
        ''' examined cell into a leaf. Otherwise it returns Nothing.
        ''' </summary>
        Private Function OptimizeNode(ByVal node As Node(Of T)) As List(Of T)

            ' Recursing into each child first means deeper levels collapse before this level is
            ' judged, so a whole sparse branch can fold up in one pass.
            For Each NodeChild As Node(Of T) In node.children
                If NodeChild IsNot Nothing Then
                    Dim NewList As List(Of T) = OptimizeNode(NodeChild)
                    If NewList IsNot Nothing Then
                        ' The child's own children are leaves at this point, since a list is
                        ' returned only when they have no children, so one decrement per disposed
                        ' slot is exact.
                        Dim iChild As Integer = 0
                        Do
                            If NodeChild.children(iChild) IsNot Nothing Then
                                m_Nodes -= 1
                                NodeChild.children(iChild).Dispose()
                            End If
                            iChild += 1
                        Loop Until iChild > 7

                        ' The collapsed child keeps an empty slot array, so the leaf test and
                        ' traversal skip over it.
                        ReDim NodeChild.children(-1)
                        If NodeChild.objects.Count > 0 Then

                            For Each element As T In NodeChild.objects
                                If Not NewList.Contains(element) Then
                                    NewList.Add(element)
                                End If
                            Next
                        End If
                        ' The child now holds the merged items of its former children together
                        ' with its own.
                        NodeChild.objects = NewList
                        NewList = Nothing
                    End If
                End If
            Next

            ' Distinct items across all children of this cell; each child's own items count,
            ' including items merged into it above.
            Dim TotalList As New List(Of T)
            Dim IsExtNode As Boolean = False
            Dim Temp As List(Of T) = Nothing

            For Each NodeChild As Node(Of T) In node.children
                If Not NodeChild Is Nothing Then
                    ' A child with a zero-length array (already collapsed) counts as a leaf; any
                    ' non-empty slot below a child blocks the collapse.
                    If NodeChild.children.Length > 0 Then
                        For iC As Integer = 0 To 7
                            If NodeChild.children(iC) IsNot Nothing Then
                                IsExtNode = True
                                Exit For
                            End If
                        Next
                    End If
                    For Each element As T In NodeChild.objects
                        If Not TotalList.Contains(element) Then
                            TotalList.Add(element)
                        End If
                    Next
                End If
            Next

            ' Example with MinFindElements = 1: two leaf children both holding item 7 give a total
            ' of 1 and are folded; children holding 7 and 9 give 2 and are kept.
            If TotalList.Count > 0 And TotalList.Count <= m_MinNObjs And Not IsExtNode Then
                Temp = TotalList
            End If
            Return Temp
        End Function

#End Region

        ''' <summary>
        ''' Depth-first: a cell whose box fails the ray test is skipped together with its whole
        ''' subtree. Children are searched before the cell's own items, so deeper items come first
        ''' in the result.
        ''' </summary>
        Private Sub TraversalNode(ByVal Node As Node(Of T), ByRef colFounds As List(Of T))

            ' Found objects bounded by child node.
            If Node.Bound.RT_CheckAlignBox(m_O.X, m_O.Y, m_O.Z, m_InvD.X, m_InvD.Y, m_InvD.Z) Then

                ' For each child node 
                For Each NodeChild As Node(Of T) In Node.children
                    ' If exist child node
                    If NodeChild IsNot Nothing Then
                        ' Thraversal child node
                        TraversalNode(NodeChild, colFounds)
                    End If
                Next

                ' Add found objects in Node result collection
                For Each element As T In Node.objects
                    ' List.Contains is a linear scan, so finding duplicates here slows down as the
                    ' result list grows; the subclasses replace this with a dictionary lookup.
                    If Not colFounds.Contains(element) Then
                        colFounds.Add(element)
                    End If
                Next
            End If
        End Sub

    End Class

    ''' <summary>
    ''' Octree over integer items (face indices, according to Add's documentation), with faster
    ''' duplicate lookup during traversal.
    ''' </summary>
    Public Class OcTreeMesh
        Inherits OcTree(Of Integer)

#Region " Variables "
#End Region ' Variables 

        Public Sub New()
            MyBase.New()
            Initialize()
        End Sub

#Region " Init Mesh "

        ''' <summary>
        ''' Holds no setup of its own yet; it is kept so that Clear can follow the same pattern as
        ''' the base class.
        ''' </summary>
        Private Sub Initialize()
            Try

            Catch ex As Exception
                Throw New N3DException.Exception(ex)
            End Try
        End Sub
#End Region ' Init Mesh 

#Region " Clear "

        ''' <summary>
        ''' The base Clear replaces the root first, and then this class's own setup runs.
        ''' </summary>
        Public Overrides Sub Clear()
            Try
                MyBase.Clear()
                Initialize()
            Catch ex As Exception
                Throw New N3DException.Exception(ex)
            End Try
        End Sub

#End Region

#Region " Management "

        ''' <summary>
        ''' Same ray setup as the base class, plus a dictionary that records which integers have
        ''' already been returned.
        ''' </summary>
        Public Overrides Function Traversal(ByVal O As Point3D, ByVal D As Point3D) As List(Of Integer)
            m_O = O
            m_D = D

            m_InvD.X = 1.0F / m_D.X
            m_InvD.Y = 1.0F / m_D.Y
            m_InvD.Z = 1.0F / m_D.Z

            Dim foundedObjects As New List(Of Integer)
            ' The integer is both key and value, so looking up a duplicate takes constant time and
            ' does not scan the list.
            Dim keyList As New Dictionary(Of Integer, Integer)

            TraversalNode(m_Root, foundedObjects, keyList)
            Return foundedObjects
        End Function

#End Region ' Management 

        Private Sub TraversalNode(ByVal Node As Node(Of Integer), ByRef colFounds As List(Of Integer), ByRef colKey As Dictionary(Of Integer, Integer))

            ' Found objects bounded by child node.
            If Node.Bound.RT_CheckAlignBox(m_O.X, m_O.Y, m_O.Z, m_InvD.X, m_InvD.Y, m_InvD.Z) Then

                ' For each child node 
                For Each NodeChild As Node(Of Integer) In Node.children
                    ' If exist child node
                    If NodeChild IsNot Nothing Then
                        ' Thraversal child node
                        TraversalNode(NodeChild, colFounds, colKey)
                    End If
                Next

                ' Add found objects in Node result collection
                For Each element As Integer In Node.objects
                    ' The dictionary and the list are updated together, so the list keeps
                    ' first-seen order with no repeats.
                    If Not colKey.ContainsKey(element) Then
                        colFounds.Add(element)
                        colKey.Add(element, element)
                    End If
                Next
            End If
        End Sub


    End Class

    ''' <summary>
    ''' Octree over scene instances, with duplicates found mainly by hash code during traversal.
    ''' </summary>
    Public Class OcTreeScene
        Inherits OcTree(Of N3DInstance.BaseInstance)

#Region " Variables "
#End Region ' Variables 

        Public Sub New()
            MyBase.New()
            Initialize()
        End Sub

#Region " Init Mesh "

        Private Sub Initialize()
            Try

            Catch ex As Exception
                Throw New N3DException.Exception(ex)
            End Try
        End Sub

#End Region ' Init Mesh 

#Region " Clear "

        ''' <summary>
        ''' The base Clear resets the root before the class's own setup runs.
        ''' </summary>
        Public Overrides Sub Clear()
            Try
                MyBase.Clear()
                Initialize()
            Catch ex As Exception
                Throw New N3DException.Exception(ex)
            End Try
        End Sub

#End Region

#Region " Management "

        Public Overrides Function Traversal(ByVal O As Point3D, ByVal D As Point3D) As System.Collections.Generic.List(Of N3DInstance.BaseInstance)
            m_O = O
            m_D = D

            m_InvD.X = 1.0F / m_D.X
            m_InvD.Y = 1.0F / m_D.Y
            m_InvD.Z = 1.0F / m_D.Z

            Dim foundedObjects As New List(Of N3DInstance.BaseInstance)
            ' Keyed by each instance's GetHashCode; the value holds the first instance seen with
            ' that hash.
            Dim keyList As New Dictionary(Of Integer, N3DInstance.BaseInstance)

            TraversalNode(m_Root, foundedObjects, keyList)
            Return foundedObjects
        End Function

#End Region ' Management 

        Private Sub TraversalNode(ByVal Node As Node(Of N3DInstance.BaseInstance), ByRef colFounds As List(Of N3DInstance.BaseInstance), ByRef colKey As Dictionary(Of Integer, N3DInstance.BaseInstance))

            ' Found objects bounded by child node.
            If Node.Bound.RT_CheckAlignBox(m_O.X, m_O.Y, m_O.Z, m_InvD.X, m_InvD.Y, m_InvD.Z) Then

                ' For each child node 
                For Each NodeChild As Node(Of N3DInstance.BaseInstance) In Node.children
                    ' If exist child node
                    If NodeChild IsNot Nothing Then
                        ' Thraversal child node
                        TraversalNode(NodeChild, colFounds, colKey)
                    End If
                Next

                ' Add found objects in Node result collection
                For Each element As N3DInstance.BaseInstance In Node.objects
                    ' Duplicates are looked up by GetHashCode; instances sharing a hash are
                    ' told apart by a scan of the result list.
                    If Not colKey.ContainsKey(element.GetHashCode) Then
                        colFounds.Add(element)
                        colKey.Add(element.GetHashCode, element)
                    ElseIf Not Object.ReferenceEquals(colKey(element.GetHashCode), element) AndAlso Not colFounds.Contains(element) Then
                        colFounds.Add(element)
                    End If
                Next
            End If
        End Sub

    End Class

End Namespace
