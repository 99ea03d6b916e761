Imports System.Math

''' <summary>
''' Define the base class for a Ray based in a .
''' </summary>
Public NotInheritable Class Ray

#Region " Variables "

    Public Enum RayType
        Screen = 2
        Reflect = 1
        Refraction = 0
    End Enum

    ''' <summary>
    ''' Built through the constructor, so it adds one screen ray to the statistics until
    ''' ResetStatistics runs.
    ''' </summary>
    Public Shared Zero As New Ray(Point3D.Zero, Point3D.Zero, RayType.Screen)

    Public ReadOnly O As Point3D
    Public ReadOnly D As Point3D
    Public ReadOnly InvD As Point3D
    ' If ray was reflect or refract.
    Public ReadOnly Type As RayType
    Public Length As Single
    ' If true ray was reflect. 
    Public Tir As Boolean
    Public Index As Integer
    Public Inside As Boolean
    Public Previous As Ray

    Public P As Point3D
    Public N As Point3D

#Region " IOR managed "
    ''' <summary>
    ''' Handed by reference to each derived ray, so a ray and its parent share one array.
    ''' </summary>
    Public arIors() As Single
    Public IorCount As Integer
#End Region
#End Region ' Variables 

#Region " Render Properties "

    ''' <summary>
    ''' Return the total count of rays traced from the last reset
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared ReadOnly Property TotalCount() As Integer
        Get
            Return m_TotalCount
        End Get
    End Property
    Private Shared m_TotalCount As Integer

    ''' <summary>
    ''' Return the total count of screen rays traced from the last reset
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared ReadOnly Property ScreenCount() As Integer
        Get
            Return m_ScreenCount
        End Get
    End Property
    Private Shared m_ScreenCount As Integer

    ''' <summary>
    ''' Return the total count of reflected rays traced from the last reset
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared ReadOnly Property ReflectCount() As Integer
        Get
            Return m_ReflectCount
        End Get
    End Property
    Private Shared m_ReflectCount As Integer

    ''' <summary>
    ''' Return the total count of refracted rays traced from the last reset
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared ReadOnly Property RefractionCount() As Integer
        Get
            Return m_RefractionCount
        End Get
    End Property
    Private Shared m_RefractionCount As Integer

    ''' <summary>
    ''' Reset any statistical data gathered so far
    ''' </summary>
    ''' <remarks></remarks>
    Friend Shared Sub ResetStatistics()
        m_TotalCount = 0
        m_ScreenCount = 0
        m_ReflectCount = 0
        m_RefractionCount = 0
    End Sub

    ''' <summary>
    ''' Called from the constructor, so each new Ray counts once in the total and once under its
    ''' type.
    ''' </summary>
    Private Sub AddRay(ByVal type As RayType)
        m_TotalCount += 1
        Select Case type
            Case RayType.Screen : m_ScreenCount += 1
            Case RayType.Reflect : m_ReflectCount += 1
            Case RayType.Refraction : m_RefractionCount += 1
        End Select
    End Sub

#End Region ' Render Properties

    ''' <summary>
    '''  Constructor of Raycasting...
    ''' </summary>
    ''' <param name="Origin">Origin of ray...</param>
    ''' <param name="Direction">Direction of ray...</param>
    ''' <remarks></remarks>

    Public Sub New(ByVal Origin As Point3D, ByVal Direction As Point3D, ByVal v_Type As RayType)
        AddRay(v_Type)
        O = Origin
        D = Direction

        ' A zero component stores zero instead of an infinite inverse.
        If D.X = 0 Then
            InvD.X = 0.0F
        Else
            InvD.X = 1.0F / D.X
        End If

        If D.Y = 0 Then
            InvD.Y = 0.0F
        Else
            InvD.Y = 1.0F / D.Y
        End If

        If D.Z = 0 Then
            InvD.Z = 0.0F
        Else
            InvD.Z = 1.0F / D.Z
        End If

        Type = v_Type

    End Sub

#Region " Ray Reflection generation "
    ''' <summary>
    ''' Calculate the reflected ray given the normal and the incident ray direction of the session.
    ''' </summary>
    ''' <param name="r_RenderSession">The session holding the incident ray, the normal and the hit point.</param>
    ''' <returns>A new Ray object representing the reflected beam. Its direction is unitary</returns>
    ''' <remarks></remarks>
    Public Overloads Shared Function Reflection(ByRef r_RenderSession As RenderSession) As Ray

#Region "Variables"
        Dim Tmp As Single
        Dim Len As Single
        Dim Inc As Point3D
        Dim N As Point3D
        Dim ReflDir As Point3D
        Dim ReflRay As Ray
        Dim NewPoint As Point3D
#End Region

        ' Uses the travel direction D, normalized. A zero-length direction is left unscaled
        ' instead of divided by zero.
        Inc.X = r_RenderSession.Ray.D.X
        Inc.Y = r_RenderSession.Ray.D.Y
        Inc.Z = r_RenderSession.Ray.D.Z

        Len = CSng(Math.Sqrt(Inc.X * Inc.X + Inc.Y * Inc.Y + Inc.Z * Inc.Z))

        If (Len <> 0) Then

            Len = 1 / Len
            Inc.X *= Len
            Inc.Y *= Len
            Inc.Z *= Len
        End If


        N = r_RenderSession.N

        ' R = I - 2(I·N)N, a mirror reflection only when N is unit length. Example: I =
        ' (0,0,-1) and N = (0,0,1) give Tmp = 2 and R = (0,0,1).
        Tmp = -(Inc.X * N.X + Inc.Y * N.Y + Inc.Z * N.Z) * 2

        ReflDir.X = Inc.X + N.X * Tmp
        ReflDir.Y = Inc.Y + N.Y * Tmp
        ReflDir.Z = Inc.Z + N.Z * Tmp

        ReflDir.Normalize()

        ' The new origin is P moved one unit along the unit direction, so the segment from P
        ' to that point is not part of the new ray.
        NewPoint = r_RenderSession.P

        NewPoint += ReflDir

        ReflRay = New Ray(NewPoint, ReflDir, RayType.Reflect)

        ' Links back to the incoming ray and carries over its IOR count and array.
        ReflRay.Previous = r_RenderSession.Ray
        ReflRay.IorCount = r_RenderSession.Ray.IorCount
        ReflRay.arIors = r_RenderSession.Ray.arIors

        Return ReflRay
    End Function

    Public Overloads Shared Function GetRayByNewDirection(ByRef r_RenderSession As RenderSession, _
                                                          ByVal NewDirection As Point3D, _
                                                          ByVal v_RayType As RayType) As Ray
        Dim NewPoint As Point3D
        Dim NewBounceRay As Ray

        NewDirection.Normalize()

        ' Same one-unit offset and inherited IOR data as Reflection.
        NewPoint = r_RenderSession.P

        NewPoint += NewDirection

        NewBounceRay = New Ray(NewPoint, NewDirection, v_RayType)

        NewBounceRay.Previous = r_RenderSession.Ray
        NewBounceRay.IorCount = r_RenderSession.Ray.IorCount
        NewBounceRay.arIors = r_RenderSession.Ray.arIors

        Return NewBounceRay
    End Function

#End Region ' Ray Reflection generation

#Region " Ray Refraction generation "

    Public Overloads Shared Function Refraction(ByRef r_RenderSession As RenderSession, ByVal bInside As Boolean, ByVal IorIn As Single, ByVal IorOut As Single) As Ray
#Region "Variables"

        Dim Tmp As Single
        Dim Len As Single
        Dim Inc As Point3D
        Dim RefrDir As Point3D
        Dim N As Point3D
        Dim NewPoint As Point3D
#End Region
        ' Unlike Reflection, the incident vector points from P back to the ray origin, and it
        ' is flipped when bInside.
        Inc.X = r_RenderSession.Ray.O.X - r_RenderSession.P.X
        Inc.Y = r_RenderSession.Ray.O.Y - r_RenderSession.P.Y
        Inc.Z = r_RenderSession.Ray.O.Z - r_RenderSession.P.Z

        Len = CSng(Math.Sqrt(Inc.X * Inc.X + Inc.Y * Inc.Y + Inc.Z * Inc.Z))

        If (Len <> 0) Then
            Len = 1 / Len
            Inc.X *= Len
            Inc.Y *= Len
            Inc.Z *= Len
        End If

        If bInside Then
            Inc.X = -Inc.X
            Inc.Y = -Inc.Y
            Inc.Z = -Inc.Z
        End If

        N = r_RenderSession.N
        Dim Index As Single = IorIn / IorOut
        Tmp = -(Inc.X * N.X + Inc.Y * N.Y + Inc.Z * N.Z)

        ' Squared cosine of the transmitted angle. Example: ratio 1/1.5 and Tmp 0.5 give 1 -
        ' 0.444 × 0.75 = 0.667, square root 0.816. Ratio 1.5 gives -0.6875.
        Len = 1.0F - Index * Index * (1.0F - Tmp * Tmp)

        If Len > 0 Then
            Len = CSng(Math.Sqrt(Len))
        Else
            Dim TirRay As Ray
            TirRay = Reflection(r_RenderSession)
            TirRay.Tir = True
            Return TirRay
        End If

        Len = Index * Tmp - Len

        RefrDir.X = Len * N.X + Inc.X * Index
        RefrDir.Y = Len * N.Y + Inc.Y * Index
        RefrDir.Z = Len * N.Z + Inc.Z * Index

        ' Entering from outside, the result is inverted; inside, Inc was already flipped.
        If Not bInside Then
            RefrDir.Invert()
        End If

        RefrDir.Normalize()

        NewPoint = r_RenderSession.P

        NewPoint += RefrDir

        Dim NewRay As Ray

        NewRay = New Ray(NewPoint, RefrDir, RayType.Refraction)

        NewRay.Previous = r_RenderSession.Ray
        NewRay.IorCount = r_RenderSession.Ray.IorCount
        NewRay.arIors = r_RenderSession.Ray.arIors

        ' Only the total internal reflection branch returns Tir true.
        NewRay.Tir = False

        Return NewRay
    End Function

#End Region

End Class
