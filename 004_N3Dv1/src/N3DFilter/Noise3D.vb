Imports N3Dv1.N3DElement
Imports N3Dv1.N3DNode


Namespace N3DFilter


    ''' <summary>
    ''' Gradient lattice noise: random unit vectors on a lattice, mixed by a shuffled index table
    ''' and smoothed per axis. The result goes to the "OutSingle" connection.
    ''' </summary>
    Public Class Noise3D : Inherits BaseFilter

        'Seme per il rando
        Private m_Seed As Integer
        ''' <summary>
        ''' Both tables hold 2 * Resolution + 3 entries; the upper part copies the lower so summed
        ''' indexes need no second wrap.
        ''' </summary>
        Private N3DPermutation() As Single
        Private N3DWavelet() As Point3D

        Private m_OutSingle As N3DConnection.Single
        Private m_InResolution As N3DConnection.Single


#Region " Class Initialization and Termination "


        Public Sub New()

            modNow3D.Initialize()
            Initialize()

        End Sub

        Private Sub Initialize()

            Try

                m_Name = "Noise"

                m_OldKey = Me.m_Name 'Assegnazione nome dell'oggetto alla chiave
                MyBase.m_strKey = Me.m_Name

                m_Index = -1

                ' A fixed negative default seed, so every new instance builds the same tables.
                m_Seed = -1515149170

                ' Connections must exist before Resolution is set, since its setter writes
                ' m_InResolution and Recalc reads it back.
                m_OutSingle = New N3DConnection.Single(Me)
                Me.m_colOutConnection.Add(m_OutSingle, "OutSingle")

                m_InResolution = New N3DConnection.Single(Me)
                Me.m_colInConnection.Add(m_InResolution, "InResolution")

                ' Setting Resolution builds the tables that Get_Noise needs. Resolution must be at
                ' least 2, because indexes are taken Mod (Resolution - 1).
                Me.Resolution = 256

            Catch ex As Exception

                Throw New N3DException.Exception(ex)

            End Try

        End Sub


        Public Overridable Overloads Sub Clear()

            Try

                MyBase.Clear()
                Initialize()

            Catch ex As Exception

                Throw New N3DException.Exception(ex)

            End Try

        End Sub

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)

            If m_Disposed = False Then

                If disposing Then

                    'Membri Gestiti
                    Me.N3DPermutation = Nothing
                    Me.N3DWavelet = Nothing

                End If

                'Membri non gestiti


                '-------------------
                Me.N3DPermutation = Nothing
                Me.N3DWavelet = Nothing

            End If

            MyBase.Dispose(disposing)
            m_Disposed = True

        End Sub


#End Region

#Region "Proprietà"


        Public Property Seed() As Integer
            Get
                Return Me.m_Seed
            End Get
            Set(ByVal Value As Integer)


                ' Positive seeds are stored negated, so Seed = 5 later reads -5 and gives the same
                ' tables as -5.
                If Value > 0 Then
                    Value = -Value
                End If

                If Not (Me.m_Seed = Value) Then
                    Me.m_Seed = Value
                    Me.Recalc()
                End If

            End Set
        End Property

        Public Property Resolution() As Integer
            Get

                Return CInt(m_InResolution.GetValue())

            End Get
            Set(ByVal Value As Integer)

                ' Every assignment rebuilds both tables, even when the value is unchanged.
                Me.m_InResolution.SetValue(Value)
                Me.Recalc()

            End Set
        End Property

#End Region


        Public Overrides Sub GetElaboration(ByRef r_RenderSession As RenderSession)


            Dim p As Point3D

            p = r_RenderSession.Instance.Get_OriginPoint(r_RenderSession.P)

            Dim fValue As Single

            ' Dividing by 200 makes one lattice cell span 200 units of the point's coordinates.
            fValue = Me.Get_Noise(200, p.X, p.Y, p.Z)

            'Scala -1, 1 in 0,1
            fValue = (fValue + 1) * 0.5F

            ' No clamp is applied, so noise outside -1..1 is published outside 0..1.
            Me.m_OutSingle.SetValue(fValue)


        End Sub

        'La funzione elabora il rumore e lo restituisce in base alle coordinate della pelle
        ''' <summary>
        ''' Random function
        ''' </summary>
        ''' <param name="lPattern">N/A</param>
        ''' <param name="PX">N/A</param>
        ''' <param name="PY">N/A</param>
        ''' <param name="PZ">N/A</param>
        Private Function Get_Noise(ByVal lPattern As Single, ByVal PX As Single, ByVal PY As Single, ByVal PZ As Single) As Single

            ' Returns 1.5 times the smoothed blend of the eight corner contributions, with no
            ' clamp.
            Dim Value1 As Single
            Dim Value2 As Single

            Dim B0 As Integer
            Dim B1 As Integer
            Dim B00 As Integer
            Dim B10 As Integer
            Dim B01 As Integer
            Dim B11 As Integer

            Dim Value3 As Single
            Dim Value4 As Single

            'Coordinate Transformation
            Dim PNX As Single
            Dim PNY As Single
            Dim PNZ As Single

            'Sub Quadrant for Point
            Dim i0 As Integer
            Dim i1 As Integer
            Dim J0 As Integer
            Dim J1 As Integer
            Dim K0 As Integer
            Dim K1 As Integer

            Dim PVX As Single
            Dim PVY As Single
            Dim PVZ As Single
            Dim PNNX As Single
            Dim PNNY As Single
            Dim PNNZ As Single
            Dim stmpX As Single
            Dim stmpY As Single
            Dim stmpZ As Single
            Dim sx As Single
            Dim sY As Single

            'Resolution of Noise
            Dim Resol As Integer = Me.Resolution

            'Coordinate Transformation in the range 0..Resol-1
            PNNX = PX / lPattern + 10000
            ' Example with Resolution 256: PX = 300 gives 300 / 200 + 10000 = 10001.5, so i0 =
            ' 10001 Mod 255 = 56, i1 = 57, PVX = 0.5 and PNX = -0.5. Negative sums are mirrored.
            If PNNX < 0 Then
                PNNX = -PNNX
            End If
            If PNNX > 2.147483647E+9F Then
                i0 = CInt(modCommons.ModSingle(Fix(PNNX), Resol - 1))
                i1 = CInt(modCommons.ModSingle((i0 + 1), Resol - 1))
            Else
                i0 = CInt(CSng(Fix(PNNX) Mod (Resol - 1)))
                i1 = CInt((i0 + 1) Mod (Resol - 1))
            End If
            ' PVX is the offset from the near lattice node, in 0..1; PNX is the offset from the
            ' far one, in -1..0.
            PVX = PNNX - Fix(PNNX)
            PNX = PVX - 1


            'Coordinate Transformation in the range 0..Resol-1
            PNNY = PY / lPattern + 10000
            If PNNY < 0 Then
                PNNY = -PNNY
            End If
            If PNNY > 2.147483647E+9F Then
                J0 = CInt(modCommons.ModSingle(Fix(PNNY), Resol - 1))
                J1 = CInt(modCommons.ModSingle((J0 + 1), Resol - 1))
            Else
                J0 = CInt(CSng(Fix(PNNY) Mod (Resol - 1)))
                J1 = CInt((J0 + 1) Mod (Resol - 1))
            End If
            PVY = PNNY - Fix(PNNY)
            PNY = PVY - 1

            'Coordinate Transformation in the range 0..Resol-1
            PNNZ = PZ / lPattern + 10000
            If PNNZ < 0 Then
                PNNZ = -PNNZ
            End If
            If PNNZ > 2.147483647E+9F Then
                K0 = CInt(modCommons.ModSingle(Fix(PNNZ), Resol - 1))
                K1 = CInt(modCommons.ModSingle((K0 + 1), Resol - 1))
            Else
                K0 = CInt(CSng(Fix(PNNZ) Mod (Resol - 1)))
                K1 = CInt((K0 + 1) Mod (Resol - 1))
            End If

            PVZ = PNNZ - Fix(PNNZ)
            PNZ = PVZ - 1


            'Calculate the hash node for every sub quadrant
            B0 = CInt(Me.N3DPermutation(i0))
            ' Sums such as B0 + J0 and B00 + K0 can exceed Resolution, which the doubled tables
            ' absorb.
            B1 = CInt(Me.N3DPermutation(i1))
            B00 = CInt(Me.N3DPermutation(B0 + J0))
            B10 = CInt(Me.N3DPermutation(B1 + J0))
            B01 = CInt(Me.N3DPermutation(B0 + J1))
            B11 = CInt(Me.N3DPermutation(B1 + J1))

            'Coordinate Smoothing
            stmpX = PVX * PVX * (3 - 2 * PVX)
            ' Smoothing is 3t² - 2t³, with zero slope at 0 and 1 so neighbouring cells join
            ' smoothly; t = 0.25 gives 0.15625 and t = 0.5 gives 0.5.
            stmpY = PVY * PVY * (3 - 2 * PVY)
            stmpZ = PVZ * PVZ * (3 - 2 * PVZ)

            'Calculate the point provided the lattice node
            'Calculate the noise produced by every vertex
            Dim i As Integer
            ' Each corner contributes the dot product of its gradient with the offset to the
            ' point: PV terms for near corners, PN terms for far ones.
            i = B00 + K0
            Value1 = PVX * Me.N3DWavelet(i).X + PVY * Me.N3DWavelet(i).Y + PVZ * Me.N3DWavelet(i).Z
            i = B10 + K0
            Value2 = PNX * Me.N3DWavelet(i).X + PVY * Me.N3DWavelet(i).Y + PVZ * Me.N3DWavelet(i).Z

            'Calculate the smooth interpolation between vertex 1 and vertex 2
            Value3 = Value1 + stmpX * (Value2 - Value1)

            i = B01 + K0
            Value1 = PVX * Me.N3DWavelet(i).X + PNY * Me.N3DWavelet(i).Y + PVZ * Me.N3DWavelet(i).Z
            i = B11 + K0
            Value2 = PNX * Me.N3DWavelet(i).X + PNY * Me.N3DWavelet(i).Y + PVZ * Me.N3DWavelet(i).Z

            'Calculate the smooth interpolation between vertex 3 and vertex 4
            Value4 = Value1 + stmpX * (Value2 - Value1)

            'Calculate the smooth interpolation(linear) between vertex1 and vertex4
            sx = Value3 + stmpY * (Value4 - Value3)

            'calculate the noise for vertex 5 to vertex 8
            'Calculate the noise for vertex 5
            i = B00 + K1
            Value1 = PVX * Me.N3DWavelet(i).X + PVY * Me.N3DWavelet(i).Y + PNZ * Me.N3DWavelet(i).Z
            'Calculate the noise for vertex 6
            i = B10 + K1
            Value2 = PNX * Me.N3DWavelet(i).X + PVY * Me.N3DWavelet(i).Y + PNZ * Me.N3DWavelet(i).Z

            'general case: interpolate between vertex5 and vertex 6
            Value3 = Value1 + stmpX * (Value2 - Value1)

            'Calculate the noise for vertex7
            i = B01 + K1
            Value1 = PVX * Me.N3DWavelet(i).X + PNY * Me.N3DWavelet(i).Y + PNZ * Me.N3DWavelet(i).Z
            'Calculate the noise for vertex8
            i = B11 + K1
            Value2 = PNX * Me.N3DWavelet(i).X + PNY * Me.N3DWavelet(i).Y + PNZ * Me.N3DWavelet(i).Z
            'General case: interpolate between vertex7 and vertex 8
            Value4 = Value1 + stmpX * (Value2 - Value1)
            'general case: interpolation between vertex 1-4 and vertex 5-8
            sY = Value3 + stmpY * (Value4 - Value3)

            'que elvalore in scala di grigio
            Get_Noise = 1.5 * (sx + stmpZ * (sY - sx))

        End Function

        ''' <summary>
        ''' Random Value
        ''' </summary>
        Private Sub Recalc()

            ' Rebuilds the gradient and permutation tables from the seed; the same seed and
            ' Resolution give the same tables.
            Dim i, j, k, B0 As Integer
            Dim d As Single
            Dim v(2) As Single

            Dim Resol As Integer = Me.Resolution

            Me.N3DPermutation = New Single(Resol + Resol + 2) {}

            Me.N3DWavelet = New Point3D(Resol + Resol + 2) {}

            ' Rnd with a negative argument reseeds the generator from that value; the returned
            ' number is discarded.
            d = Rnd(-Math.Abs(m_Seed))

            'Create a random sequence of point on the unit sphere
            For i = 0 To Resol - 1
                ' Candidates outside the unit sphere are rejected and redrawn so normalized
                ' directions are not biased toward the cube corners.
                Do
                    ' Each component lies in -1..1: with Resolution 256, Rnd() = 0.75 gives (0.75
                    ' * 512 - 256) / 256 = 0.5.
                    For k = 0 To 2
                        'generate a random point in a unit sphere
                        'Random number between -1 e 1
                        v(k) = (Rnd() * (Resol + Resol) - Resol) / Resol

                    Next

                    'Squared length of the vector
                    d = v(0) * v(0) + v(1) * v(1) + v(2) * v(2)

                    'if length > 1 than "discard" the vect
                Loop While d > 1

                'normalize and assign to sequence
                d = CSng(Math.Sqrt(d))
                Me.N3DWavelet(i).X = v(0) / d
                Me.N3DWavelet(i).Y = v(1) / d
                Me.N3DWavelet(i).Z = v(2) / d
            Next

            'assign to N3DPermutation the values between 0 and Resolution-1
            For i = 0 To Resol - 1
                Me.N3DPermutation(i) = i
            Next

            'Permutation of predefined sequences
            For i = Resol - 1 To 1 Step -1
                B0 = CInt(Me.N3DPermutation(i))
                j = CInt(Int(Rnd() * (i + 1)))
                Me.N3DPermutation(i) = Me.N3DPermutation(j)
                Me.N3DPermutation(j) = B0
            Next

            'now duplicate the preiously calculate permutation table and sequence;
            'this is done to avoid overflow when doing modulo function work, instead of
            'AND'ing with 255 - we halve the use of modulo function (doingback and forth)
            'This is also why Resolution MUST be a power of 2

            For i = 0 To Resol + 1
                ' Entries Resol .. 2 * Resol + 1 repeat entries 0 .. Resol + 1.
                Me.N3DPermutation(Resol + i) = Me.N3DPermutation(i)
                Me.N3DWavelet(Resol + i) = Me.N3DWavelet(i)
            Next

            'This is important - we MUST reset the Rnd generator else the images
            'will be lost everytime you start VB.
            Randomize()


        End Sub

    End Class

End Namespace
