Namespace N3DShader
Partial Public Class Noise3DCompiled
    Inherits N3DNode.BaseNode

    ''' <summary>
    ''' Outputs a grey colour from seeded 3D gradient noise at the object-space shading point.
    ''' </summary>
    Public ReadOnly Out_Color As N3DNode.N3DConnection.Color

    Private m_RenderSession As N3DNode.N3DConnection.RenderSession

    Public Sub New()
        'preparo gli ingressi

        Me.m_RenderSession = New N3DNode.N3DConnection.RenderSession(Nothing)
        ' The session connection is created with no owner node.
        Me.m_colInConnection.Add(Me.m_RenderSession, "RenderSession", False)

        'preparo le uscite
        Me.Out_Color = New N3DNode.N3DConnection.Color(Me)
        Me.m_colOutConnection.Add(Me.Out_Color, "Color", False)
        Call modNow3D.Initialize()
        Call Initialize()
    End Sub
    ''' <summary>
    ''' The defaults of N3DNode.Noise3D: 256 wavelets, its seed and a pattern of 200. Recalc builds
    ''' the tables that Get_Noise reads.
    ''' </summary>
    Private Sub Initialize()
        Try
            Me.m_Name = "Noise3DCompiled"
            Me.m_In_Resolution = 256
            Me.m_In_Seed = -1515149170
            Me.m_In_Pattern = 200.0!
            Call Me.Recalc()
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
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If Not Me.m_Disposed Then
            If disposing Then
                Me.Out_Color.Dispose()
                Me.m_RenderSession.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
        Me.m_Disposed = True
    End Sub
    Public Overrides Sub GetElaboration()
        'In base al valore di uscita imposto il valore a tutti i collegamenti
        Me.Out_Color.SetValue(Me.GetElaboration_NodeSingleToColor)
    End Sub
    Private Function GetElaboration_NodeSingleToColor() As N3DColor.ColorF
        'trovo il valore da calcolare
        Dim iValue As Single = Me.NodeNoise3D_GetValue()
        Return New N3DColor.ColorF(iValue)
    End Function
    Private Function NodeNoise3D_GetValue() As Single
        Dim P As Point3D = Me.In_P_GetValue
        'Calcolo il valore di noise
        Dim pattern As Single = Me.Get_Noise(Me.m_In_Pattern, P.X, P.Y, P.Z)
        'lo porto in un range da 0 a 1 da +o- 1.41
        pattern = (pattern + 1.0!) * 0.5!
        ' No clamp is applied here. Get_Noise scales by 1.5, so a raw 1.2 becomes 1.1.
        Return pattern
    End Function
    Private Function In_P_GetValue() As Point3D
        Dim value As New Point3D
        'recupero la renderSession
        Dim RenderSession As RenderSession = Me.m_RenderSession.GetValue
        ' Without a session or instance, the noise is taken at a default-constructed Point3D.
        If RenderSession Is Nothing Then Return value
        If RenderSession.Instance Is Nothing Then Return value
        'in base allo spazio del punto recupero il punto come punto"locale"
        value = RenderSession.Instance.Get_OriginPoint(RenderSession.P)
        Return value
    End Function

    Private N3DPermutation() As Integer
    Private N3DWavelet() As Point3D

    Private Out_Single As Single
    Private In_P As Point3D

    Private m_In_Resolution As Integer
    Private m_In_Seed As Integer
    Private m_In_Pattern As Single

    Private m_iResolution As Integer

    ''' <summary>
    ''' Recalc must run before Get_Noise, because it fills both tables and sets m_iResolution, which
    ''' Get_Noise uses as its period.
    ''' </summary>
    Private Sub Recalc()
        Dim i1, Px, Py, Pz As Integer
        Dim fLength As Single
        Dim iRand(2) As Single
        'salvo il dato locale
        m_iResolution = m_In_Resolution

        Px = m_iResolution

        ' The tables hold 2*Px+3 entries so the wrap copy fits. Px = 16 gives 35 entries, and the
        ' copy writes up to index 33.
        ReDim N3DPermutation(Px + Px + 2)
        ReDim N3DWavelet(Px + Px + 2)
        ' A negative argument reseeds Rnd, so one seed always gives the same tables, and 5 and -5
        ' give the same result. A seed of 0 passes 0, which returns the last number without
        ' reseeding.
        fLength = Rnd(-System.Math.Abs(m_In_Seed))

        'ciclo per ogni wavelet
        For i1 = 0 To Px - 1
            ' Candidates outside the unit sphere are drawn again, so the directions are not biased
            ' toward the cube corners.
            Do
                'genero casualmente un vettore
                For Py = 0 To 2
                    ' Each component lies between -1 and 1, because Px cancels out.
                    iRand(Py) = (Rnd() * (Px + Px) - Px) / Px
                Next
                'controllo che sia meno lungo di 1
                fLength = iRand(0) * iRand(0) + iRand(1) * iRand(1) + iRand(2) * iRand(2)
            Loop Until fLength <= 1
            'e lo porto a 1
            fLength = System.Math.Sqrt(fLength)
            N3DWavelet(i1).X = iRand(0) / fLength
            N3DWavelet(i1).Y = iRand(1) / fLength
            N3DWavelet(i1).Z = iRand(2) / fLength
            'prossimo wavelet
        Next

        For i1 = 0 To Px - 1
            N3DPermutation(i1) = i1
        Next

        'do un permutamento random
        i1 = Px - 1
        Do While i1 > 0
            Py = N3DPermutation(i1)
            ' Int truncates, so Pz falls in 0..Px-1.
            Pz = Int(Rnd() * Px)
            N3DPermutation(i1) = N3DPermutation(Pz)
            N3DPermutation(Pz) = Py
            i1 = i1 - 1
        Loop

        'wrap around
        For i1 = 0 To Px + 1
            N3DPermutation(Px + i1) = N3DPermutation(i1)
            N3DWavelet(Px + i1) = N3DWavelet(i1)
        Next

        'e per concludere risisto il generatore
        Randomize()

    End Sub
    Private Function Get_Noise(ByVal lPattern As Single, ByVal PX As Single, ByVal PY As Single, ByVal PZ As Single) As Single
        Dim px0, px1 As Integer
        Dim py0, py1 As Integer
        Dim pz0, pz1 As Integer
        Dim pu, pv As Single
        Dim n0, n1 As Single
        Dim b00, b10, b01, b11 As Integer
        Dim b1, b2 As Single
        Dim qu, rv, rw As Single
        Dim qnv, qnu, qnw As Single
        Dim sx, sy, sz As Single
        Dim i As Integer
        Dim j As Integer
        Dim fTx, fTy, fTz As Single
        'di default il periodo di ripetizione del noise la
        '   grandezza di una wavelet (periodicitï¿½)
        Dim iPeriod As Integer = m_iResolution

        'ora il conto
        'X
        fTx = PX / lPattern + 10000.0!
        If fTx < 0 Then fTx = -fTx
        px0 = Fix(fTx) Mod iPeriod
        px1 = (px0 + 1) Mod iPeriod
        qu = fTx - Fix(fTx)
        qnu = qu - 1.0!

        'Y
        fTy = PY / lPattern + 10000.0!

        If fTy < 0 Then fTy = -fTy
        py0 = Fix(fTy) Mod iPeriod
        py1 = (py0 + 1) Mod iPeriod
        rv = fTy - Fix(fTy)
        qnv = rv - 1.0!

        fTz = PZ / lPattern + 10000.0!
        If fTz < 0 Then fTz = -fTz
        pz0 = Fix(fTz) Mod iPeriod
        pz1 = (pz0 + 1) Mod iPeriod
        rw = fTz - Fix(fTz)
        qnw = rw - 1.0!

        'trovo gli indici
        i = N3DPermutation(px0)
        j = N3DPermutation(px1)
        b00 = N3DPermutation(i + py0)
        b10 = N3DPermutation(j + py0)
        b01 = N3DPermutation(i + py1)
        b11 = N3DPermutation(j + py1)

        ' These are smoothstep weights, 3t² - 2t³. For example, t = 0.25 gives 0.15625.
        sx = qu * qu * (3 - 2 * qu)
        sy = rv * rv * (3 - 2 * rv)
        sz = rw * rw * (3 - 2 * rw)

        'calcolo il punto piï¿½ vicino interpolato
        b1 = qu * (N3DWavelet(b00 + pz0).X) + rv * (N3DWavelet(b00 + pz0).Y) + rw * (N3DWavelet(b00 + pz0).Z)
        b2 = qnu * (N3DWavelet(b10 + pz0).X) + rv * (N3DWavelet(b10 + pz0).Y) + rw * (N3DWavelet(b10 + pz0).Z)
        pu = b1 + sx * (b2 - b1)

        b1 = qu * (N3DWavelet(b01 + pz0).X) + qnv * (N3DWavelet(b01 + pz0).Y) + rw * (N3DWavelet(b01 + pz0).Z)
        b2 = qnu * (N3DWavelet(b11 + pz0).X) + qnv * (N3DWavelet(b11 + pz0).Y) + rw * (N3DWavelet(b11 + pz0).Z)
        pv = b1 + sx * (b2 - b1)

        n0 = pu + sy * (pv - pu)

        'calcolo il punto piï¿½ vicino interpolato
        b1 = qu * (N3DWavelet(b00 + pz1).X) + rv * (N3DWavelet(b00 + pz1).Y) + qnw * (N3DWavelet(b00 + pz1).Z)
        b2 = qnu * (N3DWavelet(b10 + pz1).X) + rv * (N3DWavelet(b10 + pz1).Y) + qnw * (N3DWavelet(b10 + pz1).Z)
        pu = b1 + sx * (b2 - b1)

        b1 = qu * (N3DWavelet(b01 + pz1).X) + qnv * (N3DWavelet(b01 + pz1).Y) + qnw * (N3DWavelet(b01 + pz1).Z)
        b2 = qnu * (N3DWavelet(b11 + pz1).X) + qnv * (N3DWavelet(b11 + pz1).Y) + qnw * (N3DWavelet(b11 + pz1).Z)
        pv = b1 + sx * (b2 - b1)

        n1 = pu + sy * (pv - pu)
        ' Blends the two z planes, then scales the result by 1.5.
        Return 1.5 * (n0 + sz * (n1 - n0))
    End Function
End Class
End Namespace
