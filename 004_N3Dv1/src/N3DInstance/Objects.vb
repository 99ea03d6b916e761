Imports N3Dv1.N3DElement
Imports N3Dv1.N3DException

Namespace N3DInstance

    Public NotInheritable Class Objects : Inherits BaseInstances


#Region "Class Initialization and Termination"

        Public Sub New(ByVal v_Parent As Scene)

            MyBase.New(v_Parent)

        End Sub

#End Region

#Region "Method"

        Public Function ToArray(ByVal bOnlyVisible As Boolean) As System.Array

            ' Returns all objects, or only visible ones when bOnlyVisible is set, in collection order;
            ' with none selected, ReDim Preserve (0 To -1) yields an empty array.
            Dim arObjects(Me.m_colElement.Count - 1) As [Object]
            Dim iCount As Integer = -1

            For Each oObject As [Object] In Me.m_colElement
                If bOnlyVisible = False OrElse oObject.Visible = True Then
                    iCount += 1
                    arObjects(iCount) = oObject
                End If
            Next

            ReDim Preserve arObjects(0 To iCount)
            Return arObjects

        End Function

#End Region

#Region "Properties"

        Default Public Overloads ReadOnly Property Item(ByVal vntIndexKey As Object) As [Object]
            Get
                ' Takes a key or a 1-based index; the element must be an [Object] or the cast
                ' fails.
                Return CType(Me.m_colElement.Item(vntIndexKey), [Object])
            End Get
        End Property

        ''' <summary>
        ''' Restituisce il numero dei poligoni degli oggetti
        ''' che implementeno il metodo self. PoligonsCount
        ''' </summary>
        ''' <value>Numero totale dei poligoni degli oggetti della scena</value>
        ''' <returns>Numero totale dei poligoni degli oggetti della scena</returns>
        ''' <remarks>L'oggetto esratto viene controllato che implementi la metdologia
        ''' PoligonsCOunt individuabile nell'interfaccia IMeshAttributes. che rappresenta 
        ''' tutte quelle classi che comprendono vertici e facce (poligoni) Questa proprietà
        ''' permette di calcolare il numero di poligoni presenti nella scena</remarks>
        Public ReadOnly Property PoligonsCount() As Long
            Get

                ' Shapes not implementing IMeshAttributes add nothing. The running total is an
                ' Integer, so the sum must stay within Integer range even though the property
                ' returns Long.
                Dim lTotal As Integer = 0

                For Each oObject As [Object] In Me.m_colElement


                    Dim filter As New System.Reflection.TypeFilter(AddressOf CheckInterfaceFilter)

                    If oObject.Shape Is Nothing Then Continue For

                    ' Type.ToString gives the namespace-qualified name, so this string must match
                    ' the interface's full name exactly. Renaming or moving IMeshAttributes needs
                    ' this string changed too.
                    Dim myInterfaces As System.Type() = oObject.Shape.GetType.FindInterfaces(filter, "N3Dv1.N3DShape.IMeshAttributes")
                    If myInterfaces.Length > 0 Then

                        lTotal += CType(oObject.Shape, N3Dv1.N3DShape.IMeshAttributes).PoligonsCount

                    End If

                Next

                Return lTotal

            End Get
        End Property

        ''' <summary>
        ''' Restituisce il numero dei vertici degli oggetti
        ''' che implementeno il metodo self. VerticesCount
        ''' </summary>
        ''' <value>Numero totale dei vertici degli oggetti della scena</value>
        ''' <returns>Numero totale dei vertici degli oggetti della scena</returns>
        ''' <remarks>L'oggetto esratto viene controllato che implementi la metdologia
        ''' VerticesCount individuabile nell'interfaccia IMeshAttributes. che rappresenta 
        ''' tutte quelle classi che comprendono vertici e facce (poligoni) Questa proprietà
        ''' permette di calcolare il numero di vertici presenti nella scena</remarks>
        Public ReadOnly Property VerticesCount() As Long
            Get

                ' Same rules as PoligonsCount: only IMeshAttributes shapes count, and the Integer
                ' total is widened to Long on return.
                Dim lTotal As Integer = 0


                For Each oObject As [Object] In Me.m_colElement


                    Dim filter As New System.Reflection.TypeFilter(AddressOf CheckInterfaceFilter)

                    If oObject.Shape Is Nothing Then Continue For

                    Dim myInterfaces As System.Type() = oObject.Shape.GetType.FindInterfaces(filter, "N3Dv1.N3DShape.IMeshAttributes")
                    If myInterfaces.Length > 0 Then

                        lTotal += CType(oObject.Shape, N3Dv1.N3DShape.IMeshAttributes).VerticesCount

                    End If

                Next

                Return lTotal

            End Get
        End Property

        ''' <summary>
        ''' Discrimina l'implemetazione dei metodi con prtotipo specifico
        ''' </summary>
        ''' <param name="typeObj">Tipo dell'oggetto da valutare</param>
        ''' <param name="criteriaObj">Descrive l'interfaccia da cercare</param>
        ''' <returns>Indica se l'oggetto corrente ha implementato la suddetta interfaccia.True=Sì
        ''' False=No</returns>
        ''' <remarks>Procedura di callback utilizzata per discriminare le classi che implementano
        ''' un determinato interfaccia</remarks>
        Private Function CheckInterfaceFilter(ByVal typeObj As System.Type, ByVal criteriaObj As Object) As Boolean
            ' Matching is by exact, case-sensitive name rather than type identity, so a same-named
            ' interface from another assembly also matches.
            If typeObj.ToString() = criteriaObj.ToString() Then

                Return True

            Else
                Return False
            End If
        End Function


#End Region

    End Class

End Namespace
