' Evaluates a Lambert diffuse term as the clamped cosine between the surface normal and the light
' direction, both read from the render session. Lambert keeps no state of its own, so
' construction, Clear and Dispose only run module and base setup. The sampling method returns a
' fixed sample built from the zero vector instead of drawing one from UV. SetSchemas registers the
' XML schema descriptors this element supports in three versions.
Option Strict On
Option Explicit On

Imports N3Dv1.N3DException
Imports N3Dv1.N3DColor

Namespace N3DBRDF
    ''' <summary>
    ''' Diffuse BRDF on BaseBRDFD that overrides both the evaluation and the sampling entry points.
    ''' </summary>
    Public Class Lambert : Inherits N3DBRDF.BaseBRDFD
#Region " Declares "
#End Region

#Region " Constructors "
        ''' <summary>
        ''' Runs module setup and then the local Initialize, which sets nothing in this class.
        ''' </summary>
        Public Sub New()
            Call modNow3D.Initialize()
            Call Initialize()
        End Sub

        ''' <summary>
        ''' Passes the parent XML namespace to the base constructor before the same setup as the
        ''' parameterless constructor.
        ''' </summary>
        Public Sub New(ByVal v_ParentNameSpace As N3DXML.N3DNameSpace)
            MyBase.New(v_ParentNameSpace)

            Call modNow3D.Initialize()
            Call Initialize()
        End Sub

        ''' <summary>
        ''' Empty defaults hook; both constructors and Clear call it, so any default added here is
        ''' restored on every Clear.
        ''' </summary>
        Private Sub Initialize()
            Try
            Catch ex As System.Exception
                Throw New Exception(ex)
            End Try
        End Sub

        ''' <summary>
        ''' Resets base state and then reapplies this class's defaults through Initialize; failures
        ''' are rethrown wrapped in a new Exception.
        ''' </summary>
        Public Overrides Sub Clear()
            Try
                MyBase.Clear()
                Call Initialize()
            Catch ex As System.Exception
                Throw New Exception(ex)
            End Try
        End Sub
#End Region

#Region " Destructors "
        ''' <summary>
        ''' Nothing of its own to release; it forwards to the base Dispose and marks the object
        ''' disposed.
        ''' </summary>
        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            If Not (m_Disposed) Then
            End If

            MyBase.Dispose(disposing)
            m_Disposed = True
        End Sub
#End Region

#Region " Propertydescriptions "
#End Region

#Region " Functions and Subs "
        ''' <summary>
        ''' Returns the gray value of N·L clamped at zero; the view direction plays no part.
        ''' </summary>
        Public Overrides Function BRDFD(ByRef r_RenderSession As RenderSession) As ColorF
            Dim diffuse As Single = 0.0F

            Dim L As Point3D
            Dim N As Point3D

            With r_RenderSession
                N = .N
                L = .L
            End With

            ' Dot product written out by component; for N = (0,0,1) and L = (0,0.6,0.8) it gives
            ' 0.8, while a light behind the surface gives a negative value that the next line
            ' clamps to 0.
            diffuse = N.X * L.X + N.Y * L.Y + N.Z * L.Z

            If diffuse < 0.0F Then diffuse = 0.0F

            Return New ColorF(diffuse)
        End Function

        ''' <summary>
        ''' Ignores both the session and UV: every call returns a sample built from the zero vector
        ''' and 1.0.
        ''' </summary>
        Public Overrides Function BRDFDSample(ByRef r_RenderSession As RenderSession, ByVal UV As PointF2D) As SampleType
            Dim N As New Point3D(0.0F, 0.0F, 0.0F)
            Dim BSample As New SampleType(N, 1.0F)
            Return BSample
        End Function
#End Region

#Region " Schema "
        ''' <summary>
        ''' Adds the 2.0, 1.1 and 1.0 descriptors in that order; only 2.0 lists the node connection
        ''' and BaseNode schemas, and only 1.0 refers to the 1.0 maps schema.
        ''' </summary>
        Public Overrides Sub SetSchemas(ByVal Schemas As System.Collections.Generic.List(Of N3DXML.N3DSchemaType))

            '[exml:name(N3Dv1.N3DBRDF.Lambert.v2.0.xsd),exml:namespace(N3Dv1.N3DBRDF.Lambert),exml:version(2.0)]
            Dim thisXSD As New N3DXML.N3DSchemaType("N3Dv1.N3DBRDF.Lambert", "Schemas/N3Dv1.N3DBRDF.Lambert.v2.0.xsd", Nothing, 2.0F, "")
            thisXSD.InnerSchemas = New System.Collections.Generic.List(Of N3DXML.N3DSchemaType)
            thisXSD.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DElement", "Schemas/N3Dv1.N3DElement.xsd", Nothing, 1.0F, ""))
            thisXSD.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DBRDF.BaseBRDF", "Schemas/N3Dv1.N3DBRDF.BaseBRDF.v2.0.xsd", Nothing, 2.0F, "bb"))
            thisXSD.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DBRDF.BaseBRDFD", "Schemas/N3Dv1.N3DBRDF.BaseBRDFD.v2.0.xsd", Nothing, 2.0F, "bbd"))
            thisXSD.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.Connection.BRDF", "Schemas/N3Dv1.N3DNode.Connection.BRDF.v1.0.xsd", Nothing, 1.0F, ""))
            thisXSD.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DMap.Maps", "Schemas/N3Dv1.N3DMap.Maps.v2.0.xsd", Nothing, 2.0F, ""))
            thisXSD.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.BaseNode", "Schemas/N3Dv1.N3DNode.BaseNode.v1.0.xsd", Nothing, 1.0F, "bn"))
            Schemas.Add(thisXSD)

            '[exml:name(N3Dv1.N3DBRDF.Lambert.v1.1.xsd),exml:version(1.1)]
            thisXSD = New N3DXML.N3DSchemaType("N3Dv1.N3DBRDF.Lambert", "Schemas/N3Dv1.N3DBRDF.Lambert.v1.1.xsd", Nothing, 1.1F, "")
            thisXSD.InnerSchemas = New System.Collections.Generic.List(Of N3DXML.N3DSchemaType)
            thisXSD.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DElement", "Schemas/N3Dv1.N3DElement.xsd", Nothing, 1.0F, ""))
            thisXSD.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DBRDF.BaseBRDF", "Schemas/N3Dv1.N3DBRDF.BaseBRDF.v1.1.xsd", Nothing, 1.1F, "bb"))
            thisXSD.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DBRDF.BaseBRDFD", "Schemas/N3Dv1.N3DBRDF.BaseBRDFD.v1.1.xsd", Nothing, 1.1F, "bbd"))
            thisXSD.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DMap.Maps", "Schemas/N3Dv1.N3DMap.Maps.v2.0.xsd", Nothing, 2.0F, ""))
            Schemas.Add(thisXSD)

            '[exml:name(N3Dv1.N3DBRDF.Lambert.v1.0.xsd),exml:version(1.0)]
            thisXSD = New N3DXML.N3DSchemaType("N3Dv1.N3DBRDF.Lambert", "Schemas/N3Dv1.N3DBRDF.Lambert.v1.0.xsd", Nothing, 1.0F, "")
            thisXSD.InnerSchemas = New System.Collections.Generic.List(Of N3DXML.N3DSchemaType)
            thisXSD.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DElement", "Schemas/N3Dv1.N3DElement.xsd", Nothing, 1.0F, ""))
            thisXSD.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DBRDF.BaseBRDF", "Schemas/N3Dv1.N3DBRDF.BaseBRDF.v1.0.xsd", Nothing, 1.0F, "bb"))
            thisXSD.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DBRDF.BaseBRDFD", "Schemas/N3Dv1.N3DBRDF.BaseBRDFD.v1.0.xsd", Nothing, 1.0F, "bbd"))
            thisXSD.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DMap.Maps", "Schemas/N3Dv1.N3DMap.Maps.v1.0.xsd", Nothing, 1.0F, ""))
            Schemas.Add(thisXSD)
        End Sub
#End Region

    End Class
End Namespace
