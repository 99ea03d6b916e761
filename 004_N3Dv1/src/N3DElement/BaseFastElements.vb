' Keeps an element collection searchable by key or by one-based position through three arrays that
' mirror the inherited Collection in its order: the elements, their keys and the key lengths.
' Initialize, Add and both Remove overloads end with RefreshArrays, which rebuilds the arrays
' whole after each change, so the Item properties read only the arrays. Removing an element
' disposes it and lowers the Index of the elements after it. Clear runs the base Clear and then
' Initialize, which removes whatever is left one element at a time.
Imports N3Dv1.N3DNode

Namespace N3DElement
    Public MustInherit Class BaseFastElements : Inherits BaseElements

        Private m_arObjects() As BaseElement  'Elemetns Array
        Private m_arKeys() As String 'Keys Array
        Private m_arILenghts() As Integer 'Lenght keys for speed access

#Region " Class Initialization and Termination "


        Public Sub New()

            modNow3D.Initialize()
            Initialize()

        End Sub

        Private Sub Initialize()

            Try

                If Me.m_colElement Is Nothing Then
                    Me.m_colElement = New Collection
                    ' Building the arrays even for an empty collection leaves them as zero-length
                    ' arrays rather than Nothing, which the Item properties rely on when they read
                    ' Length.
                    Me.RefreshArrays()
                    Exit Sub
                End If

                ' Removing position 1 over and over goes through Remove, so each element is
                ' disposed and the arrays are rebuilt as the collection shrinks to empty.
                While Me.m_colElement.Count > 0
                    Me.Remove(1)
                End While
                Me.RefreshArrays()

            Catch ex As Exception

                Throw New N3DException.Exception(ex)

            End Try

        End Sub

        Public Overloads Sub Clear()

            Try

                MyBase.Clear()
                Initialize()

            Catch ex As Exception

                Throw New N3DException.Exception(ex)

            End Try

        End Sub

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)

            If m_Disposed = False Then

                If disposing Then

                    If Not (m_colElement Is Nothing) Then

                        For Each oElement As BaseElement In m_colElement
                            oElement.Dispose()
                        Next
                        m_colElement = Nothing

                    End If

                End If

                m_Parent = Nothing

            End If

            MyBase.Dispose(disposing)
            m_Disposed = True

        End Sub

#End Region

#Region "Properties "

        ''' <summary>
        ''' Scans the arrays in collection order and returns the first element whose key matches
        ''' strKey exactly; the comparison is ordinal, so it is case-sensitive. The cached length is
        ''' compared first, so most keys that don't match are skipped without a string comparison: a
        ''' lookup of "Camera" (length 6) compares strings only against keys of length 6. Returns
        ''' Nothing when no key matches or the collection is empty.
        ''' </summary>
        Default Public ReadOnly Property Item(ByVal strKey As String) As BaseElement
            Get

                If m_arObjects.Length > 0 Then

                    Dim IMax As Integer = m_arObjects.Length - 1
                    Dim ILen As Integer = strKey.Length

                    For iCount As Integer = 0 To IMax

                        If Me.m_arILenghts(iCount) = ILen Then
                            If String.CompareOrdinal(Me.m_arKeys(iCount), strKey) = 0 Then

                                Return Me.m_arObjects(iCount)

                            End If
                        End If

                    Next

                End If

                Return Nothing

            End Get
        End Property

        ''' <summary>
        ''' Positions are one-based like the Collection, so 1 maps to array slot 0; anything below 1
        ''' or above the count returns Nothing instead of raising an error.
        ''' </summary>
        Default Public ReadOnly Property Item(ByVal iIndex As Integer) As BaseElement
            Get

                If iIndex >= 1 And iIndex <= Me.m_arObjects.Length Then
                    Return Me.m_arObjects(iIndex - 1)
                Else
                    Return Nothing
                End If

            End Get
        End Property

#End Region

#Region " Method "

        Public Shadows Function Add(ByRef objElement As BaseElement, Optional ByRef sKey As String = "") As BaseElement

            Try

                ' sKey is ByRef, so a caller that passes an empty variable gets it back set to
                ' "Element".
                If sKey = "" Then

                    sKey = "Element"

                End If

                MyBase.Add(objElement, sKey)

                Me.RefreshArrays()

                Return (objElement)

            Catch ex As Exception

                Throw New N3DException.Exception(ex)

            End Try

        End Function

#Region "Remove"

        Public Overloads Sub Remove(ByRef Key As String)

            Dim lIndexRemovedElement As Integer


            If Me.m_colElement.Contains((Key)) Then

                Dim itemRemovedElement As BaseElement = CType(Me.m_colElement.Item(Key), BaseElement)

                lIndexRemovedElement = itemRemovedElement.Index


                itemRemovedElement.Dispose()

                Me.m_colElement.Remove(Key)

                ' Each element after the removed one has its Index lowered by one, closing the gap
                ' the removed element left.
                For Each item As BaseElement In Me.m_colElement
                    If item.Index > lIndexRemovedElement Then
                        item.Index = item.Index - 1
                    End If
                Next

            End If

            Me.RefreshArrays()

        End Sub

        Public Overloads Sub Remove(ByRef lIndex As Integer)

            If Not Me.m_colElement.Item((lIndex)) Is Nothing Then

                Dim itemRemovedElement As BaseElement = CType(Me.m_colElement.Item(lIndex), BaseElement)

                itemRemovedElement.Dispose()

                Me.m_colElement.Remove((lIndex))


                For Each item As BaseElement In Me.m_colElement
                    If item.Index > lIndex Then
                        item.Index = item.Index - 1
                    End If
                Next

            End If

            Me.RefreshArrays()

        End Sub

        Private Sub RefreshArrays()


            Me.m_arObjects = Nothing
            ' With an empty collection this is ReDim (0 To -1), a zero-length array; the
            ' Collection is one-based, hence the ic - 1 offsets in the loop below.
            ReDim m_arObjects(0 To m_colElement.Count - 1)

            Me.m_arKeys = Nothing
            ReDim m_arKeys(0 To m_colElement.Count - 1)

            Me.m_arILenghts = Nothing
            ReDim m_arILenghts(0 To m_colElement.Count - 1)

            For ic As Integer = 1 To Me.m_colElement.Count

                Me.m_arObjects(ic - 1) = CType(m_colElement.Item(ic), BaseElement)
                Me.m_arKeys(ic - 1) = Me.m_arObjects(ic - 1).Key
                Me.m_arILenghts(ic - 1) = Me.m_arKeys(ic - 1).Length

            Next


        End Sub
#End Region

#End Region

    End Class
End Namespace
