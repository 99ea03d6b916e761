Option Strict On
Option Explicit On

Namespace N3DShape.Primitive
''' <summary>
''' Cone whose base circle has radius 2000 at Y = -2000 and whose apex is at Y = 2000. Details is
''' the number of base points.
''' </summary>
Public Class Cone
    Inherits Mesh

#Region " Membri "
    Private m_Details As Integer
    Private m_NumFascia As Integer                                      'numero delle fascie
    Private m_NumParal As Integer                                       'numero dei paralleli
    Private m_lAngResPrimitives As Integer                              'risoluzione
    Private Const cstStartDimension As Integer = 2000                   'dimensione iniziale
    Private Const cstResPrimitives As Integer = 100
#End Region


#Region " Costruttore "
    Public Sub New()
        Me.New(16)
    End Sub

    Public Sub New(ByVal v_Details As Integer)
        MyBase.New()
        m_Name = "Cone"
        Me.Details = v_Details
    End Sub
#End Region


#Region " Proprieta "
    Public Property Details() As Integer
        Get
            Details = m_Details
        End Get
        Set(ByVal NewValue As Integer)
            ' Every assignment rebuilds the mesh, including one from the constructor or from XML.
            m_Details = Clamp(NewValue, 3, 65536)
            BuildCone(m_Details)
        End Set
    End Property
#End Region


#Region " Metodi "
    Private Sub BuildCone(ByVal v_Details As Integer)
        ' The name is kept across MyBase.Clear.
        Dim l_Name As String = m_Name
        Dim i As Integer                                        'variabile contatore
        Dim IV_TOP As Integer                                   'indice vertice apice
        Dim IV_BASE As Integer                                  'indice vertici base
        Dim VertArray() As Single                               'array temporaneo per i vertici
        Dim IndexVert() As Integer                              'array temporaneo per gli indici
        Dim k As Integer                                        'variabile per l'indicizzazione dell'indice (IndexVert)
        Dim v As Integer                                        'variabile per l'indicizzazione dell'indice (VertArray)
        Dim MaxAng As Integer                                   'angolo massimo
        Dim Step_Angle As Single                                'passo
        MyBase.Clear()
        m_Name = l_Name
        m_lAngResPrimitives = 1
        m_NumFascia = 0
        m_NumParal = 0
        ' Stopping at 35999 keeps angle 36000 out, so the first base point is not repeated.
        MaxAng = 35999                                          'angolo massimo
        Step_Angle = CSng(36000) / v_Details                    'calcolo il passo
        Dim iAng As Single
        ' This loop and the vertex loop step identically, so m_NumParal equals the number of base
        ' points written. At Details 16 the step is 2250, giving 16 points.
        For iAng = 0 To MaxAng Step Step_Angle                  'genero l'array di punti della base
            m_NumParal = m_NumParal + 1
        Next iAng
        v = 0
        ' Vertex layout: 0 is the base centre, 1 to m_NumParal is the ring, and m_NumParal + 1 is
        ' the apex. Each vertex takes three Singles.
        ReDim VertArray(v + 2)
        VertArray(v) = 0.0#                                     'inserisco nella prima casella il valore X relativo al centro della base
        VertArray(v + 1) = -cstStartDimension                   'inserisco nella prima casella il valore Y relativo al centro della base
        VertArray(v + 2) = 0.0#                                 'inserisco nella prima casella il valore Z relativo al centro della base
        v = v + 3
        For iAng = 0 To MaxAng Step Step_Angle                  'genero l'array di punti della base
            If v + 2 > VertArray.Length - 1 Then
                ReDim Preserve VertArray((v + 2) * 2)
            End If
            ' CInt rounds a fractional angle to a whole value before N3DSin.
            VertArray(v) = CSng(-cstStartDimension * modNow3D.N3DSin(CInt(iAng * m_lAngResPrimitives))) 'Valore X dell'i-esimo punto della base
            VertArray(v + 1) = -cstStartDimension               'Valore Y dell'i-esimo punto della base
            VertArray(v + 2) = cstStartDimension * modNow3D.N3DCos(CInt(iAng * m_lAngResPrimitives)) 'Valore Z dell'i-esimo punto della base
            v = v + 3
        Next iAng
        ' Drops the spare growth slots and leaves exactly room for the apex.
        ReDim Preserve VertArray(v + 2)
        VertArray(v) = 0.0#                                     'inserisco il valore X relativo all'apice
        VertArray(v + 1) = cstStartDimension                    'inserisco il valore Y relativo all'apice
        VertArray(v + 2) = 0.0#                                 'inserisco il valore Z relativo all'apice
        v = v + 3
        'inserisco i vertici aggiungendoli a tutti i parametri esistenti
        Me.Add_Vertices(VertArray)
        IV_TOP = Me.VerticesCount - 1
        ReDim IndexVert(-1)                                     'inizializzo l'array
        k = 0
        ' Each record is four integers: a 3 followed by three vertex indices. The base is a fan of
        ' triangles (i, i + 1, centre).
        For i = 1 To m_NumParal - 1                             'genero i dati (per indici e vertici)
            'dimensionamento dinamico
            If k + 3 > IndexVert.Length - 1 Then
                'effettuo il ridimensionamento (in modo aggressivo per migliorare le prestazioni)
                ReDim Preserve IndexVert((k + 3) * 2)
            End If
            'definisco gli indici
            IndexVert(k) = 3
            IndexVert(k + 1) = i
            IndexVert(k + 2) = i + 1
            IndexVert(k + 3) = 0
            k = k + 4
        Next i
        ' This closing triangle joins the last ring point back to the first.
        ReDim Preserve IndexVert(k + 3)                         'ridimensiono per la variabile statica
        IndexVert(k) = 3
        IndexVert(k + 1) = 0
        IndexVert(k + 2) = m_NumParal
        IndexVert(k + 3) = 1
        k = k + 4                                               'calcolo l'indice della base
        ' k / 4 is the number of base triangles, m_NumParal, so IV_BASE is the last base polygon.
        ' At Details 16 it is 15.
        IV_BASE = CInt(k / 4) - 1                               'contorno completo
        ' Side triangles from the apex to each pair of neighbouring ring points.
        For i = 1 To m_NumParal - 1                             'genero i parametri per i lati laterali
            ReDim Preserve IndexVert(k + 3)                     'dimensionamento dinamico
            'definisco gli indici
            IndexVert(k) = 3
            IndexVert(k + 1) = IV_TOP
            IndexVert(k + 2) = i + 1
            IndexVert(k + 3) = i
            k = k + 4
        Next i
        ' This closes the side strip between the last ring point and the first.
        ReDim Preserve IndexVert(k + 3)                         'ridimensiono per la variabile statica
        IndexVert(k) = 3
        IndexVert(k + 1) = 1
        IndexVert(k + 2) = m_NumParal
        IndexVert(k + 3) = IV_TOP
        k = k + 4
        'converte gli array appena creati negli elementi binari del bp
        Me.Add_Poligons(IndexVert, 0)
        'chiudo la base e le facciate laterali
        Get_Surface(0, IV_BASE)
        Get_Surface(IV_BASE + 1, -1)
        'svuoto gli array e limo i riferimenti
        VertArray = Nothing                                     'array dei vertici
        IndexVert = Nothing                                     'array degli indici
    End Sub

    Public Overrides Sub SetSchemas(ByVal Schemas As System.Collections.Generic.List(Of N3DXML.N3DSchemaType))
        Dim st As N3DXML.N3DSchemaType = New N3DXML.N3DSchemaType("N3Dv1.N3DShape.Primitive.Cone", "Schemas/N3Dv1.N3DShape.Primitive.Cone.v1.0.xsd", Nothing, 1, "")
        st.InnerSchemas = New System.Collections.Generic.List(Of N3DXML.N3DSchemaType)
        st.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DElement", "Schemas/N3Dv1.N3DElement.xsd", Nothing, 1, ""))
        st.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.BaseNode", "Schemas/N3Dv1.N3DNode.BaseNode.v1.0.xsd", Nothing, 1, ""))
        st.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.Connection.Shape", "Schemas/N3Dv1.N3DNode.Connection.Shape.v1.0.xsd", Nothing, 1, ""))
        st.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.Connections", "Schemas/N3Dv1.N3DNode.Connections.v1.0.xsd", Nothing, 1, ""))
        st.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DShape.BaseShape", "Schemas/N3Dv1.N3DShape.BaseShape.v1.0.xsd", Nothing, 1, ""))

        Schemas.Add(st)
    End Sub

    Friend Overrides Sub WriteAttributes(ByRef Attributes As N3DXML.N3DXMLAttributes)
        MyBase.WriteAttributes(Attributes)
        ' The same culture is used for writing and reading, so the number round-trips.
        Attributes.Add(New N3DXML.N3DXMLAttribute("details", Me.m_Details.ToString(g_EngCultureInfo)))
    End Sub

    Friend Overrides Sub ReadAttributes(ByRef Attributes As N3DXML.N3DXMLAttributes)
        ' A missing attribute keeps the current Details. Int32.Parse throws on text that is not a
        ' number, and out-of-range values are clamped by the setter.
        Dim strDetails As String = Attributes.Read("details", False)
        If Not strDetails Is Nothing Then
            ' Details is applied before the base attributes because its setter rebuilds the mesh
            ' through MyBase.Clear, which would otherwise run after them.
            Me.Details = Int32.Parse(strDetails, g_EngCultureInfo)
        End If

        MyBase.ReadAttributes(Attributes)
    End Sub
#End Region

End Class

''' <summary>
''' Cube with eight corners at plus or minus 2000 and six quad faces.
''' </summary>
Public Class Cube
    Inherits Mesh

#Region " Membri "
    Private Shared m_NumFascia As Integer                                      'numero delle fascie
    Private Shared m_NumParal As Integer                                       'numero dei paralleli
    Private Shared m_lAngResPrimitives As Integer                              'risoluzione
    Private Const cstStartDimension As Integer = 2000                   'dimensione iniziale
    Private Const cstResPrimitives As Integer = 100
#End Region

#Region " Costruttore "
    Public Sub New()
        MyBase.New()
        m_Name = "Cube"
        Me.BuildCube()
    End Sub
#End Region


#Region " Metodi "
    Private Sub BuildCube()
        Dim l_Name As String = m_Name

        MyBase.Clear()
        m_Name = l_Name
        m_lAngResPrimitives = 1
        'apertura e inserimento dei punti di controllo per il disegno del cubo
        'In - Anti Oraria dal basso (senso orario per l'osservatore asse -Z)
        Add_Vertex(-cstStartDimension, -cstStartDimension, cstStartDimension)                       '0)
        Add_Vertex(cstStartDimension, -cstStartDimension, cstStartDimension)                        '1)
        Add_Vertex(cstStartDimension, cstStartDimension, cstStartDimension)                         '2)
        Add_Vertex(-cstStartDimension, cstStartDimension, cstStartDimension)                        '3)
        'Out - Anti Oraria dal basso (senso orario per l'osservatore asse -Z)
        Add_Vertex(-cstStartDimension, -cstStartDimension, -cstStartDimension)                      '4)
        Add_Vertex(cstStartDimension, -cstStartDimension, -cstStartDimension)                       '5)
        Add_Vertex(cstStartDimension, cstStartDimension, -cstStartDimension)                        '6)
        Add_Vertex(-cstStartDimension, cstStartDimension, -cstStartDimension)                       '7)
        'chiusura ed inserimento dei piani
        Add_Poligon4Edge(0, 1, 2, 3)
        Add_Poligon4Edge(5, 4, 7, 6)
        Add_Poligon4Edge(1, 0, 4, 5)
        Add_Poligon4Edge(7, 3, 2, 6)
        Add_Poligon4Edge(1, 5, 6, 2)
        Add_Poligon4Edge(4, 0, 3, 7)
    End Sub
#End Region

End Class
End Namespace
