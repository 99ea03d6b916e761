' Shades a surface with a Phong model, using a precomputed table of specular falloff values.
' Initialize fills the table, and Clear fills it again. Get_SurfacePhong reads the table, so it
' must be filled before any shading call. The scanline, transparent and ray-trace entry points all
' go through Get_SurfaceScanLine. It normalizes the session normal, sums the diffuse and specular
' light from every light through Get_SurfaceLights and Get_SurfacePhong, then tints only the
' diffuse part by the instance color. SetSchemas registers the XML schemas that describe this
' material.
#Region "Imports"

Imports System.ComponentModel
Imports N3Dv1.N3DElement
Imports N3Dv1.N3DError
Imports N3Dv1.N3DColor
Imports N3Dv1.N3DMap
Imports N3Dv1.N3DInstance

#End Region

Namespace N3DMaterial

#Region "Public Class"

    Public Class Simple

        Inherits BaseMaterial

#Region "Declarations"
        ''' <summary>
        ''' Specular lookup indexed from 0 to cstSpecularRes, where entry i holds (i / 1000) ^ 16
        ''' once Initialize has run.
        ''' </summary>
        Public N3DSpecularDefault() As Single

        ''' <summary>
        ''' ReDim with this upper bound gives 1001 entries, so index 1000 stays valid when the
        ''' reflection term reaches 1.
        ''' </summary>
        Public Const cstSpecularRes As Integer = 1000

#End Region

#Region "New"
        Public Sub New()

            MyBase.New()

            modNow3D.Initialize()

            Me.Initialize()
        End Sub

        Private Sub Initialize()
            Try
                m_Name = "Simple"
                ReDim N3DSpecularDefault(cstSpecularRes)
                ' Exponent 16 and coefficient 1; for example, entry 500 = 0.5 ^ 16, about
                ' 0.0000153, so highlights stay narrow.
                Precalc_SpecularTable(N3DSpecularDefault, 16, 1)
                Dim BES As BaseElement
                For Each be As BaseElement In m_colMap
                    BES = be
                    m_colMap.Remove(BES)
                Next
            Catch ex As Exception
                ' Any failure is rethrown wrapped in N3DException.Exception.
                Throw New N3DException.Exception(ex)
            End Try
        End Sub

#End Region

#Region "Memmory Management"
        Public Overrides Sub Clear()
            Try
                MyBase.Clear()
                ' The base Clear runs first, then the name and the specular table are set up
                ' again.
                Me.Initialize()
            Catch ex As Exception
                Throw New N3DException.Exception(ex)
            End Try
        End Sub

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            'Nothing particular in this class 
            If Not m_Disposed Then
                'Dispose particulars managed ressources here
            End If

            MyBase.Dispose(disposing)

            Me.m_Disposed = True
        End Sub

#End Region

#Region "Properties"
        ''' <summary>
        ''' Hidden from the designer and from IntelliSense; the shading below takes its color from
        ''' the instance, not from this map.
        ''' </summary>
        <EditorBrowsable(ComponentModel.EditorBrowsableState.Never), Browsable(False)> _
        Public Overrides ReadOnly Property ColorMap() As N3DMap.Color
            Get
                Return MyBase.ColorMap
            End Get
        End Property

        <EditorBrowsable(ComponentModel.EditorBrowsableState.Never), Browsable(False)> _
        Public Overrides ReadOnly Property OpacityMap() As N3DMap.Opacity
            Get
                Return MyBase.OpacityMap
            End Get
        End Property

#End Region

#Region "Shading"
        ''' <summary>
        ''' The array must hold at least cstSpecularRes + 1 entries. For example, I = 250 gives 0.25
        ''' ^ 16 * coefficient.
        ''' </summary>
        Friend Sub Precalc_SpecularTable(ByRef arSpecular() As Single, Optional ByVal m_SpecExpon As Single = 16, Optional ByVal m_SpecCoeff As Single = 1)
            Dim I As Short
            For I = 0 To cstSpecularRes
                arSpecular(I) = (I / cstSpecularRes) ^ m_SpecExpon * m_SpecCoeff
            Next
        End Sub

        Public Overrides Function Get_SurfaceScanLine(ByRef r_RenderSession As RenderSession, ByRef arLights() As Light) As ColorF
            Dim SColor As ColorF 'Specular light
            Dim DColor As ColorF = ColorF.Zero 'Diffuse light, Final Color
            Dim MColor As ColorF 'Diffuse Material

            'Normalize Normal
            r_RenderSession.N.Normalize()

            ' The diffuse material color comes from the render session's instance.
            MColor = New ColorF(r_RenderSession.Instance.Color.ToColor(True))

            ' With an empty light array both terms are zero, so the result is black.
            If arLights.Length > 0 Then
                'get light on surface
                Me.Get_SurfaceLights(r_RenderSession, arLights, DColor, SColor)
            Else
                DColor = ColorF.Zero
                SColor = ColorF.Zero
            End If

            ' Only the diffuse light is multiplied by the material color; the specular light is
            ' added untinted.
            Get_SurfaceScanLine = (MColor * DColor) + SColor

        End Function

        Public Overrides Sub Get_SurfaceLights(ByRef r_RenderSession As RenderSession, ByRef arLights() As Light, ByRef DColor As ColorF, ByRef SColor As ColorF)
            Dim N As Point3D = r_RenderSession.N
            Dim V As Point3D = r_RenderSession.V

            ' Both outputs are reset because they are ByRef and summed below.
            DColor = ColorF.Zero : SColor = ColorF.Zero

            Dim Light As ColorF
            Dim D As Single
            Dim S As Single

            Dim I As Integer
            For I = 0 To arLights.Length - 1
                Light = arLights(I).Get_SurfaceLight(r_RenderSession)
                ' Lights with no positive channel skip the Phong step; the direction L is read
                ' from the session after Get_SurfaceLight runs for that light.
                If Light.R > 0 Or Light.G > 0 Or Light.B > 0 Then
                    'Get phong and ward intensity or specular
                    Get_SurfacePhong(V, N, r_RenderSession.L, D, S)
                    DColor += Light * D
                    SColor += Light * S
                End If
            Next

        End Sub

        Private Sub Get_SurfacePhong(ByVal V As Point3D, ByVal N As Point3D, ByVal L As Point3D, ByRef D As Single, ByRef S As Single)
            ' Lambert term N·L, which needs both vectors at unit length; N was normalized by the
            ' caller.
            Dim rDoteN As Single = L.X * N.X + L.Y * N.Y + L.Z * N.Z

            D = 0
            S = 0

            If rDoteN > 0 Then
                Dim r2DoteN As Single = 2 * rDoteN
                ' Dot of the reflection R = 2(N·L)N − L with V. For example, N = L = V = (0,0,1)
                ' gives rw = 1, so index 1000 and S = 1.
                Dim rw As Single = (N.X * r2DoteN - L.X) * V.X + (N.Y * r2DoteN - L.Y) * V.Y + (N.Z * r2DoteN - L.Z) * V.Z
                If rw > 0 Then
                    ' The clamp keeps the index at or below 1000; CInt rounds, so rw = 0.9 reads
                    ' entry 900, about 0.185.
                    If rw > 1 Then rw = 1
                    S = N3DSpecularDefault(CInt(rw * cstSpecularRes))
                End If

                ' Surfaces facing away from the light (N·L ≤ 0) get D = S = 0.
                D = rDoteN

            End If

        End Sub

        Public Overrides Function Get_SurfaceScanLineTransparent(ByRef r_renderSession As RenderSession, _
                                                        ByVal ZValue As Single, _
                                                        ByRef BackGround As ColorF, _
                                                        ByRef arLights() As Light _
                                                        ) As ColorF
            ' ZValue and BackGround are ignored, so transparent surfaces shade the same as opaque
            ' ones.
            Return Get_SurfaceScanLine(r_renderSession, arLights)
        End Function

        Public Overrides Function Get_SurfaceRT(ByRef r_RenderSession As RenderSession, ByRef arLights() As Light) As RTColor
            ' The same scanline color, converted for the ray tracer.
            Return Me.Get_SurfaceScanLine(r_RenderSession, arLights).ToRTColor
        End Function
#End Region

        Public Overrides Sub SetSchemas(ByVal Schemas As System.Collections.Generic.List(Of N3DXML.N3DSchemaType))
            ' Adds one schema entry for this material, with seven inner schemas, each given a
            ' version number and a namespace prefix.
            Dim schema As New N3DXML.N3DSchemaType("N3Dv1.N3DMaterial.Simple", "Schemas/N3Dv1.N3DMaterial.Simple.v1.0.xsd", Nothing, 1, "")
            schema.InnerSchemas = New System.Collections.Generic.List(Of N3DXML.N3DSchemaType)
            schema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DElement", "Schemas/N3Dv1.N3DElement.xsd", Nothing, 1, ""))
            schema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.Connection.Material", "Schemas/N3Dv1.N3DNode.Connection.Material.v1.0.xsd", Nothing, 1, ""))
            schema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.BaseNode", "Schemas/N3Dv1.N3DNode.BaseNode.v1.0.xsd", Nothing, 1, "bn"))
            schema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DMaterial.BaseMaterial", "Schemas/N3Dv1.N3DMaterial.BaseMaterial.v2.0.xsd", Nothing, 2, "mat"))
            schema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DMap.Maps", "Schemas/N3Dv1.N3DMap.Maps.v2.0.xsd", Nothing, 2, ""))
            schema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DMap.Color", "Schemas/N3Dv1.N3DMap.Color.v2.0.xsd", Nothing, 2, ""))
            schema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.Connections", "Schemas/N3Dv1.N3DNode.Connections.v1.0.xsd", Nothing, 1, ""))

            Schemas.Add(schema)
        End Sub

    End Class

#End Region
End Namespace
