' Defines four graph nodes that each take a render session and a 3D point or normal on input
' connections and publish one transformed point on an output connection. Each constructor creates
' its connections and registers them with the base node's input and output collections. It then
' runs modNow3D.Initialize and the node's own Initialize, which sets the node name. GetElaboration
' reads the session, takes the transform from it (the camera's inverse transform, or a method of
' the session's Instance) and writes the result to the output. SetSchemas appends the XML schema
' descriptions the node declares, each one nested with the element, base-node and connection
' schemas.
Namespace N3DNode

#Region "Point3D Node"
Public NotInheritable Class P3DToWorldSpace
    Inherits BaseNode
    ''' <summary>
    ''' Session input that supplies the camera transform; it is registered with True as the third
    ''' Add argument, while the point connections pass False.
    ''' </summary>
    Public ReadOnly In_RenderSession As N3DConnection.RenderSession
    Public ReadOnly In_P As N3DConnection.Point3D
    Public ReadOnly Out_P As N3DConnection.Point3D
    ''' <summary>
    ''' Connections are built and added to the base collections before Initialize runs, so they
    ''' already exist when modNow3D.Initialize and the naming step execute; the names given to Add
    ''' ("RenderSession", "Point") are the labels the collections store, and the input and output
    ''' can share "Point" because they go into separate collections.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        In_RenderSession = New N3DConnection.RenderSession(Me)
        MyBase.m_colInConnection.Add(Me.In_RenderSession, "RenderSession", True)
        In_P = New N3DConnection.Point3D(Me)
        MyBase.m_colInConnection.Add(Me.In_P, "Point", False)
        Out_P = New N3DConnection.Point3D(Me)
        MyBase.m_colOutConnection.Add(Me.Out_P, "Point", False)

        modNow3D.Initialize()
        Initialize()
    End Sub

    ''' <summary>
    ''' Shared by the constructor and Clear, so the node name is set in one place; any failure is
    ''' rethrown wrapped in N3DException.Exception.
    ''' </summary>
    Private Sub Initialize()
        Try
            m_Name = "P3DToWorldSpace"
        Catch ex As System.Exception
            Throw New N3DException.Exception(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Declared Overloads with the base signature, so it hides BaseNode.Clear by signature: a call
    ''' through a BaseNode reference runs the base reset only, not this name restore.
    ''' </summary>
    Public Overloads Sub Clear()
        Try
            MyBase.Clear()
            ' Runs after the base reset so the name is assigned again whatever the base reset does
            ' to it.
            Initialize()
        Catch ex As System.Exception
            Throw New N3DException.Exception(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Child connections are disposed only on the first explicit dispose; the base Dispose is still
    ''' called on every call, and m_Disposed is set only after the base has finished.
    ''' </summary>
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If Not Me.m_Disposed Then
            If disposing Then
                Me.In_P.Dispose()
                Me.In_RenderSession.Dispose()
                Me.Out_P.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
        Me.m_Disposed = True
    End Sub

    ''' <summary>
    ''' Builds a matrix from the session camera's inverse transform and applies it to the input
    ''' point with VertexMultiply.
    ''' </summary>
    Public Overrides Sub GetElaboration()
        Dim P As Point3D

        Dim RS As RenderSession
        RS = Me.In_RenderSession.GetValue
        ' With no session the branch is empty, so P keeps the default value of its declaration and
        ' that value is still written to Out_P below, unlike the other nodes, which leave the
        ' output unwritten.
        If RS Is Nothing Then
        Else
            Dim IT As Matrix4
            IT = RS.Camera.CameraTransform.InverseTransform
            ' The inverse transform is passed through Matrix4.Transpose_adjoint before it is
            ' applied; the result replaces IT, so the inverse itself is not used directly.
            IT = Matrix4.Transpose_adjoint(IT)
            Dim V As Point3D
            V = Me.In_P.GetValue
            P = IT.VertexMultiply(V)
        End If

        ' Runs on both branches, so this node always writes its output once per elaboration.
        Me.Out_P.SetValue(P)
    End Sub

    ''' <summary>
    ''' Appends two entries for the same type name, version 1.1 first and then 1.0, each with its
    ''' own .xsd path and the same three inner schemas; the caller's list is extended, never
    ''' cleared.
    ''' </summary>
    Public Overrides Sub SetSchemas(ByVal Schemas As System.Collections.Generic.List(Of N3DXML.N3DSchemaType))
        Dim Sc As N3DXML.N3DSchemaType

        Sc = New N3DXML.N3DSchemaType("N3Dv1.N3DNode.P3DToWorldSpace", "Schemas/N3Dv1.N3DNode.P3DToWorldSpace.v1.1.xsd", Nothing, CSng(1.1), "")
        Sc.InnerSchemas = New System.Collections.Generic.List(Of N3DXML.N3DSchemaType)
        Sc.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DElement", "Schemas/N3Dv1.N3DElement.xsd", Nothing, CSng(1.0), ""))
        Sc.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.BaseNode", "Schemas/N3Dv1.N3DNode.BaseNode.v1.0.xsd", Nothing, CSng(1.0), ""))
        Sc.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.Connections", "Schemas/N3Dv1.N3DNode.Connections.v1.0.xsd", Nothing, CSng(1.0), ""))
        Schemas.Add(Sc)

        Sc = New N3DXML.N3DSchemaType("N3Dv1.N3DNode.P3DToWorldSpace", "Schemas/N3Dv1.N3DNode.P3DToWorldSpace.v1.0.xsd", Nothing, CSng(1.0), "")
        Sc.InnerSchemas = New System.Collections.Generic.List(Of N3DXML.N3DSchemaType)
        Sc.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DElement", "Schemas/N3Dv1.N3DElement.xsd", Nothing, CSng(1.0), ""))
        Sc.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.BaseNode", "Schemas/N3Dv1.N3DNode.BaseNode.v1.0.xsd", Nothing, CSng(1.0), ""))
        Sc.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.Connections", "Schemas/N3Dv1.N3DNode.Connections.v1.0.xsd", Nothing, CSng(1.0), ""))
        Schemas.Add(Sc)
    End Sub
End Class

Public NotInheritable Class P3DToObjSpace
    Inherits BaseNode
    Public ReadOnly In_RenderSession As N3DConnection.RenderSession
    Public ReadOnly In_P As N3DConnection.Point3D
    Public ReadOnly Out_P As N3DConnection.Point3D
    Public Sub New()
        MyBase.New()
        In_RenderSession = New N3DConnection.RenderSession(Me)
        MyBase.m_colInConnection.Add(Me.In_RenderSession, "RenderSession", True)
        In_P = New N3DConnection.Point3D(Me)
        MyBase.m_colInConnection.Add(Me.In_P, "Point", False)
        Out_P = New N3DConnection.Point3D(Me)
        MyBase.m_colOutConnection.Add(Me.Out_P, "Point", False)

        modNow3D.Initialize()
        Initialize()
    End Sub

    Private Sub Initialize()
        Try
            m_Name = "P3DToObjSpace"
        Catch ex As System.Exception
            Throw New N3DException.Exception(ex)
        End Try
    End Sub

    Public Overloads Sub Clear()
        Try
            MyBase.Clear()
            Initialize()
        Catch ex As System.Exception
            Throw New N3DException.Exception(ex)
        End Try
    End Sub

    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If Not Me.m_Disposed Then
            If disposing Then
                Me.In_P.Dispose()
                Me.In_RenderSession.Dispose()
                Me.Out_P.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
        Me.m_Disposed = True
    End Sub

    ''' <summary>
    ''' Leaves by Exit Sub, without writing Out_P, when either the session or its Instance is
    ''' missing; otherwise the Instance maps the input point through Get_OriginPoint.
    ''' </summary>
    Public Overrides Sub GetElaboration()
        Dim P As Point3D
        Dim RS As RenderSession
        RS = Me.In_RenderSession.GetValue
        If RS Is Nothing Then
            Exit Sub
        End If
        ' Instance is checked separately because the transform comes from it, not from the camera
        ' as in P3DToWorldSpace.
        If RS.Instance Is Nothing Then
            Exit Sub
        End If

        Dim Point As Point3D
        Point = Me.In_P.GetValue
        P = RS.Instance.Get_OriginPoint(Point)

        Me.Out_P.SetValue(P)
    End Sub

    Public Overrides Sub SetSchemas(ByVal Schemas As System.Collections.Generic.List(Of N3DXML.N3DSchemaType))
        Dim Sc As N3DXML.N3DSchemaType

        Sc = New N3DXML.N3DSchemaType("N3Dv1.N3DNode.P3DToObjSpace", "Schemas/N3Dv1.N3DNode.P3DToObjSpace.v1.1.xsd", Nothing, CSng(1.1), "")
        Sc.InnerSchemas = New System.Collections.Generic.List(Of N3DXML.N3DSchemaType)
        Sc.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DElement", "Schemas/N3Dv1.N3DElement.xsd", Nothing, CSng(1.0), ""))
        Sc.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.BaseNode", "Schemas/N3Dv1.N3DNode.BaseNode.v1.0.xsd", Nothing, CSng(1.0), ""))
        Sc.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.Connections", "Schemas/N3Dv1.N3DNode.Connections.v1.0.xsd", Nothing, CSng(1.0), ""))
        Schemas.Add(Sc)

        Sc = New N3DXML.N3DSchemaType("N3Dv1.N3DNode.P3DToObjSpace", "Schemas/N3Dv1.N3DNode.P3DToObjSpace.v1.0.xsd", Nothing, CSng(1.0), "")
        Sc.InnerSchemas = New System.Collections.Generic.List(Of N3DXML.N3DSchemaType)
        Sc.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DElement", "Schemas/N3Dv1.N3DElement.xsd", Nothing, CSng(1.0), ""))
        Sc.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.BaseNode", "Schemas/N3Dv1.N3DNode.BaseNode.v1.0.xsd", Nothing, CSng(1.0), ""))
        Sc.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.Connections", "Schemas/N3Dv1.N3DNode.Connections.v1.0.xsd", Nothing, CSng(1.0), ""))
        Schemas.Add(Sc)
    End Sub
End Class

Public NotInheritable Class P3DToTextureObjSpace
    Inherits BaseNode
    Public ReadOnly In_RenderSession As N3DConnection.RenderSession
    Public ReadOnly In_P As N3DConnection.Point3D
    Public ReadOnly Out_P As N3DConnection.Point3D
    Public Sub New()
        MyBase.New()
        In_RenderSession = New N3DConnection.RenderSession(Me)
        MyBase.m_colInConnection.Add(Me.In_RenderSession, "RenderSession", True)
        In_P = New N3DConnection.Point3D(Me)
        MyBase.m_colInConnection.Add(Me.In_P, "Point", False)
        Out_P = New N3DConnection.Point3D(Me)
        MyBase.m_colOutConnection.Add(Me.Out_P, "Point", False)

        modNow3D.Initialize()
        Initialize()
    End Sub

    Private Sub Initialize()
        Try
            m_Name = "P3DToTextureObjSpace"
        Catch ex As System.Exception
            Throw New N3DException.Exception(ex)
        End Try
    End Sub

    Public Overloads Sub Clear()
        Try
            MyBase.Clear()
            Initialize()
        Catch ex As System.Exception
            Throw New N3DException.Exception(ex)
        End Try
    End Sub

    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If Not Me.m_Disposed Then
            If disposing Then
                Me.In_P.Dispose()
                Me.In_RenderSession.Dispose()
                Me.Out_P.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
        Me.m_Disposed = True
    End Sub

    ''' <summary>
    ''' Same guards as P3DToObjSpace: a missing session or Instance means Out_P is not written;
    ''' otherwise Get_WorldToTextureSpace converts the point.
    ''' </summary>
    Public Overrides Sub GetElaboration()
        Dim P As Point3D
        Dim RS As RenderSession
        RS = Me.In_RenderSession.GetValue
        If RS Is Nothing Then
            Exit Sub
        End If
        If RS.Instance Is Nothing Then
            Exit Sub
        End If

        Dim Point As Point3D
        Point = Me.In_P.GetValue
        P = RS.Instance.Get_WorldToTextureSpace(Point)

        Me.Out_P.SetValue(P)
    End Sub

    Public Overrides Sub SetSchemas(ByVal Schemas As System.Collections.Generic.List(Of N3DXML.N3DSchemaType))
        Dim Sc As N3DXML.N3DSchemaType

        ' Only a 1.0 entry is registered for this node, whereas the other three nodes add both 1.1
        ' and 1.0.
        Sc = New N3DXML.N3DSchemaType("N3Dv1.N3DNode.P3DToTextureObjSpace", "Schemas/N3Dv1.N3DNode.P3DToTextureObjSpace.v1.0.xsd", Nothing, CSng(1.0), "")
        Sc.InnerSchemas = New System.Collections.Generic.List(Of N3DXML.N3DSchemaType)
        Sc.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DElement", "Schemas/N3Dv1.N3DElement.xsd", Nothing, CSng(1.0), ""))
        Sc.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.BaseNode", "Schemas/N3Dv1.N3DNode.BaseNode.v1.0.xsd", Nothing, CSng(1.0), ""))
        Sc.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.Connections", "Schemas/N3Dv1.N3DNode.Connections.v1.0.xsd", Nothing, CSng(1.0), ""))
        Schemas.Add(Sc)
    End Sub
End Class
#End Region

#Region "Normal Node"
Public NotInheritable Class NormalToObjSpace
    Inherits BaseNode
    Public ReadOnly In_RenderSession As N3DConnection.RenderSession
    Public ReadOnly In_N As N3DConnection.Point3D
    Public ReadOnly Out_N As N3DConnection.Point3D
    Public Sub New()
        MyBase.New()
        In_RenderSession = New N3DConnection.RenderSession(Me)
        ' CanSave is set to False on the session input only in this node; the three point nodes
        ' leave it unchanged.
        In_RenderSession.CanSave = False
        MyBase.m_colInConnection.Add(Me.In_RenderSession, "RenderSession", True)
        In_N = New N3DConnection.Point3D(Me)
        ' The normal travels on a Point3D connection, labelled "Normal" on both the input and the
        ' output collection.
        MyBase.m_colInConnection.Add(Me.In_N, "Normal", False)
        Out_N = New N3DConnection.Point3D(Me)
        MyBase.m_colOutConnection.Add(Me.Out_N, "Normal", False)

        modNow3D.Initialize()
        Initialize()
    End Sub

    Private Sub Initialize()
        Try
            m_Name = "NormalToObjSpace"
        Catch ex As System.Exception
            Throw New N3DException.Exception(ex)
        End Try
    End Sub

    Public Overloads Sub Clear()
        Try
            MyBase.Clear()
            Initialize()
        Catch ex As System.Exception
            Throw New N3DException.Exception(ex)
        End Try
    End Sub

    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If Not Me.m_Disposed Then
            If disposing Then
                Me.In_N.Dispose()
                Me.In_RenderSession.Dispose()
                Me.Out_N.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
        Me.m_Disposed = True
    End Sub

    ''' <summary>
    ''' A missing session or Instance exits without writing Out_N; otherwise Get_OriginNormal
    ''' converts the normal, a separate method from the Get_OriginPoint used for points.
    ''' </summary>
    Public Overrides Sub GetElaboration()
        Dim P As Point3D
        Dim RS As RenderSession

        RS = Me.In_RenderSession.GetValue
        If RS Is Nothing Then
            Exit Sub
        End If
        If RS.Instance Is Nothing Then
            Exit Sub
        End If

        Dim N As Point3D
        N = Me.In_N.GetValue
        P = RS.Instance.Get_OriginNormal(N)

        Me.Out_N.SetValue(P)
    End Sub

    ''' <summary>
    ''' Like the point nodes, lists version 1.1 before 1.0 under the same type name, each nested
    ''' with the element, base-node and connection schemas.
    ''' </summary>
    Public Overrides Sub SetSchemas(ByVal Schemas As System.Collections.Generic.List(Of N3DXML.N3DSchemaType))
        Dim Sc As N3DXML.N3DSchemaType

        Sc = New N3DXML.N3DSchemaType("N3Dv1.N3DNode.NormalToObjSpace", "Schemas/N3Dv1.N3DNode.NormalToObjSpace.v1.1.xsd", Nothing, CSng(1.1), "")
        Sc.InnerSchemas = New System.Collections.Generic.List(Of N3DXML.N3DSchemaType)
        Sc.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DElement", "Schemas/N3Dv1.N3DElement.xsd", Nothing, CSng(1.0), ""))
        Sc.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.BaseNode", "Schemas/N3Dv1.N3DNode.BaseNode.v1.0.xsd", Nothing, CSng(1.0), ""))
        Sc.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.Connections", "Schemas/N3Dv1.N3DNode.Connections.v1.0.xsd", Nothing, CSng(1.0), ""))
        Schemas.Add(Sc)

        Sc = New N3DXML.N3DSchemaType("N3Dv1.N3DNode.NormalToObjSpace", "Schemas/N3Dv1.N3DNode.NormalToObjSpace.v1.0.xsd", Nothing, CSng(1.0), "")
        Sc.InnerSchemas = New System.Collections.Generic.List(Of N3DXML.N3DSchemaType)
        Sc.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DElement", "Schemas/N3Dv1.N3DElement.xsd", Nothing, CSng(1.0), ""))
        Sc.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.BaseNode", "Schemas/N3Dv1.N3DNode.BaseNode.v1.0.xsd", Nothing, CSng(1.0), ""))
        Sc.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.Connections", "Schemas/N3Dv1.N3DNode.Connections.v1.0.xsd", Nothing, CSng(1.0), ""))
        Schemas.Add(Sc)
    End Sub
End Class
#End Region

End Namespace
