' Turns a bitmap into a bump offset for the current surface point. It samples the brightness of
' four neighbouring pixels around the mapped UV, takes their differences as a gradient, and
' outputs a Point3D built from two directions derived from the surface normal and weighted by that
' gradient. The inherited XYZ2UV node supplies the UV, which is read through a private connection
' so the bitmap input can be driven by hand. The bitmap colour is reduced to a single value by a
' ColorToSingle node. The Color output is replaced by Point3D, so downstream nodes receive a
' vector rather than a colour.
Namespace N3DShader
Public Class BumpBitmap
    Inherits SurfaceBitmap

    ''' <summary>
    ''' Receives the result of GetElaboration; it is not set when no render session or instance is
    ''' available.
    ''' </summary>
    Public ReadOnly Out_Point3D As N3DNode.N3DConnection.Point3D
    ''' <summary>
    ''' Linked to the XYZ2UV output so GetElaboration can still read the mapped UV after
    ''' NodeBitmap.In_Point has been unlinked and is being set by hand.
    ''' </summary>
    Private m_AppoPointF2D As N3DNode.N3DConnection.PointF2D
    ''' <summary>
    ''' Reads the single produced by m_ColorToSingle, that is, the brightness of whichever pixel
    ''' NodeBitmap.In_Point last pointed at.
    ''' </summary>
    Private m_AppoSingle As N3DNode.N3DConnection.Single
    Private m_ColorToSingle As N3DNode.ColorToSingle
    Public Sub New()
        'uso un pointf2d per memorizzare il punto corrente
        m_AppoPointF2D = New N3DNode.N3DConnection.PointF2D(Me)
        ' The bitmap input is cut loose right after this, so this link is the only path by which
        ' the current UV reaches this node.
        m_AppoPointF2D.LinkedConnection = Me.NodeXYZ2UV.Out_PointF2D

        'elimino questo collegamento
        Me.NodeBitmap.In_Point.LinkedConnection = Nothing

        'uso un indice per memorizzare gli indici colore working intensitï¿½ luminosa
        Me.m_ColorToSingle = New N3DNode.ColorToSingle
        ' In GetElaboration, each SetValue on NodeBitmap.In_Point is followed by a read of
        ' m_AppoSingle, and that read pulls the new pixel colour through this converter.
        Me.m_ColorToSingle.In_Color.LinkedConnection = Me.NodeBitmap.Out_Color

        'uso un single per memorizzare l'intensitï¿½ luminosa col indiciato
        m_AppoSingle = New N3DNode.N3DConnection.Single(Me)
        m_AppoSingle.LinkedConnection = Me.m_ColorToSingle.Out_Single


        'preparo questo collegamento di uscita
        Out_Point3D = New N3DNode.N3DConnection.Point3D(Me)
        ' The inherited "Color" output is removed just below, so the node exposes this vector in
        ' place of a colour.
        Me.m_colOutConnection.Add(Me.Out_Point3D, "Point3D", False)
        'tolgo il colore in uscita
        Me.m_colOutConnection.Remove("Color")


        Call modNow3D.Initialize()
        Call Initialize()
    End Sub
    ''' <summary>
    ''' Called from the constructor and from Clear, so the name is restored after every reset.
    ''' </summary>
    Private Sub Initialize()
        Try
            m_Name = "BumpBitmap"
        Catch ex As System.Exception
            Throw New N3DException.Exception(ex)
        End Try
    End Sub
    ''' <summary>
    ''' The base reset runs first; Initialize then puts back the name that the base may have
    ''' cleared.
    ''' </summary>
    Public Overridable Overloads Sub Clear()
        Try
            MyBase.Clear()
            Call Initialize()
        Catch ex As System.Exception
            Throw New N3DException.Exception(ex)
        End Try
    End Sub
    ''' <summary>
    ''' The node's own connections and the ColorToSingle node are released only on the first
    ''' explicit dispose. The base Dispose is called on every call.
    ''' </summary>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If Not Me.m_Disposed Then
            If disposing Then
                Me.m_AppoPointF2D.Dispose()
                Me.m_AppoSingle.Dispose()
                Me.m_ColorToSingle.Dispose()
                Me.Out_Point3D.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
        Me.m_Disposed = True
    End Sub

    ''' <summary>
    ''' Samples are clamped to the 0..1 UV range. At an edge, the outer neighbour is therefore the
    ''' point itself, and the difference spans only one pixel instead of two.
    ''' </summary>
    Public Overrides Sub GetElaboration()

        Dim Point As PointF2D
        Point = Me.m_AppoPointF2D.GetValue

        ' trovo la dimensione dei pixel nell'immagine
        Dim IBitmap As System.Drawing.Size = Me.NodeBitmap.Size
        Dim IPixel As PointF2D
        ' One pixel step in UV space. For a 256 x 128 bitmap this is 1/255 ≈ 0.0039 across and
        ' 1/127 ≈ 0.0079 down, so the neighbours land on adjacent pixels.
        IPixel = New PointF2D(1 / (IBitmap.Width - 1), 1 / (IBitmap.Height - 1))

        'Leggo i valori nei punti adiacenti x poi y e poi trovo il gradiente
        Dim IntBefW, IntAftW As Single
        Dim IntBefH, IntAftH As Single

        ' Order matters here: each sample must be read before the next SetValue overwrites the
        ' shared input.
        Me.NodeBitmap.In_Point.SetValue(New PointF2D(QuickMax(Point.X - IPixel.X, 0), Point.Y))
        IntBefW = Me.m_AppoSingle.GetValue
        Me.NodeBitmap.In_Point.SetValue(New PointF2D(QuickMin(Point.X + IPixel.X, 1), Point.Y))
        IntAftW = Me.m_AppoSingle.GetValue

        Me.NodeBitmap.In_Point.SetValue(New PointF2D(Point.X, QuickMin(Point.Y + IPixel.Y, 1)))
        IntAftH = Me.m_AppoSingle.GetValue
        Me.NodeBitmap.In_Point.SetValue(New PointF2D(Point.X, QuickMax(Point.Y - IPixel.Y, 0)))
        IntBefH = Me.m_AppoSingle.GetValue

        ' The signs differ between the axes. dU is the lower-X sample minus the higher-X one,
        ' while dV is the higher-Y sample minus the lower-Y one. For example, samples of 0.6 left
        ' and 0.4 right give dU = 0.2, and equal up and down samples give dV = 0.
        Dim dU As Single = IntBefW - IntAftW
        Dim dV As Single = IntAftH - IntBefH

        'recupero la renderSession
        Dim RenderSession As RenderSession = Me.NodeNormalToObjSpace.In_RenderSession.GetValue
        ' Without a session or an instance there is no normal to work from, so the method returns
        ' without setting Out_Point3D.
        If RenderSession Is Nothing Then Exit Sub
        If RenderSession.Instance Is Nothing Then Exit Sub

        'recupero la normale
        Dim MyN As Point3D = RenderSession.NOld
        ' NOld is normalized first so the length of the stored normal does not scale the output.
        MyN.Normalize()
        'recupero il punto e la normale nello spazio locale
        Dim Loc_N As Point3D = RenderSession.Instance.Get_OriginNormal(MyN)
        'Trovo la U tangente
        Dim MyTG As Point3D = Point3D.Get_UVector(Loc_N, 0)

        ' This product is built in local space, where Get_UVector took the normal. It is then
        ' carried back to world space so that it can be combined with MyN, which was never
        ' converted.
        Dim TBhX As Point3D = Loc_N * MyTG
        'porto la normale sullo spazio mondiale
        TBhX = RenderSession.Instance.Get_TransformNormal(TBhX)

        'ora calcolo quanto per quanto ruotare la MyN verso Z
        Dim vBvN As Point3D = MyN * TBhX
        'ruoto la normale
        Dim OutPoint3D As Point3D = (vBvN * dU) - (TBhX * dV)

        ' The output is the weighted sum vBvN*dU - TBhX*dV, not a normal. A flat area, where dU =
        ' dV = 0, yields the zero vector.
        Me.Out_Point3D.SetValue(OutPoint3D)

    End Sub
    ''' <summary>
    ''' Two entries are added, 1.1 first and then 1.0. Each lists the element, base node and
    ''' connections schemas, plus the SurfaceBitmap schema of the matching version under the prefix
    ''' "sb".
    ''' </summary>
    Public Overrides Sub SetSchemas(ByVal Schemas As System.Collections.Generic.List(Of N3DXML.N3DSchemaType))
        Dim SubSchema As N3DXML.N3DSchemaType
        Dim MySchema As N3DXML.N3DSchemaType

        'schema versione 1.1
        SubSchema = New N3DXML.N3DSchemaType("N3Dv1.N3DShader.BumpBitmap", "Schemas/N3Dv1.N3DShader.BumpBitmap.v1.1.xsd", Nothing, 1.1, "")
        'schemi comuni
        SubSchema.InnerSchemas = New System.Collections.Generic.List(Of N3DXML.N3DSchemaType)

        MySchema = New N3DXML.N3DSchemaType("N3Dv1.N3DElement", "Schemas/N3Dv1.N3DElement.xsd", Nothing, 1.0, "")
        SubSchema.InnerSchemas.Add(MySchema)
        MySchema = New N3DXML.N3DSchemaType("N3Dv1.N3DNode.BaseNode", "Schemas/N3Dv1.N3DNode.BaseNode.v1.0.xsd", Nothing, 1.0, "bn")
        SubSchema.InnerSchemas.Add(MySchema)
        MySchema = New N3DXML.N3DSchemaType("N3Dv1.N3DNode.Connections", "Schemas/N3Dv1.N3DNode.Connections.v1.0.xsd", Nothing, 1.0, "")
        SubSchema.InnerSchemas.Add(MySchema)

        'Subportion
        MySchema = New N3DXML.N3DSchemaType("N3Dv1.N3DShader.SurfaceBitmap", "Schemas/N3Dv1.N3DShader.SurfaceBitmap.v1.1.xsd", Nothing, 1.1, "sb")
        SubSchema.InnerSchemas.Add(MySchema)

        Schemas.Add(SubSchema)

        'schema versione 1.0
        SubSchema = New N3DXML.N3DSchemaType("N3Dv1.N3DShader.BumpBitmap", "Schemas/N3Dv1.N3DShader.BumpBitmap.v1.0.xsd", Nothing, 1.0, "")
        'schemi comuni
        SubSchema.InnerSchemas = New System.Collections.Generic.List(Of N3DXML.N3DSchemaType)

        MySchema = New N3DXML.N3DSchemaType("N3Dv1.N3DElement", "Schemas/N3Dv1.N3DElement.xsd", Nothing, 1.0, "")
        SubSchema.InnerSchemas.Add(MySchema)
        MySchema = New N3DXML.N3DSchemaType("N3Dv1.N3DNode.BaseNode", "Schemas/N3Dv1.N3DNode.BaseNode.v1.0.xsd", Nothing, 1.0, "bn")
        SubSchema.InnerSchemas.Add(MySchema)
        MySchema = New N3DXML.N3DSchemaType("N3Dv1.N3DNode.Connections", "Schemas/N3Dv1.N3DNode.Connections.v1.0.xsd", Nothing, 1.0, "")
        SubSchema.InnerSchemas.Add(MySchema)

        'Subportion
        MySchema = New N3DXML.N3DSchemaType("N3Dv1.N3DShader.SurfaceBitmap", "Schemas/N3Dv1.N3DShader.SurfaceBitmap.v1.0.xsd", Nothing, 1.0, "sb")
        SubSchema.InnerSchemas.Add(MySchema)

        Schemas.Add(SubSchema)

    End Sub

    Protected Overrides Sub SetWriterMainTag(ByVal v_MainElementTag As String, ByVal v_MainElementPrefix As String, ByVal v_MainElementNS As String, ByVal v_XSITypeValue As String, ByVal v_XSITypePrefix As String, ByVal v_MainElementWriteClass As Boolean)
        ' The arguments are ignored; the node is always written as an "n3dnode" element with the
        ' fixed type "nt:n3dsurfacebmp".
        MyBase.SetWriterMainTag("n3dnode", "bn", "N3Dv1.N3DNode.BaseNode", "nt:n3dsurfacebmp", "nt", True)
    End Sub
End Class
End Namespace
