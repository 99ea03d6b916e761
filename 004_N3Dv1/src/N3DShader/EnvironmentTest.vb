' Shades with a test environment pattern. The ray direction for the current sample is converted to
' world space, mapped to UV with spherical mapping, and passed to a TestEnvironment node whose
' colour becomes the output. The constructor wires RayDirection → P3DToWorldSpace → XYZ2UV →
' TestEnvironment, and GetElaboration only copies the end of that chain to Out_Color. The
' mapping's pattern is exposed as an input and reset to 5 × 5 by Initialize, which Clear also
' calls.
Namespace N3DShader
Public Class EnvironmentTest
    Inherits N3DNode.BaseNode

    Public ReadOnly Out_Color As N3DNode.N3DConnection.Color

    ''' <summary>
    ''' These nodes are private, so outside code reaches them only through the Pattern and
    ''' RenderSession inputs registered in the constructor.
    ''' </summary>
    Private NodeTestEnvironment As N3DNode.TestEnvironment
    Private NodeXYZ2UV As N3DNode.XYZ2UV

    Private NodeP3DToWorldSpace As N3DNode.P3DToWorldSpace
    Private NodeRayDirection As N3DNode.RayDirection

    Private m_AppoColor As N3DNode.N3DConnection.Color
    Public Sub New()
        Me.NodeTestEnvironment = New N3DNode.TestEnvironment
        Me.NodeTestEnvironment.CanSave = False

        'preparo i node conv par per la conversione nei corretti valori uv

        Me.NodeXYZ2UV = New N3DNode.XYZ2UV
        Me.NodeXYZ2UV.CanSave = False
        ' NodeXYZ2UV is private, so this is the only place where its mapping type is set.
        Me.NodeXYZ2UV.MappingType = N3DNode.XYZ2UV.MappingEnum.Spherical

        ' Exposing In_Pattern lets callers replace the 5 × 5 default that Initialize applies.
        Me.m_colInConnection.Add(Me.NodeXYZ2UV.In_Pattern, "Pattern", False)


        'collego i conversori interni
        Me.NodeTestEnvironment.In_PointF2D.LinkedConnection = Me.NodeXYZ2UV.Out_PointF2D
        'preparo il nodo per la conversione di coordinate nello spazio mondiale
        Me.NodeP3DToWorldSpace = New N3DNode.P3DToWorldSpace
        Me.NodeP3DToWorldSpace.CanSave = False
        ' RayDirection registers a second input under this same "RenderSession" name.
        Me.m_colInConnection.Add(Me.NodeP3DToWorldSpace.In_RenderSession, "RenderSession", True)

        'collego i nodi di conversione
        Me.NodeXYZ2UV.In_Point3D.LinkedConnection = Me.NodeP3DToWorldSpace.Out_P

        Me.NodeRayDirection = New N3DNode.RayDirection
        Me.NodeRayDirection.CanSave = False
        Me.m_colInConnection.Add(Me.NodeRayDirection.In_RenderSession, "RenderSession", True)

        'collego i nodi
        Me.NodeP3DToWorldSpace.In_P.LinkedConnection = Me.NodeRayDirection.Out_P

        'uso un'altro puntatore per il canale alpha
        Me.m_AppoColor = New N3DNode.N3DConnection.Color(Me)
        ' GetElaboration reads the test colour through this connection rather than from the node
        ' directly.
        Me.m_AppoColor.LinkedConnection = Me.NodeTestEnvironment.Out_Color


        'preparo le uscite
        Me.Out_Color = New N3DNode.N3DConnection.Color(Me)
        Me.m_colOutConnection.Add(Me.Out_Color, "Color", False)
        Call modNow3D.Initialize()
        Call Initialize()
    End Sub
    Private Sub Initialize()
        Try
            m_Name = "EnvironmentTestShader"
            ' This also runs on Clear, so any pattern set through the input is put back to 5 × 5.
            Me.NodeXYZ2UV.In_Pattern.SetValue(New PointF2D(5.0!, 5.0!))
        Catch ex As System.Exception
            Throw New N3DException.Exception(ex)
        End Try
    End Sub
    Public Overridable Overloads Sub Clear()
        Try
            MyBase.Clear()
            Call Initialize()
        Catch ex As System.Exception
            Throw New N3DException.Exception(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Releases the output, all four internal nodes and the helper connection on the first explicit
    ''' dispose. The base Dispose is called every time.
    ''' </summary>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If Not Me.m_Disposed Then
            If disposing Then
                Me.Out_Color.Dispose()
                Me.NodeP3DToWorldSpace.Dispose()
                Me.NodeRayDirection.Dispose()
                Me.NodeXYZ2UV.Dispose()
                Me.NodeTestEnvironment.Dispose()
                Me.m_AppoColor.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
        Me.m_Disposed = True
    End Sub
    Public Overrides Sub GetElaboration()
        ' Reading m_AppoColor pulls the whole chain for the current sample, and the colour is
        ' passed on unchanged.
        Me.Out_Color.SetValue(Me.m_AppoColor.GetValue)
    End Sub
    ''' <summary>
    ''' Only one version is registered. It has no SurfaceBitmap part and gives BaseNode an empty
    ''' prefix.
    ''' </summary>
    Public Overrides Sub SetSchemas(ByVal Schemas As System.Collections.Generic.List(Of N3DXML.N3DSchemaType))
        Dim SubSchema As N3DXML.N3DSchemaType
        Dim MySchema As N3DXML.N3DSchemaType

        'schema versione 1.0
        SubSchema = New N3DXML.N3DSchemaType("N3Dv1.N3DShader.EnvironmentTest", "Schemas/N3Dv1.N3DShader.EnvironmentTest.v1.0.xsd", Nothing, 1.0, "")
        'schemi comuni
        SubSchema.InnerSchemas = New System.Collections.Generic.List(Of N3DXML.N3DSchemaType)

        MySchema = New N3DXML.N3DSchemaType("N3Dv1.N3DElement", "Schemas/N3Dv1.N3DElement.xsd", Nothing, 1.0, "")
        SubSchema.InnerSchemas.Add(MySchema)
        MySchema = New N3DXML.N3DSchemaType("N3Dv1.N3DNode.BaseNode", "Schemas/N3Dv1.N3DNode.BaseNode.v1.0.xsd", Nothing, 1.0, "")
        SubSchema.InnerSchemas.Add(MySchema)
        MySchema = New N3DXML.N3DSchemaType("N3Dv1.N3DNode.Connections", "Schemas/N3Dv1.N3DNode.Connections.v1.0.xsd", Nothing, 1.0, "")
        SubSchema.InnerSchemas.Add(MySchema)

        Schemas.Add(SubSchema)
    End Sub
End Class
End Namespace
