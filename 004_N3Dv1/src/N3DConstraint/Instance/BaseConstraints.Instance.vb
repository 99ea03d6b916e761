' Keeps per-instance constraints that veto changes to an instance's transform values. A constraint
' learns its instance through the Instance property, whose setter calls SetInstance so the
' subclass can hook that instance's links; Constraints, owned by one parent instance, sets that
' property on every constraint passed to its Add before storing it. Blocker takes the position,
' rotation, scale and size links into WithEvents fields and, in each link's before-change event,
' puts back the old component on any axis that is blocked or would leave its limits. Limits and
' block flags are read at event time, so they can change after the constraint is attached.
Imports N3Dv1.N3DInstance

Namespace N3DConstraint.Instance

    Public MustInherit Class BaseConstraint
        Inherits N3DElement.BaseElement

#Region "Modules Variables"
        ''' <summary>
        ''' Written only through the Instance setter, so SetInstance runs each time it changes.
        ''' </summary>
        Protected m_Instance As BaseInstance
#End Region

#Region "Modules Dedicate"

#End Region

#Region "Public Methods"
        Public Overloads Property Instance() As BaseInstance
            Get
                Return m_Instance
            End Get
            Set(ByVal Value As BaseInstance)
                m_Instance = Value
                ' Runs after the field is stored because overrides read m_Instance; Blocker's
                ' reads four links from it, so it needs a non-Nothing instance.
                SetInstance()
            End Set
        End Property


#End Region

#Region "Protected Methods"
        ''' <summary>
        ''' Subclasses subscribe to the current m_Instance here; it is called on every Instance
        ''' assignment, including reassignment to a different instance.
        ''' </summary>
        Protected MustOverride Sub SetInstance()
#End Region

#Region "Class Events"

#End Region

    End Class

    Public NotInheritable Class Constraints
        Inherits N3DElement.BaseElements

#Region "Modules Variables"
        ''' <summary>
        ''' The instance these constraints belong to; Add copies it into each constraint's Instance.
        ''' </summary>
        Protected m_ParentInstance As BaseInstance
#End Region

#Region "Modules Dedicate"
#End Region

#Region "Class Constructor"
        Public Sub New(ByVal v_ParentInstance As BaseInstance)
            m_ParentInstance = v_ParentInstance
            Call modNow3D.Initialize()
            Initialize()
        End Sub
#End Region

#Region "Class Initialize"
        Private Sub Initialize()
            Try
                'Initialize
            Catch ex As Exception
                Throw New N3DException.Exception(ex)
            End Try
        End Sub
#End Region

#Region "Public Methods"
        ''' <summary>
        ''' Empties the base collection, then reruns Initialize so the list returns to its
        ''' just-constructed state.
        ''' </summary>
        Public Overloads Sub Clear()
            Try
                MyBase.Clear()
                Initialize()
            Catch ex As Exception
                Throw New N3DException.Exception(ex)
            End Try
        End Sub
#End Region

#Region "Class Dispose"
        Protected Overrides Sub Dispose(ByVal disposing As Boolean)

            ' m_Disposed makes a repeat call skip the freeing steps, although MyBase.Dispose is
            ' still called each time.
            If Not Me.m_Disposed Then
                If disposing Then
                    If Not (m_colElement Is Nothing) Then
                        'Free other state (managed objects).
                        Dim item As BaseConstraint
                        ' Each stored element is typed as BaseConstraint here, which holds for
                        ' everything added through this class's Add, and is disposed before the
                        ' collection reference is dropped.
                        For Each item In m_colElement
                            item.Dispose()
                        Next item
                        m_colElement = Nothing
                    End If
                End If
                ' The parent reference is cleared both on explicit Dispose and on the finalizer
                ' path.
                m_Parent = Nothing
            End If

            Call MyBase.Dispose(disposing)

            m_Disposed = True

        End Sub
#End Region

#Region "Public Properties"
        ''' <summary>
        ''' A missing key yields Nothing rather than an exception.
        ''' </summary>
        Default Public Shadows ReadOnly Property Item(ByVal strKey As String) As BaseConstraint
            Get
                If m_colElement.Contains(strKey) Then
                    Return CType(m_colElement(strKey), BaseConstraint)
                Else
                    Return Nothing
                End If
            End Get
        End Property


        Default Public Shadows ReadOnly Property Item(ByVal iIndex As Integer) As BaseConstraint
            Get
                ' Indices are 1-based: with three elements, 1 to 3 return a constraint and 0 or 4
                ' return Nothing.
                If iIndex >= 1 And iIndex <= m_colElement.Count Then
                    Return CType(m_colElement(iIndex), BaseConstraint)
                Else
                    Return Nothing
                End If
            End Get
        End Property


        ''' <summary>
        ''' Lookup by hash code goes straight to the base collection and returns the untyped
        ''' BaseElement.
        ''' </summary>
        Default Public Shadows ReadOnly Property Item(ByVal HashCode As N3DElement.HashCodeType) As N3DElement.BaseElement
            Get
                Return MyBase.Item(HashCode)
            End Get
        End Property

        ''' <summary>
        ''' sKey is ByRef, so a caller's empty key variable comes back as InstanceConstraint; a
        ''' second keyless Add reuses that same key, leaving duplicate handling to MyBase.Add.
        ''' </summary>
        Public Overloads Function Add(ByRef objConstraint As BaseConstraint, Optional ByRef sKey As String = "") As BaseConstraint
            Try
                If sKey = "" Then sKey = "InstanceConstraint"
                ' Setting Instance runs SetInstance first, so a Blocker already filters the
                ' parent's changes before it is stored in the list.
                objConstraint.Instance = m_ParentInstance
                Return CType(MyBase.Add(CType(objConstraint, N3DElement.BaseElement), sKey), BaseConstraint)

            Catch ex As Exception
                Throw New N3DException.Exception(ex)
            End Try
        End Function

#End Region

#Region "Class Events"
#End Region
    End Class

    ''' <summary>
    ''' Clamps or freezes, axis by axis, the values an instance's position, rotation, scale and size
    ''' links may take.
    ''' </summary>
    Public Class Blocker
        Inherits BaseConstraint

#Region "Modules Functions"
#End Region

#Region "Modules Dedicate"
#End Region

#Region "Class Constructor"
        Public Sub New()
            Call modNow3D.Initialize()
            Initialize()
        End Sub
#End Region

#Region "Class Initialize"
        ''' <summary>
        ''' Sets the name every Blocker reports; the constructor calls this last.
        ''' </summary>
        Private Sub Initialize()
            Try
                'initialize
                m_Name = "Blocker"
            Catch ex As Exception
                Throw New N3DException.Exception(ex)
            End Try
        End Sub
#End Region

#Region "Public Methods"

#Region "Position"
        ''' <summary>
        ''' Assigning this WithEvents field in SetInstance detaches the Handles method from any
        ''' earlier link and attaches it to the new one.
        ''' </summary>
        Private WithEvents m_Position As N3DNode.N3DConnection.Point3D
        ''' <summary>
        ''' Its X, Y and Z members are tested as booleans; a true axis keeps its old value
        ''' regardless of the limits.
        ''' </summary>
        Private m_PositionBlock As Flip3D = Flip3D.False
        ''' <summary>
        ''' Limits are inclusive: a component equal to a limit passes, and only a strictly greater
        ''' or smaller one is rejected.
        ''' </summary>
        Private m_PositionUpperLimit As Point3D = Point3D.MaxValue
        Private m_PositionLowerLimit As Point3D = Point3D.MinValue

        Public Property PositionBlock() As Flip3D
            Get
                Return m_PositionBlock
            End Get
            Set(ByVal Value As Flip3D)
                m_PositionBlock = Value
            End Set
        End Property

        ''' <summary>
        ''' No check ties upper to lower limits; if an axis has lower 5 and upper 2, every new value
        ''' there fails one test and is reverted.
        ''' </summary>
        Public Property PositionUpperLimit() As Point3D
            Get
                Return m_PositionUpperLimit
            End Get
            Set(ByVal Value As Point3D)
                m_PositionUpperLimit = Value
            End Set
        End Property

        Public Property PositionLowerLimit() As Point3D
            Get
                Return m_PositionLowerLimit
            End Get
            Set(ByVal Value As Point3D)
                m_PositionLowerLimit = Value
            End Set
        End Property
#End Region

#Region "Rotation"
        Private WithEvents m_Rotation As N3DNode.N3DConnection.Point3D
        Private m_RotationBlock As Flip3D = Flip3D.False
        Private m_RotationUpperLimit As Point3D = Point3D.MaxValue
        Private m_RotationLowerLimit As Point3D = Point3D.MinValue

        Public Property RotationBlock() As Flip3D
            Get
                Return m_RotationBlock
            End Get
            Set(ByVal Value As Flip3D)
                m_RotationBlock = Value
            End Set
        End Property

        Public Property RotationUpperLimit() As Point3D
            Get
                Return m_RotationUpperLimit
            End Get
            Set(ByVal Value As Point3D)
                m_RotationUpperLimit = Value
            End Set
        End Property

        Public Property RotationLowerLimit() As Point3D
            Get
                Return m_RotationLowerLimit
            End Get
            Set(ByVal Value As Point3D)
                m_RotationLowerLimit = Value
            End Set
        End Property
#End Region

#Region "Scale"
        Private WithEvents m_Scale As N3DNode.N3DConnection.Point3D
        Private m_ScaleBlock As Flip3D = Flip3D.False
        Private m_ScaleUpperLimit As Point3D = Point3D.MaxValue
        Private m_ScaleLowerLimit As Point3D = Point3D.MinValue

        Public Property ScaleBlock() As Flip3D
            Get
                Return m_ScaleBlock
            End Get
            Set(ByVal Value As Flip3D)
                m_ScaleBlock = Value
            End Set
        End Property

        Public Property ScaleUpperLimit() As Point3D
            Get
                Return m_ScaleUpperLimit
            End Get
            Set(ByVal Value As Point3D)
                m_ScaleUpperLimit = Value
            End Set
        End Property

        Public Property ScaleLowerLimit() As Point3D
            Get
                Return m_ScaleLowerLimit
            End Get
            Set(ByVal Value As Point3D)
                m_ScaleLowerLimit = Value
            End Set
        End Property

#End Region

#Region "Size"
        Private WithEvents m_Size As N3DNode.N3DConnection.Point3D
        Private m_SizeBlock As Flip3D = Flip3D.False
        Private m_SizeUpperLimit As Point3D = Point3D.MaxValue
        Private m_SizeLowerLimit As Point3D = Point3D.MinValue

        Public Property SizeBlock() As Flip3D
            Get
                Return m_SizeBlock
            End Get
            Set(ByVal Value As Flip3D)
                m_SizeBlock = Value
            End Set
        End Property

        Public Property SizeUpperLimit() As Point3D
            Get
                Return m_SizeUpperLimit
            End Get
            Set(ByVal Value As Point3D)
                m_SizeUpperLimit = Value
            End Set
        End Property

        Public Property SizeLowerLimit() As Point3D
            Get
                Return m_SizeLowerLimit
            End Get
            Set(ByVal Value As Point3D)
                m_SizeLowerLimit = Value
            End Set
        End Property
#End Region

#End Region

#Region "Protected Function"
        ''' <summary>
        ''' Each assignment rebinds a WithEvents field, so from here on the handlers below see this
        ''' instance's changes.
        ''' </summary>
        Protected Overrides Sub SetInstance()
            m_Position = m_Instance.PositionLink
            m_Rotation = m_Instance.RotationLink
            m_Scale = m_Instance.ScaleLink
            m_Size = m_Instance.SizeLink
        End Sub
#End Region

#Region "Class Events"

        ''' <summary>
        ''' NewValue is ByRef, so editing it changes what the link stores; each axis is judged
        ''' alone. With upper X 10, old (4,1,0) and new (12,5,0), only X reverts, giving (4,5,0).
        ''' </summary>
        Private Sub m_Position_onBeforeValueChange(ByVal Source As Object, ByVal OldValue As Point3D, ByRef NewValue As Point3D) Handles m_Position.onBeforeValueChange
            ' Or evaluates all three tests; any one of them true is enough to restore the old
            ' component.
            If m_PositionBlock.X Or NewValue.X > m_PositionUpperLimit.X Or NewValue.X < m_PositionLowerLimit.X Then
                NewValue.X = OldValue.X
            End If
            If m_PositionBlock.Y Or NewValue.Y > m_PositionUpperLimit.Y Or NewValue.Y < m_PositionLowerLimit.Y Then
                NewValue.Y = OldValue.Y
            End If
            If m_PositionBlock.Z Or NewValue.Z > m_PositionUpperLimit.Z Or NewValue.Z < m_PositionLowerLimit.Z Then
                NewValue.Z = OldValue.Z
            End If
        End Sub

        ''' <summary>
        ''' Same per-axis rule as for position, applied to the rotation link with the rotation flags
        ''' and limits.
        ''' </summary>
        Private Sub m_Rotation_onBeforeValueChange(ByVal Source As Object, ByVal OldValue As Point3D, ByRef NewValue As Point3D) Handles m_Rotation.onBeforeValueChange
            If m_RotationBlock.X Or NewValue.X > m_RotationUpperLimit.X Or NewValue.X < m_RotationLowerLimit.X Then
                NewValue.X = OldValue.X
            End If
            If m_RotationBlock.Y Or NewValue.Y > m_RotationUpperLimit.Y Or NewValue.Y < m_RotationLowerLimit.Y Then
                NewValue.Y = OldValue.Y
            End If
            If m_RotationBlock.Z Or NewValue.Z > m_RotationUpperLimit.Z Or NewValue.Z < m_RotationLowerLimit.Z Then
                NewValue.Z = OldValue.Z
            End If
        End Sub

        ''' <summary>
        ''' Same per-axis rule, using the scale flags and limits.
        ''' </summary>
        Private Sub m_Scale_onBeforeValueChange(ByVal Source As Object, ByVal OldValue As Point3D, ByRef NewValue As Point3D) Handles m_Scale.onBeforeValueChange
            If m_ScaleBlock.X Or NewValue.X > m_ScaleUpperLimit.X Or NewValue.X < m_ScaleLowerLimit.X Then
                NewValue.X = OldValue.X
            End If
            If m_ScaleBlock.Y Or NewValue.Y > m_ScaleUpperLimit.Y Or NewValue.Y < m_ScaleLowerLimit.Y Then
                NewValue.Y = OldValue.Y
            End If
            If m_ScaleBlock.Z Or NewValue.Z > m_ScaleUpperLimit.Z Or NewValue.Z < m_ScaleLowerLimit.Z Then
                NewValue.Z = OldValue.Z
            End If
        End Sub

        ''' <summary>
        ''' Same per-axis rule, using the size flags and limits; blocking all three axes freezes the
        ''' size entirely.
        ''' </summary>
        Private Sub m_Size_onBeforeValueChange(ByVal Source As Object, ByVal OldValue As Point3D, ByRef NewValue As Point3D) Handles m_Size.onBeforeValueChange
            If m_SizeBlock.X Or NewValue.X > m_SizeUpperLimit.X Or NewValue.X < m_SizeLowerLimit.X Then
                NewValue.X = OldValue.X
            End If
            If m_SizeBlock.Y Or NewValue.Y > m_SizeUpperLimit.Y Or NewValue.Y < m_SizeLowerLimit.Y Then
                NewValue.Y = OldValue.Y
            End If
            If m_SizeBlock.Z Or NewValue.Z > m_SizeUpperLimit.Z Or NewValue.Z < m_SizeLowerLimit.Z Then
                NewValue.Z = OldValue.Z
            End If
        End Sub

#End Region

    End Class

End Namespace
