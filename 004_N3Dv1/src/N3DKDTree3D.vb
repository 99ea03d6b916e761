''' <summary>
''' A left-balanced kd-tree of 3D points kept in one array in heap order: the root is element 1 and
''' the children of element i are 2i and 2i + 1. Balance builds it from a plain array of elements,
''' and locatePhotons gathers the elements nearest to a search position.
''' </summary>
Public Class N3DKDTree3D
    Inherits N3DDispose

    ''' <summary>
    ''' A point of the tree. index is the caller's own index of the point, and plane is the axis
    ''' (0 = X, 1 = Y, 2 = Z) on which Balance split the tree at this element.
    ''' </summary>
    Public Structure Element
        Public index As Integer
        Public position As Point3D
        Public plane As Integer
    End Structure

    ''' <summary>
    ''' The state of a search. dist2(0) holds the squared search radius, and the elements found are
    ''' returned in index(1 To found) with their squared distances in dist2(1 To found); at most max
    ''' are kept. Once more than max are met, got_heap is set and dist2(0) shrinks to the farthest
    ''' of those kept.
    ''' </summary>
    Public Structure NearestElement
        Public found As Integer
        Public max As Integer
        Public got_heap As Integer
        Public dist2() As Single
        Public index() As Element
        Public SearchPosition As Point3D
    End Structure

    ''' <summary>
    ''' Rearranges the elements into the heap order of a left-balanced tree. The array comes back
    ''' one longer, with element 0 unused.
    ''' </summary>
    Public Sub Balance(ByRef arElements() As Element)
        Dim N As Integer = arElements.Length
        Dim arOrg(N) As Element
        Dim arBal(N) As Element
        Array.Copy(arElements, 0, arOrg, 1, N)
        If N > 0 Then BalanceSegment(arBal, arOrg, 1, 1, N)
        arElements = arBal
    End Sub

    ''' <summary>
    ''' Places the median of arOrg(First To Last) at arBal(Index), splitting on the axis where the
    ''' segment spreads most, then builds both subtrees. The median is chosen so that the left
    ''' subtree is complete.
    ''' </summary>
    Private Sub BalanceSegment(ByRef arBal() As Element, ByRef arOrg() As Element, ByVal Index As Integer, ByVal First As Integer, ByVal Last As Integer)
        Dim Count As Integer = Last - First + 1
        Dim Median As Integer = 1
        Do While 4 * Median <= Count
            Median += Median
        Loop
        If 3 * Median <= Count Then
            Median = 2 * Median + First - 1
        Else
            Median = Last - Median + 1
        End If

        Dim Bound As BoundingBox = BoundingBox.Default
        For I As Integer = First To Last
            Bound.AddPoint(arOrg(I).position)
        Next
        Dim Axis As Integer = 0
        If Bound.YMax - Bound.YMin > Bound.XMax - Bound.XMin Then Axis = 1
        If Bound.ZMax - Bound.ZMin > Math.Max(Bound.XMax - Bound.XMin, Bound.YMax - Bound.YMin) Then Axis = 2

        MedianSplit(arOrg, First, Last, Median, Axis)

        arBal(Index) = arOrg(Median)
        arBal(Index).plane = Axis

        If Median > First Then
            If First < Median - 1 Then
                BalanceSegment(arBal, arOrg, 2 * Index, First, Median - 1)
            Else
                arBal(2 * Index) = arOrg(First)
            End If
        End If
        If Median < Last Then
            If Median + 1 < Last Then
                BalanceSegment(arBal, arOrg, 2 * Index + 1, Median + 1, Last)
            Else
                arBal(2 * Index + 1) = arOrg(Last)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Partial sort on one axis: afterwards no element before Median is greater, and none after it
    ''' is smaller.
    ''' </summary>
    Private Sub MedianSplit(ByRef arOrg() As Element, ByVal First As Integer, ByVal Last As Integer, ByVal Median As Integer, ByVal Axis As Integer)
        Dim Left As Integer = First
        Dim Right As Integer = Last
        Dim Temp As Element
        Do While Right > Left
            Dim Pivot As Single = Coordinate(arOrg(Right).position, Axis)
            Dim I As Integer = Left - 1
            Dim J As Integer = Right
            Do
                Do
                    I += 1
                Loop While Coordinate(arOrg(I).position, Axis) < Pivot
                Do
                    J -= 1
                Loop While J > Left AndAlso Coordinate(arOrg(J).position, Axis) > Pivot
                If I >= J Then Exit Do
                Temp = arOrg(I) : arOrg(I) = arOrg(J) : arOrg(J) = Temp
            Loop
            Temp = arOrg(I) : arOrg(I) = arOrg(Right) : arOrg(Right) = Temp
            If I >= Median Then Right = I - 1
            If I <= Median Then Left = I + 1
        Loop
    End Sub

    Private Shared Function Coordinate(ByVal P As Point3D, ByVal Axis As Integer) As Single
        Select Case Axis
            Case 0
                Return P.X
            Case 1
                Return P.Y
            Case Else
                Return P.Z
        End Select
    End Function

    ''' <summary>
    ''' Searches the subtree rooted at Index of a balanced array for the elements within the radius
    ''' of np, nearer side first; the far side is visited only when the splitting plane is within the
    ''' radius.
    ''' </summary>
    Public Sub locatePhotons(ByRef arElements() As Element, ByRef np As NearestElement, ByVal Index As Integer)
        Dim N As Integer = arElements.Length - 1
        Dim P As Element = arElements(Index)

        If 2 * Index <= N Then
            Dim Dist1 As Single = Coordinate(np.SearchPosition, P.plane) - Coordinate(P.position, P.plane)
            Dim Near As Integer = 2 * Index
            If Dist1 > 0 Then Near += 1
            Dim Far As Integer = 4 * Index + 1 - Near
            If Near <= N Then locatePhotons(arElements, np, Near)
            If Far <= N AndAlso Dist1 * Dist1 < np.dist2(0) Then locatePhotons(arElements, np, Far)
        End If

        Dim D As Point3D = P.position - np.SearchPosition
        Dim Dist2 As Single = D.X * D.X + D.Y * D.Y + D.Z * D.Z
        If Dist2 >= np.dist2(0) Then Exit Sub

        If np.found < np.max Then
            np.found += 1
            np.dist2(np.found) = Dist2
            np.index(np.found) = P
        Else
            If np.got_heap = 0 Then
                ' The kept elements become a max-heap on distance, so the farthest is at 1.
                For K As Integer = np.found \ 2 To 1 Step -1
                    SiftDown(np, K, np.dist2(K), np.index(K))
                Next
                np.got_heap = 1
            End If
            SiftDown(np, 1, Dist2, P)
            np.dist2(0) = np.dist2(1)
        End If
    End Sub

    ''' <summary>
    ''' Puts the element at slot K of the max-heap and moves it down past any farther child.
    ''' </summary>
    Private Sub SiftDown(ByRef np As NearestElement, ByVal K As Integer, ByVal Dist2 As Single, ByVal P As Element)
        Dim J As Integer = K * 2
        Do While J <= np.found
            If J < np.found AndAlso np.dist2(J) < np.dist2(J + 1) Then J += 1
            If Dist2 >= np.dist2(J) Then Exit Do
            np.dist2(K) = np.dist2(J)
            np.index(K) = np.index(J)
            K = J
            J = K * 2
        Loop
        np.dist2(K) = Dist2
        np.index(K) = P
    End Sub

End Class
