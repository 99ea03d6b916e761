' Every element takes a unique, increasing hash code when it is built. BaseCollection stores
' elements in a one-based Visual Basic Collection and finds or removes them by that code.
' BaseElements adds string keys, made unique by Enumerate, and a lazily rebuilt cache for indexed
' and keyed reads. BaseElement.Load resets a shared list of link records, runs the base loader,
' then pairs each record whose link equals another's id and connects matching connection
' instances. Subclasses raise the collections' events through Rise_onAddNewItem and
' FireEvent_Remove.
Namespace N3DElement

Public MustInherit Class BaseElement
    Inherits N3DXML

    ''' <summary>
    ''' Elements are told apart by their hash codes: collections look them up by it and N3D files
    ''' link their nodes by it. Mono derives an object's default hash code from the address it has
    ''' when first asked, and the collector reuses addresses, so each element numbers itself.
    ''' </summary>
    Private Shared m_LastHashCode As Integer
    ''' <summary>
    ''' Interlocked.Increment keeps the numbering thread-safe: the first element gets 1, the next 2,
    ''' and so on, so no two elements share a code until the counter wraps past Integer.MaxValue.
    ''' </summary>
    Private ReadOnly m_HashCode As Integer = Threading.Interlocked.Increment(m_LastHashCode)

    Public Overrides Function GetHashCode() As Integer
        Return m_HashCode
    End Function

#Region " Base Class Methods "

    Public Sub New()

        Call modNow3D.Initialize()
        Call Initialize()

    End Sub

    Private Sub Initialize()

        Try

            m_Name = "Element"
            m_OldKey = m_Name
            m_strKey = m_Name

        Catch ex As System.Exception

            Throw New N3DException.Exception(ex)

        End Try

    End Sub

    Public Overridable Sub Clear()

        Try

            Call Initialize()

        Catch ex As System.Exception

            Throw New N3DException.Exception(ex)

        End Try

    End Sub

#End Region

#Region " Declares "

    <ComponentModel.DisplayName("(Name)")> _
    <ComponentModel.Category("Element")> Overridable Property Name() As String
        Get
            Return m_Name
        End Get
        Set(ByVal Value As String)
            m_Name = Value
        End Set
    End Property

    Public Event onKeyChange As onKeyChangeEventHandler

    Public Delegate Sub onKeyChangeEventHandler(ByVal source As BaseElement)

    <ComponentModel.Browsable(False)> _
    Property Key() As String
        Get
            Return m_strKey
        End Get
        Set(ByVal Value As String)
            ' The previous key is saved before the new one is stored and the event raised, so
            ' handlers see the new Key while m_OldKey holds the one it replaced.
            m_OldKey = m_strKey
            m_strKey = Value
            RaiseEvent onKeyChange(Me)
        End Set
    End Property


    <ComponentModel.Browsable(False)> Property Parent() As BaseElements
        Get
            Return m

        End Get
        Set(ByVal Value As BaseElements)
            Try

                m = Value
                ' The key is blanked by writing the field directly, so onKeyChange is not raised
                ' and m_OldKey is left as it was.
                If m Is Nothing Then
                    m_strKey = ""
                End If

            Catch ex As System.Exception

                Throw New N3Dv1.N3DException.Exception(ex)

            End Try
        End Set
    End Property

#End Region

    Public Shared Operator =(ByVal A As BaseElement, ByVal B As BaseElement) As Boolean

        ' A must not be Nothing, since Equals is called on it; B may be.
        Return A.Equals(B)

    End Operator

    Public Shared Operator <>(ByVal A As BaseElement, ByVal B As BaseElement) As Boolean

        Return Not (A.Equals(B))

    End Operator

    ''' <summary>
    ''' One record per element: its own id and the id of the element it points to; the checks below
    ''' skip either when it is empty.
    ''' </summary>
    Protected Structure LoadingLink
        Public instance As BaseElement
        Public id As String
        Public link As String

        Public Sub New(ByVal v_instance As BaseElement, ByVal v_id As String, ByVal v_link As String)
            instance = v_instance
            id = v_id
            link = v_link
        End Sub
    End Structure
    ''' <summary>
    ''' Shared by all elements, so it holds the records of one Load at a time; Load replaces it and
    ''' SetLastLoadingLinks empties it.
    ''' </summary>
    Protected Shared m_LoadingLinks As Generic.List(Of LoadingLink)


#Region " Dichiarazione Variabili "

    Protected m_Name As String
    Protected m_strKey As String
    Protected m_OldKey As String
    Protected m As BaseElements
    ''' <summary>
    ''' The element's position in an indexed collection, -1 when it has none.
    ''' </summary>
    Protected m_Index As Integer

    <ComponentModel.Browsable(False)> _
    Property Index() As Integer
        Get
            Return m_Index
        End Get
        Set(ByVal Value As Integer)
            m_Index = Value
        End Set
    End Property

#End Region

#Region "Functions"

    Public Overloads Overrides Function Load(ByVal v_Stream As System.IO.Stream, ByVal v_CreateClass As Boolean) As Object

        m_LoadingLinks = New Generic.List(Of LoadingLink)

        Dim oElement As Object = MyBase.Load(v_Stream, v_CreateClass)

        SetLastLoadingLinks()

        Return oElement

    End Function

    Private Sub SetLastLoadingLinks()
        Dim v_LoadingLink As LoadingLink

        ' Iterates a snapshot because the checks remove entries from the live list; entries
        ' already removed as another record's match fail the Contains test and are skipped.
        For Each v_LoadingLink In m_LoadingLinks.ToArray()
            If Not m_LoadingLinks.Contains(v_LoadingLink) Then Continue For
            ' Each remaining record is matched first as the linking side, its link against the
            ' others' ids, then as the target, its id against the others' links.
            If IsNothing(v_LoadingLink) = False Then CheckLoadingLinkByID(v_LoadingLink)
            If IsNothing(v_LoadingLink) = False Then
                CheckLoadingLinkByLink(v_LoadingLink)
                If IsNothing(v_LoadingLink) = True Then
                    SetLastLoadingLinks()
                    Exit Sub
                End If
            Else
                SetLastLoadingLinks()
                Exit Sub
            End If
        Next

        m_LoadingLinks.RemoveRange(0, m_LoadingLinks.Count)

    End Sub

    Protected Sub CheckLoadingLinkByID(ByRef v_LoadingLink As LoadingLink)
        Dim v_SearchingLoadingLink As LoadingLink

        If v_LoadingLink.link = "" Then Exit Sub

        For Each v_SearchingLoadingLink In m_LoadingLinks
            ' Example: records (A, id "1", link "2") and (B, id "2", link "") connect A to B and
            ' remove A's record.
            If v_LoadingLink.link = v_SearchingLoadingLink.id Then
                ConnectLoadingLinks(v_LoadingLink, v_SearchingLoadingLink)
                ' The search ends right after the removal, since a List cannot be enumerated
                ' further once changed; the record is then reset to its default, whose Nothing id
                ' equals "" in Visual Basic, so the id pass skips it.
                m_LoadingLinks.Remove(v_LoadingLink)
                v_LoadingLink = Nothing
                Exit Sub
            End If
        Next

    End Sub

    Protected Sub CheckLoadingLinkByLink(ByVal v_LoadingLink As LoadingLink)
        Dim v_SearchingLoadingLink As LoadingLink

        If v_LoadingLink.id = "" Then Exit Sub

        For Each v_SearchingLoadingLink In m_LoadingLinks
            If v_LoadingLink.id = v_SearchingLoadingLink.link Then
                ConnectLoadingLinks(v_SearchingLoadingLink, v_LoadingLink)
                m_LoadingLinks.Remove(v_SearchingLoadingLink)
                ' The search restarts after each removal, so every record linking to this id is
                ' connected and removed in turn; the target's own record stays until the list is
                ' emptied.
                CheckLoadingLinkByLink(v_LoadingLink)
                Exit Sub
            End If
        Next

    End Sub

    Protected Overridable Sub ConnectLoadingLinks(ByVal IDLoadingLink As LoadingLink, ByVal LinkLoadingLink As LoadingLink)

        ' Only two connections of exactly the same runtime type are linked; any other pairing,
        ' including a Nothing instance, is ignored.
        If Not (TypeOf IDLoadingLink.instance Is N3DNode.N3DConnection.BaseConnection) Or Not (TypeOf LinkLoadingLink.instance Is N3DNode.N3DConnection.BaseConnection) Then
            Exit Sub
        End If

        If IDLoadingLink.instance.GetType.Equals(LinkLoadingLink.instance.GetType) = False Then
            Exit Sub
        End If

        ' The linking record's instance receives the target; the target's own LinkedConnection is
        ' not set here.
        DirectCast(IDLoadingLink.instance, N3DNode.N3DConnection.BaseConnection).LinkedConnection = LinkLoadingLink.instance

    End Sub

#End Region

End Class

''' <summary>
''' A hash code in a type of its own, so the Item and Remove overloads taking it are chosen apart
''' from those taking an integer index.
''' </summary>
Public Structure HashCodeType
    Public HashCode As Integer

#Region " Base Class Methods "

    Public Sub New(ByVal v_HashCode As Integer)

        Me.HashCode = v_HashCode

    End Sub

    Public Sub New(ByVal v_Object As Object)

        Me.HashCode = v_Object.GetHashCode()

    End Sub

#End Region

#Region " Class Methods "
    Public Overrides Function GetHashCode() As Integer
        Return HashCode
    End Function

#End Region

End Structure

Public Class BaseCollection
    Inherits BaseElement
    Implements System.Collections.IEnumerable
    ' le collezioni non possano essere serializzate, non è possibile salvise con la sola
    'serializzazione

#Region " Base Class Methods "

    Public Sub New()

        Call modNow3D.Initialize()
        Call Initialize()

    End Sub

    Private Sub Initialize()

        Try

            ' The first call creates the store; later calls, from Clear, take the elements out
            ' through the overridable Remove, so a subclass's override runs for each.
            If m_colElement Is Nothing Then
                m_colElement = New Microsoft.VisualBasic.Collection
            Else
                Dim objElement As BaseElement

                For Each objElement In m_colElement
                    Call Remove(objElement)
                Next
            End If

        Catch ex As System.Exception

            Throw New N3DException.Exception(ex)

        End Try

    End Sub

    Public Overrides Sub Clear()

        Try

            Call MyBase.Clear()
            Call Initialize()

        Catch ex As System.Exception

            Throw New N3DException.Exception(ex)

        End Try

    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)

        If Not (m_Disposed) Then

            ' Elements are disposed with the collection only when disposing is True; the parent
            ' collection link is dropped either way.
            If disposing And m_colElement IsNot Nothing Then

                Dim objElement As BaseElement

                For Each objElement In m_colElement

                    objElement.Dispose()

                Next
                m_colElement = Nothing

            End If

            m = Nothing

        End If

        Call MyBase.Dispose(disposing)
        m_Disposed = True

    End Sub

#End Region

#Region " DeclaresAndEvents "

    Protected m_colElement As Microsoft.VisualBasic.Collection

    Public Event onAddNewItem(ByVal source As BaseElement)
    Public Event onRemove(ByVal source As BaseElement)

#End Region

#Region " Properties "

    ''' <summary>
    ''' Linear scan in collection order; returns the first element with that code, or Nothing.
    ''' </summary>
    Default Public Overridable ReadOnly Property Item(ByVal HashCode As HashCodeType) As BaseElement

        Get

            Dim i As Integer

            For i = 1 To m_colElement.Count

                If m_colElement(i).GetHashCode.Equals(HashCode.HashCode) Then

                    Return m_colElement(i)

                End If

            Next
            Return Nothing

        End Get

    End Property

    Public Overridable ReadOnly Property Count() As Integer

        Get

            Return m_colElement.Count

        End Get

    End Property

#End Region

#Region "Methods"

    Public Overridable Function Add(ByRef objElement As BaseElement) As BaseElement

        Try

            If objElement Is Nothing Then

                ' This is caught by the handler below and reaches the caller wrapped in an
                ' N3DException.Exception, like any other failure here.
                Throw New N3DException.AddingOjectNullException

            End If

            Call m_colElement.Add(objElement)

            RaiseEvent onAddNewItem(objElement)

            Return objElement

        Catch ex As System.Exception

            Throw New N3DException.Exception(ex)

        End Try

    End Function

    ''' <summary>
    ''' Visual Basic lets only the declaring class raise its events, so subclasses raise
    ''' onAddNewItem here and onRemove through FireEvent_Remove.
    ''' </summary>
    Protected Sub Rise_onAddNewItem(ByVal source As BaseElement)
        RaiseEvent onAddNewItem(source)
    End Sub

    Public Overridable Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator

        Return m_colElement.GetEnumerator()

    End Function

    Public Overridable Sub Remove(ByRef objElement As BaseElement)

        Dim i As Integer

        For i = 1 To m_colElement.Count

            ' Matches by hash code, not reference; only the first match is removed, and nothing
            ' happens when none matches.
            If m_colElement(i).GetHashCode.Equals(objElement.GetHashCode) Then

                m_colElement.Remove(i)

                'Disalloco la memoria
                RaiseEvent onRemove(objElement)

                Exit For

            End If

        Next

    End Sub

    Public Overridable Sub Remove(ByRef v_HashCode As HashCodeType)

        Dim i As Integer

        For i = 1 To m_colElement.Count

            If m_colElement(i).GetHashCode.Equals(v_HashCode.HashCode) Then

                Dim objElement As BaseElement = m_colElement(i)

                m_colElement.Remove(i)


                'Disalloco la memoria
                RaiseEvent onRemove(objElement)

                Exit For

            End If

        Next

    End Sub

    Public Overridable Function ToArray() As Array


        ' An upper bound of Count - 1 gives exactly Count slots, so an empty collection yields a
        ' zero-length array.
        Dim arObjects(m_colElement.Count - 1) As BaseElement
        Dim iCountObjects As Integer = -1

        For Each objElement As BaseElement In m_colElement
            iCountObjects += 1
            arObjects(iCountObjects) = objElement
        Next

        Return arObjects

    End Function


    Function Contains(ByVal Element As BaseElement) As Boolean
        For Each objElement As BaseElement In m_colElement
            ' Compares with Equals, not with the hash code that Item and Remove use.
            If objElement.Equals(Element) Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    '''Metodo che fa partire l'evento Remove della classe che implementa il metodo Remove
    ''' </summary>
    ''' <param name="objElement"></param>
    ''' <remarks></remarks>
    Friend Sub FireEvent_Remove(ByRef objElement As BaseElement)
        RaiseEvent onRemove(objElement)
    End Sub

#End Region

End Class

''' <summary>
''' Keyed collection whose parent is a Scene; indexed and keyed reads go through cached arrays that
''' are rebuilt after any change.
''' </summary>
Public Class BaseElements
    Inherits BaseCollection

#Region " Base Class Methods "
    Public Sub New()

        Call modNow3D.Initialize()
        Call Initialize()

    End Sub

    Public Shadows Event onElementKeyChange(ByVal source As BaseElement)

    Public Sub New(ByVal v_Parent As Scene)

        m_Parent = v_Parent
        Call modNow3D.Initialize()
        Call Initialize()

    End Sub

    Private Sub Initialize()

        Try

            ' The cache starts with three slots (upper bound 2); RefreshArrays grows it as
            ' elements are added.
            m_arObjects = New BaseElement((2)) {}
            m_arKeys = New String((2)) {}
            m_arILenghts = New Integer((2)) {}
            m_bRefreshArrays = True

        Catch ex As System.Exception

            Throw New N3DException.Exception(ex)

        End Try

    End Sub

    Public Overrides Sub Clear()

        Try

            MyBase.Clear()
            Call Initialize()

        Catch ex As System.Exception

            Throw New N3DException.Exception(ex)

        End Try

    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)

        If Not (m_Disposed) Then

            If disposing Then

                If Me.m_arObjects IsNot Nothing Then

                    Me.m_arObjects = Nothing

                End If

                If Me.m_arKeys IsNot Nothing Then

                    Me.m_arKeys = Nothing

                End If

                If Me.m_arILenghts IsNot Nothing Then

                    Me.m_arILenghts = Nothing

                End If

            End If

            Me.m_arObjects = Nothing
            Me.m_arKeys = Nothing
            Me.m_arILenghts = Nothing
            Me.m_Parent = Nothing

        End If

        MyBase.Dispose(disposing)
        m_Disposed = True

    End Sub
#End Region

#Region " DeclaresAndEvents "

    Protected m_Parent As Scene
    Private m_bRefreshArrays As Boolean
    ''' <summary>
    ''' Parallel zero-based caches: slot i holds the element at collection position i + 1, its key
    ''' and that key's length.
    ''' </summary>
    Private m_arObjects() As BaseElement
    Private m_arKeys() As String
    Private m_arILenghts() As Integer

#End Region

#Region " Properties "

    Public Property Parent() As Scene

        Get

            Return m_Parent

        End Get

        Set(ByVal Value As Scene)

            m_Parent = Value

        End Set

    End Property

    Default Public Overridable Overloads ReadOnly Property Item(ByVal iIndex As Integer) As BaseElement

        Get

            If m_bRefreshArrays Then RefreshSpeedUpArray()

            ' One-based like the underlying Collection; 0 or anything above Count gives Nothing
            ' instead of an error.
            If iIndex >= 1 And iIndex <= m_colElement.Count Then

                Return m_arObjects(iIndex - 1)

            Else

                Return Nothing

            End If
        End Get

    End Property

    Default Public Overridable Overloads ReadOnly Property Item(ByVal strKey As String) As BaseElement

        Get
            Dim i As Integer
            Dim iLenght As Integer

            If m_arObjects.Length > 0 Then

                If m_bRefreshArrays Then RefreshSpeedUpArray()

                iLenght = strKey.Length

                For i = 0 To m_colElement.Count - 1

                    ' The cached length is compared first to skip most string comparisons; the
                    ' match is case-sensitive, while the Collection's own key lookup used by
                    ' Contains ignores case.
                    If m_arILenghts(i) = iLenght AndAlso String.CompareOrdinal(m_arKeys(i), strKey) = 0 Then

                        Return m_arObjects(i)

                    End If

                Next i

            End If

            Return Nothing

        End Get

    End Property

#End Region

#Region " Methods "

    Public Overridable Shadows Function Add(ByRef objElement As BaseElement, Optional ByRef sKey As String = "") As BaseElement

        Try

            If objElement Is Nothing Then Throw New N3DException.AddingOjectNullException

            ' A blank key falls back to "Element", and Enumerate then appends a number if that
            ' name is taken.
            If sKey = "" Then
                sKey = "Element"
            End If

            sKey = Enumerate(sKey)

            ' Setting Key raises onKeyChange before the handler below is attached, so this first
            ' key is not forwarded as onElementKeyChange.
            objElement.Key = sKey

            ' The Collection throws on a duplicate key; the handler below wraps it.
            m_colElement.Add(objElement, sKey)

            AddHandler objElement.onKeyChange, AddressOf DelegateElementKeyChange

            Call RefreshArrays()

            Rise_onAddNewItem(objElement)

            Return objElement

        Catch ex As System.Exception

            Throw New N3DException.Exception(ex)

        End Try


    End Function

    Public Overridable Overloads Sub Remove(ByRef Key As String)

        If m_colElement.Contains(Key) Then

            Dim objElement As BaseElement = m_colElement.Item(Key)

            m_colElement.Remove(Key)

            RemoveHandler objElement.onKeyChange, AddressOf DelegateElementKeyChange

            'Disalloco la memoria
            FireEvent_Remove(objElement)


        End If

        Call RefreshArrays()

    End Sub

    Public Overridable Overloads Sub Remove(ByRef lIndex As Integer)

        ' An index outside 1 to Count makes the Collection throw here instead of being skipped.
        If m_colElement.Item(lIndex) IsNot Nothing Then

            Dim objElement As BaseElement = m_colElement.Item(lIndex)

            m_colElement.Remove(lIndex)

            RemoveHandler objElement.onKeyChange, AddressOf DelegateElementKeyChange

            'Disalloco la memoria
            FireEvent_Remove(objElement)

        End If

        Call RefreshArrays()

    End Sub


    Public Overrides Sub Remove(ByRef objElement As BaseElement)
        MyBase.Remove(objElement)
        RemoveHandler objElement.onKeyChange, AddressOf DelegateElementKeyChange
        Call RefreshArrays()
    End Sub

    Public Overloads Function Contains(ByVal Key As String) As Boolean

        Return m_colElement.Contains(Key)

    End Function

    ''' <summary>
    ''' Returns strKey trimmed, with a number appended when existing keys already start with it,
    ''' ignoring case, followed by digits.
    ''' </summary>
    Public Function Enumerate(ByVal strKey As String) As String

        Try

            strKey = Trim(strKey)

            Dim strTempKey As String = UCase(strKey)
            Dim strNewKeyName As String = strKey
            Dim strItemKey As String
            Dim iItemKey As Integer
            Dim iLenKey As Integer = strKey.Length
            Dim strDiffKeys As String
            ' One slot more than the element count, so after sorting the slot just before the
            ' matched numbers is always an unused zero for the gap test to compare with.
            Dim arKeys((m_colElement.Count)) As Integer
            Dim iMatchedItems As Integer = -1

            For Each objElement As BaseElement In Me.m_colElement

                strItemKey = UCase(objElement.Key)

                If Left(strItemKey, iLenKey) = strTempKey Then

                    iItemKey = strItemKey.Length

                    ' A key equal to the base name counts as number 0.
                    If iItemKey <= iLenKey Then

                        strDiffKeys = "0"

                    Else

                        strDiffKeys = Right(strItemKey, iItemKey - iLenKey)

                    End If

                    ' Remainders not starting with a digit, as in "Elements2" for base "Element",
                    ' are not counted; one that starts with a digit but fails to parse, like "2b",
                    ' is taken back in the handler.
                    If Char.IsDigit(strDiffKeys.Chars(0)) Then

                        Try

                            iMatchedItems += 1

                            If CDbl(strDiffKeys) > Integer.MaxValue Then

                                arKeys(iMatchedItems) = Integer.MaxValue - 1

                            Else

                                arKeys(iMatchedItems) = CInt(strDiffKeys)

                            End If

                        Catch ex As System.Exception

                            iMatchedItems -= 1

                        End Try

                    End If

                End If
            Next

            ' Unused slots stay 0 and sort ahead, so the matched numbers fill the last
            ' iMatchedItems + 1 slots.
            System.Array.Sort(arKeys)

            Dim bChecked As Boolean = False
            Dim lMaxKey As Integer
            Dim i As Integer

            ' Walks the matched numbers upward, stopping at the first gap. Example: keys "Element"
            ' and "Element3" sort to [0, 0, 3]; at i = 2, 3 > 0 + 1, so the result is "Element2",
            ' the number just below the gap's upper end.
            For i = arKeys.Length - iMatchedItems - 1 To arKeys.Length - 1
                If arKeys(i) > (arKeys(i - 1) + 1) Then
                    lMaxKey = arKeys(i) - 1
                    bChecked = True
                    Exit For
                End If
            Next

            ' Without a gap, take one past the largest: "Element", "Element1" and "Element2" sort
            ' to [0, 0, 1, 2], giving "Element3". With no matches lMaxKey stays 0 and the trimmed
            ' key is returned unchanged.
            If bChecked = False Then
                If arKeys.Length > 1 And iMatchedItems >= 0 Then
                    lMaxKey = arKeys(arKeys.Length - 1) + 1
                End If
            End If

            If lMaxKey > 0 Then
                strNewKeyName = strKey + lMaxKey.ToString
            End If

            Return strNewKeyName

        Catch ex As System.Exception

            Throw New N3DException.Exception(ex)

        End Try

    End Function

    Private Sub DelegateElementKeyChange(ByVal source As BaseElement)

        RaiseEvent onElementKeyChange(source)

    End Sub

    Protected Sub RefreshArrays()

        m_bRefreshArrays = True

        ' Grows only when the count exceeds the capacity, to an upper bound of twice the count; a
        ' fourth element against three slots gives nine.
        If m_colElement.Count > m_arObjects.Length Then
            m_arObjects = Nothing
            m_arObjects = New BaseElement((m_colElement.Count * 2)) {}

            m_arKeys = Nothing
            m_arKeys = New String((m_colElement.Count * 2)) {}

            m_arILenghts = Nothing
            m_arILenghts = New Integer((m_colElement.Count * 2)) {}

        End If

    End Sub

    Private Sub RefreshSpeedUpArray()

        m_bRefreshArrays = False

        Dim I As Integer
        For I = 1 To m_colElement.Count
            m_arObjects(I - 1) = m_colElement(I)
            m_arKeys(I - 1) = m_arObjects(I - 1).Key
            m_arILenghts(I - 1) = m_arKeys(I - 1).Length
        Next

    End Sub

#End Region

End Class

End Namespace
