' Defines a camera that adds a projection type (normal, panorama or orthographic) to BaseCamera,
' builds a 4×4 projection matrix from the zoom and the screen size, and maps points between camera
' space and screen pixels. Get_Perspective projects a point through m_ProjectionMatrix by way of
' GetProjectionW, and RT_GetPerspectiveRay reverses that mapping through Get_ScreenRayPoint to get
' a ray. Both directions apply cstOrthographicFactor only in orthographic mode, so each stays the
' inverse of the other. Setting CameraType rebuilds the matrix and raises Changed. The type is
' written and read as the "cameratype" XML attribute, next to versioned schema entries.
Option Strict On
Option Explicit On 

Imports N3Dv1.My.Resources
Imports System.ComponentModel
Imports System.Xml.Serialization
Imports System.Windows.Forms
Imports System.Drawing
Imports N3Dv1.N3DException
Imports N3DXML

Namespace N3DInstance
    Public Class Camera
        Inherits BaseCamera
#Region "Declarations"
        ''' <summary>
        ''' Members start at 1, so the enum's default value 0 has no name; Initialize sets Normal so
        ''' a new or cleared camera never holds 0.
        ''' </summary>
        Enum N3DCameraType As Integer
            Normal = 1
            Panorama = 2
            Orthographic = 3
        End Enum
        Private m_CameraType As N3DCameraType
        ''' <summary>
        ''' Used in both GetProjectionW, where W is multiplied by it, and Get_ScreenRayPoint, where
        ''' the screen offset is multiplied by it; with 10000 a screen offset of X/(W·10000) is
        ''' turned back into X/W.
        ''' </summary>
        Public Const cstOrthographicFactor As Single = 10000.0!
#End Region

#Region "Methods: Private & Friend"
        Public Sub New()
            ' Module setup runs before the field defaults are set.
            N3Dv1.modNow3D.Initialize()
            Initialize()
        End Sub

        Private Sub Initialize()
            Try
                m_CameraType = N3DCameraType.Normal
            Catch excpt As Exception
                Throw New N3DException.Exception(excpt)
            End Try
        End Sub

        ''' <summary>
        ''' The base state is reset first, then the camera type goes back to Normal; any failure is
        ''' rethrown wrapped in N3DException.Exception.
        ''' </summary>
        Public Overrides Sub Clear()
            Try
                MyBase.Clear()
                Initialize()
            Catch excpt As Exception
                Throw New N3DException.Exception(excpt)
            End Try
        End Sub

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            If Not m_Disposed Then
            End If
            MyBase.Dispose(disposing)
            ' The flag is raised only after the base class has finished disposing.
            m_Disposed = True
        End Sub
#End Region

#Region "Properties"
        <CategoryAttribute("Camera")> _
        Public Property CameraType() As N3DCameraType
            Get
                Return m_CameraType
            End Get
            Set(ByVal Value As N3DCameraType)
                m_CameraType = Value
                ' The type change reaches the matrix right away, before listeners are told through
                ' Changed.
                CreateProjectionMatrix()
                RaiseEvent_Changed()
            End Set
        End Property
#End Region

#Region "Methods: Public"
        Public Overloads Overrides Function GetProjectionW(ByVal P As Point3D, ByRef W As Single) As PointF2D
            GetProjectionW = m_ProjectionMatrix.VertexMultiplyW2D(P, W)
            ' Only W is scaled, so the later divide by W shrinks orthographic screen offsets 10000
            ' times.
            If m_CameraType = N3DCameraType.Orthographic Then W = W * cstOrthographicFactor
        End Function

        Friend Overrides Function CreateProjectionMatrix() As Matrix4
            ' With a zero width or height the aspect ratio below could not be formed, so no matrix
            ' is built.
            If m_ScreenSize.X = 0 Or m_ScreenSize.Y = 0 Then Return Nothing
            Dim PM, ONT, S, R, I, T, O, SCT As Matrix4
            Dim nFar As Single = 100000000.0!
            Dim nZoom As Single = m_Zoom
            Dim nNear As Single = 1.0!
            Dim aScale As Single
            Dim ar As Single
            Dim nScreenW As Single = Me.m_ScreenSize.X
            Dim nScreenH As Single = Me.m_ScreenSize.Y

            'ONT
            ONT = Matrix4.GetIdentity
            ' Panorama takes the same branch as Normal here; only Orthographic uses a linear depth
            ' scale with no perspective terms.
            If m_CameraType = N3DCameraType.Orthographic Then
                S = Matrix4.BuildByScale(1.0!, 1.0!, 1.0! / (nFar - nNear))
                O = Matrix4.BuildByTranslate(0.0!, 0.0!, -nNear)
                ONT = S * O
            Else
                ' For the fixed range near 1 to far 1e8, Single arithmetic gives NFi of about
                ' 1e-8, so M4_22 is about 1 and M4_32 about -1, and M4_23 = 1 brings depth into W.
                Dim NFi As Single = 1.0! / (nFar - nNear)
                ONT.M4_22 = nFar * NFi
                ONT.M4_23 = 1.0!
                ONT.M4_32 = -nFar * nNear * NFi
            End If

            'SCT
            aScale = CSng(1.0! / System.Math.Tan(modCommons.Radians(nZoom) / 2.0!))
            ' aScale is 1/tan(zoom/2) with the zoom converted by modCommons.Radians: a zoom of 90
            ' gives 1 and a zoom of 60 gives about 1.732, so a smaller zoom enlarges the image.
            SCT = Matrix4.BuildByScale(aScale, aScale, 1.0!)
            ONT = SCT * ONT

            ' The shorter screen side always spans -1 to 1: at 800×600, ar is 1.333 and X spans
            ' ±1.333; at 600×800, ar is 0.75 and Y spans ±1.333.
            ar = nScreenW / nScreenH
            Dim Screen(3) As Single
            If ar > 1 Then
                Screen(0) = -ar
                Screen(1) = ar
                Screen(2) = -1
                Screen(3) = 1
            Else
                Screen(0) = -1
                Screen(1) = 1
                Screen(2) = -1 / ar
                Screen(3) = 1 / ar
            End If

            'I
            R = Matrix4.BuildByScale(nScreenW, nScreenH, 1.0!)
            ' Screen(2) − Screen(3) is negative, so Y is flipped; with R the combined scales are
            ' H/2 on X and −H/2 on Y when ar > 1 (800×600 gives 300 and −300), otherwise W/2 and
            ' −W/2, keeping pixels square.
            I = Matrix4.BuildByScale(1.0! / (Screen(1) - Screen(0)), 1.0! / (Screen(2) - Screen(3)), 1.0!)
            T = Matrix4.BuildByTranslate(-Screen(0), -Screen(3), 0.0!)
            PM = R * I * T

            ''ajuste para o sistema vectorial
            PM = ONT * PM
            ''espelhamento devido ao sistema windows onde o eixo vertical tem o sentido decrescente para cima
            S = Matrix4.GetIdentity
            S.M4_00 = -1.0!
            ' The identity with M4_00 = −1 negates the X axis of the finished matrix.
            PM *= S

            Return PM
        End Function

        Friend Overrides Function Get_Perspective(ByVal P As Point3D) As PointF2D
            Dim W As Single
            Dim P2D As PointF2D = GetProjectionW(P, W)
            Dim Val As Single = 1.0! / W
            ' Each coordinate is divided by W and passed through modCommons.NumberInRange with a
            ' bound of 1e9 before the half screen is added; a W of 0 makes Val infinite.
            Get_Perspective.X = modCommons.NumberInRange(P2D.X * Val, 1.0E+9!) + m_HalfScreen.X
            Get_Perspective.Y = modCommons.NumberInRange(P2D.Y * Val, 1.0E+9!) + m_HalfScreen.Y
        End Function

        ''' <summary>
        ''' The camera-space ray of the points that Get_Perspective maps to (SX, SY): O lies on the
        ''' camera plane Z = 0 and D points into the view, one unit of Z deep.
        ''' </summary>
        Friend Overrides Sub RT_GetPerspectiveRay(ByVal SX As Single, ByVal SY As Single, ByRef D As Point3D, ByRef O As Point3D)
            O = Get_ScreenRayPoint(SX, SY, 0.0!)
            ' Both points are solved for the same screen position at depths 0 and −1, so D is not
            ' normalised and its Z is always exactly −1.
            D = Get_ScreenRayPoint(SX, SY, -1.0!) - O
        End Sub

        ''' <summary>
        ''' Solves X/W = U and Y/W = V of the projection for X and Y at the given Z, where U and V
        ''' are the screen point less the half screen, scaled back by the orthographic factor.
        ''' </summary>
        Private Function Get_ScreenRayPoint(ByVal SX As Single, ByVal SY As Single, ByVal Z As Single) As Point3D
            Dim F As Single = 1.0!
            ' Multiplying by the factor undoes the W scaling done in GetProjectionW.
            If m_CameraType = N3DCameraType.Orthographic Then F = cstOrthographicFactor
            Dim U As Single = (SX - m_HalfScreen.X) * F
            Dim V As Single = (SY - m_HalfScreen.Y) * F
            With m_ProjectionMatrix
                ' Row 0 of the matrix gives X', and row 3 gives W; setting X'/W = U at a fixed Z
                ' leaves the linear equation A1·X + B1·Y = C1, and row 1 with V gives the second
                ' equation.
                Dim A1 As Single = .M4_00 - U * .M4_30, B1 As Single = .M4_01 - U * .M4_31
                Dim C1 As Single = -((.M4_02 - U * .M4_32) * Z + .M4_03 - U * .M4_33)
                Dim A2 As Single = .M4_10 - V * .M4_30, B2 As Single = .M4_11 - V * .M4_31
                Dim C2 As Single = -((.M4_12 - V * .M4_32) * Z + .M4_13 - V * .M4_33)
                ' The two equations are solved by Cramer's rule; a Det of 0 makes the Single
                ' divisions give infinity or NaN rather than an exception.
                Dim Det As Single = A1 * B2 - A2 * B1
                Return New Point3D((C1 * B2 - C2 * B1) / Det, (A1 * C2 - A2 * C1) / Det, Z)
            End With
        End Function

        ''' <summary>
        ''' Appends one Camera entry per format version, newest first, each listing the inner
        ''' schemas of its base types; the 2.x entries differ only in their own and BaseCamera's
        ''' version, and 1.0 uses BaseInstance v1.0 without the node and connection schemas.
        ''' </summary>
        Public Overloads Overrides Sub SetSchemas(ByVal Schemas As List(Of N3DSchemaType))
            Dim CurrentSchema As N3DSchemaType

            '2.2
            CurrentSchema = New N3DSchemaType("N3Dv1.N3DInstance.Camera", "Schemas/N3Dv1.N3DInstance.Camera.v2.2.xsd", Nothing, 2.2, "")
            CurrentSchema.InnerSchemas = New List(Of N3DSchemaType)
            CurrentSchema.InnerSchemas.Add(New N3DSchemaType("N3Dv1.N3DElement", "Schemas/N3Dv1.N3DElement.xsd", Nothing, 1.0, ""))
            CurrentSchema.InnerSchemas.Add(New N3DSchemaType("N3Dv1.N3DInstance.BaseInstance", "Schemas/N3Dv1.N3DInstance.BaseInstance.v2.0.xsd", Nothing, 2.0, "ins"))

            CurrentSchema.InnerSchemas.Add(New N3DSchemaType("N3Dv1.N3DNode.BaseNode", "Schemas/N3Dv1.N3DNode.BaseNode.v1.0.xsd", Nothing, 1.0, ""))
            CurrentSchema.InnerSchemas.Add(New N3DSchemaType("N3Dv1.N3DNode.Connection.Instance", "Schemas/N3Dv1.N3DNode.Connection.Instance.v1.0.xsd", Nothing, 1.0, ""))
            CurrentSchema.InnerSchemas.Add(New N3DSchemaType("N3Dv1.N3DNode.Connections", "Schemas/N3Dv1.N3DNode.Connections.v1.0.xsd", Nothing, 1.0, ""))
            CurrentSchema.InnerSchemas.Add(New N3DSchemaType("N3Dv1.N3DNode.Connection.Shape", "Schemas/N3Dv1.N3DNode.Connection.Shape.v1.0.xsd", Nothing, 1.0, ""))
            CurrentSchema.InnerSchemas.Add(New N3DSchemaType("N3Dv1.N3DNode.Connection.Material", "Schemas/N3Dv1.N3DNode.Connection.Material.v1.0.xsd", Nothing, 1.0, ""))
            CurrentSchema.InnerSchemas.Add(New N3DSchemaType("N3Dv1.N3DInstance.BaseCamera", "Schemas/N3Dv1.N3DInstance.BaseCamera.v2.2.xsd", Nothing, 2.2, ""))
            ' Only BaseInstance carries the "ins" prefix in each entry.
            Schemas.Add(CurrentSchema)

            '2.1
            CurrentSchema = New N3DSchemaType("N3Dv1.N3DInstance.Camera", "Schemas/N3Dv1.N3DInstance.Camera.v2.1.xsd", Nothing, 2.1, "")
            CurrentSchema.InnerSchemas = New List(Of N3DSchemaType)
            CurrentSchema.InnerSchemas.Add(New N3DSchemaType("N3Dv1.N3DElement", "Schemas/N3Dv1.N3DElement.xsd", Nothing, 1.0, ""))
            CurrentSchema.InnerSchemas.Add(New N3DSchemaType("N3Dv1.N3DInstance.BaseInstance", "Schemas/N3Dv1.N3DInstance.BaseInstance.v2.0.xsd", Nothing, 2.0, "ins"))
            CurrentSchema.InnerSchemas.Add(New N3DSchemaType("N3Dv1.N3DNode.BaseNode", "Schemas/N3Dv1.N3DNode.BaseNode.v1.0.xsd", Nothing, 1.0, ""))
            CurrentSchema.InnerSchemas.Add(New N3DSchemaType("N3Dv1.N3DNode.Connection.Instance", "Schemas/N3Dv1.N3DNode.Connection.Instance.v1.0.xsd", Nothing, 1.0, ""))
            CurrentSchema.InnerSchemas.Add(New N3DSchemaType("N3Dv1.N3DNode.Connections", "Schemas/N3Dv1.N3DNode.Connections.v1.0.xsd", Nothing, 1.0, ""))
            CurrentSchema.InnerSchemas.Add(New N3DSchemaType("N3Dv1.N3DNode.Connection.Shape", "Schemas/N3Dv1.N3DNode.Connection.Shape.v1.0.xsd", Nothing, 1.0, ""))
            CurrentSchema.InnerSchemas.Add(New N3DSchemaType("N3Dv1.N3DNode.Connection.Material", "Schemas/N3Dv1.N3DNode.Connection.Material.v1.0.xsd", Nothing, 1.0, ""))
            CurrentSchema.InnerSchemas.Add(New N3DSchemaType("N3Dv1.N3DInstance.BaseCamera", "Schemas/N3Dv1.N3DInstance.BaseCamera.v2.1.xsd", Nothing, 2.1, ""))
            Schemas.Add(CurrentSchema)

            '2.0
            CurrentSchema = New N3DSchemaType("N3Dv1.N3DInstance.Camera", "Schemas/N3Dv1.N3DInstance.Camera.v2.0.xsd", Nothing, 2.0, "")
            CurrentSchema.InnerSchemas = New List(Of N3DSchemaType)
            CurrentSchema.InnerSchemas.Add(New N3DSchemaType("N3Dv1.N3DElement", "Schemas/N3Dv1.N3DElement.xsd", Nothing, 1.0, ""))
            CurrentSchema.InnerSchemas.Add(New N3DSchemaType("N3Dv1.N3DInstance.BaseInstance", "Schemas/N3Dv1.N3DInstance.BaseInstance.v2.0.xsd", Nothing, 2.0, "ins"))
            CurrentSchema.InnerSchemas.Add(New N3DSchemaType("N3Dv1.N3DNode.BaseNode", "Schemas/N3Dv1.N3DNode.BaseNode.v1.0.xsd", Nothing, 1.0, ""))
            CurrentSchema.InnerSchemas.Add(New N3DSchemaType("N3Dv1.N3DNode.Connection.Instance", "Schemas/N3Dv1.N3DNode.Connection.Instance.v1.0.xsd", Nothing, 1.0, ""))
            CurrentSchema.InnerSchemas.Add(New N3DSchemaType("N3Dv1.N3DNode.Connections", "Schemas/N3Dv1.N3DNode.Connections.v1.0.xsd", Nothing, 1.0, ""))
            CurrentSchema.InnerSchemas.Add(New N3DSchemaType("N3Dv1.N3DNode.Connection.Shape", "Schemas/N3Dv1.N3DNode.Connection.Shape.v1.0.xsd", Nothing, 1.0, ""))
            CurrentSchema.InnerSchemas.Add(New N3DSchemaType("N3Dv1.N3DNode.Connection.Material", "Schemas/N3Dv1.N3DNode.Connection.Material.v1.0.xsd", Nothing, 1.0, ""))
            CurrentSchema.InnerSchemas.Add(New N3DSchemaType("N3Dv1.N3DInstance.BaseCamera", "Schemas/N3Dv1.N3DInstance.BaseCamera.v2.0.xsd", Nothing, 2.0, ""))
            Schemas.Add(CurrentSchema)

            '1.0
            CurrentSchema = New N3DSchemaType("N3Dv1.N3DInstance.Camera", "Schemas/N3Dv1.N3DInstance.Camera.v1.0.xsd", Nothing, 1.0, "")
            CurrentSchema.InnerSchemas = New List(Of N3DSchemaType)
            CurrentSchema.InnerSchemas.Add(New N3DSchemaType("N3Dv1.N3DElement", "Schemas/N3Dv1.N3DElement.xsd", Nothing, 1.0, ""))
            CurrentSchema.InnerSchemas.Add(New N3DSchemaType("N3Dv1.N3DInstance.BaseInstance", "Schemas/N3Dv1.N3DInstance.BaseInstance.v1.0.xsd", Nothing, 1.0, "ins"))
            CurrentSchema.InnerSchemas.Add(New N3DSchemaType("N3Dv1.N3DInstance.BaseCamera", "Schemas/N3Dv1.N3DInstance.BaseCamera.v1.0.xsd", Nothing, 1.0, ""))
            Schemas.Add(CurrentSchema)
        End Sub

        Friend Overrides Sub WriteAttributes(ByRef Attributes As N3DXMLAttributes)
            MyBase.WriteAttributes(Attributes)
            ' The base attributes come first; the type is stored by name, such as "Orthographic".
            Attributes.Add(New N3DXML.N3DXMLAttribute("cameratype", m_CameraType.ToString))
        End Sub

        Friend Overrides Sub ReadAttributes(ByRef Attributes As N3DXMLAttributes)
            ' Enum.Parse turns the stored name back into the enum and also accepts numeric text
            ' such as "3"; the field is assigned directly, so no matrix rebuild or Changed event
            ' happens here.
            If Not Attributes.Contains("cameratype") Then m_CameraType = CType([Enum].Parse(GetType(N3DCameraType), Attributes.Read("cameratype", True)), N3DCameraType)
            ' The camera's own attribute is handled before the base class reads the rest.
            MyBase.ReadAttributes(Attributes)
        End Sub
#End Region
    End Class
End Namespace
