' Renders glossy reflections by Monte Carlo sampling of a surface's BRDF, on top of the Standard
' engine. Each reflection setting rebuilds a table of sample counts per ray depth through
' Get_BounceQuality. RT_GetReflect reads the entry for the next depth and asks Get_BrdfSamples for
' that many weighted directions, then traces each direction or looks it up in the reflect map.
' Get_BrdfSamples draws its 2D points from Hammersley2, which is a randomly shifted Hammersley
' set, and turns each point into a direction with the BRDF's own sampler. It then replaces each
' sample's PDF with a BRDF times cosine over PDF weight.
Imports N3Dv1.N3DColor
Imports N3Dv1.N3DLighting
Imports N3Dv1.N3DMaterial

Namespace N3DEngine
Public Class MonteCarlo : Inherits Standard

   '* Reflection
   Private m_ReflectionSamples() As Integer
   Private m_ReflectionMaxSamples As Integer
   Private m_ReflectionBounceQuality As Single

   Sub New()
      MyBase.New()
      modNow3D.Initialize()
      Initialize()
   End Sub

   Private Sub Initialize()
      Try
         ' The table starts empty and is then computed from the defaults by the refresh below.
         ReDim m_ReflectionSamples(-1)
         m_ReflectionBounceQuality = 0.5F
         m_ReflectionMaxSamples = 9
         Refresh_ReflectionSamples()

      Catch ex As Exception
         Throw New N3Dv1.N3DException.Exception(ex)

      End Try
   End Sub

   Public Overrides Sub Clear()
      Try
         MyBase.Clear()
         ' The base state is reset first so the table is recomputed against the cleared max depth.
         Initialize()

      Catch ex As Exception
         Throw New N3Dv1.N3DException.Exception(ex)

      End Try
   End Sub

#Region "RT_Parameters"

   Public Overrides Property ReflectionMaxDepth() As Integer
      Get
         Return m_ReflectionMaxDepth
      End Get
      Set(ByVal Value As Integer)
         m_ReflectionMaxDepth = Value
         Refresh_ReflectionSamples()
      End Set
   End Property

   Public Overrides Property RefractionMaxDepth() As Integer
      Get
         Return m_RefractionMaxDepth
      End Get
      Set(ByVal Value As Integer)
         ' The sample table only serves reflection, so changing the refraction depth needs no
         ' refresh.
         m_RefractionMaxDepth = Value
      End Set
   End Property

   <System.ComponentModel.Browsable(False)> _
   Public Property ReflectionSamples() As Integer()
      Get
         Return m_ReflectionSamples
      End Get
      Set(ByVal Value As Integer())
         m_ReflectionSamples = Value
         Refresh_ReflectionSamples()
      End Set
   End Property

   Public Property ReflectionMaxSamples() As Integer
      Get
         Return m_ReflectionMaxSamples
      End Get
      Set(ByVal Value As Integer)
         m_ReflectionMaxSamples = Value
         Refresh_ReflectionSamples()
      End Set
   End Property

   Public Property ReflectionBounceQuality() As Single
      Get
         Return m_ReflectionBounceQuality
      End Get
      Set(ByVal Value As Single)
         m_ReflectionBounceQuality = Value
         Refresh_ReflectionSamples()
      End Set
   End Property

   Private Sub Refresh_ReflectionSamples()
      ' Called by every reflection setter and by Initialize, so the table always matches the
      ' current depth, maximum and quality.
      Get_BounceQuality(m_ReflectionMaxDepth, _
                        m_ReflectionMaxSamples, _
                        m_ReflectionBounceQuality, _
                        m_ReflectionSamples)
   End Sub

#End Region

#Region "Reflection"

   Protected Overrides Function RT_GetReflect(ByRef r_RenderSession As RenderSession, _
                                              ByVal RRay As Ray, _
                                              ByVal objMatSurf As Surface) As ColorF
      Dim iSampleNumber As Integer
      Dim nSampleCount As Integer

      Dim ctmpInd As ColorF
      Dim ctmpSample As ColorF
      Dim vTmpSampleDir As Point3D
      Dim RTmp As Ray
      Dim ntmpDepth As Integer

      Dim BrdfSamples As N3DMaterial.Surface.RTBrdfSamples
      Dim MonteCarloSample As Single()
      Dim rand1 As Single
      Dim rand2 As Single
      Dim u As Single
      Dim IPoint_Tmp As IntersectionPoint
      Dim RS_Tmp As RenderSession

      ' If the table is too short, ntmpDepth keeps its default 0, so no samples are drawn and an
      ' empty color is returned.
      With r_RenderSession.Scene.RTParameters

         '* Indirect parameters
         If m_ReflectionSamples.Length > r_RenderSession.Depth + 1 _
         Then ntmpDepth = m_ReflectionSamples(r_RenderSession.Depth + 1)
      End With

      BrdfSamples = New N3DMaterial.Surface.RTBrdfSamples(ntmpDepth, r_RenderSession.N)
      Get_BrdfSamples(r_RenderSession, objMatSurf.BRDFS, BrdfSamples)

      u = 0
      ReDim MonteCarloSample(1)
      rand1 = modCommons.RandFrom(0, 1)
      rand2 = modCommons.RandFrom(0, 1)
      nSampleCount = 0

      For iSampleNumber = 0 To ntmpDepth - 1
         vTmpSampleDir = BrdfSamples.Samples(iSampleNumber).Sample

         ' Directions the BRDF rejected carry weight 0 and are skipped, but they still count in
         ' the divisor at the end.
         If BrdfSamples.Samples(iSampleNumber).PDF > 0 Then
            nSampleCount = nSampleCount + 1
            RTmp = Ray.GetRayByNewDirection(r_RenderSession, vTmpSampleDir, Ray.RayType.Reflect)

            IPoint_Tmp = r_RenderSession.Scene.CheckIntersection(RTmp)
            ' On a hit, or when no map is linked, the ray is traced at the next depth and scaled
            ' by the map intensity. On a miss with a linked map, the map is sampled through a
            ' cloned session, so the caller's P and V stay untouched, with P set to the ray
            ' direction mirrored about the normal.
            If (IPoint_Tmp.Instance IsNot Nothing) _
            Or (objMatSurf.ReflectMap.InConnectionLinked Is Nothing) _
            Then
               ctmpSample = r_RenderSession.Scene.RayTrace(RTmp, _
                                                           r_RenderSession.Depth + 1, _
                                                           IPoint_Tmp).ToColorF() _
                          * objMatSurf.ReflectMap.Intensity
            Else
               RS_Tmp = r_RenderSession.Clone()
               RS_Tmp.P = Point3D.GetVectorReflected(RTmp.D, r_RenderSession.N)
               RS_Tmp.V = RTmp.D
               ctmpSample = objMatSurf.ReflectMap.Get_Value(RS_Tmp)
            End If

            ' By this point PDF holds the weight written by Get_BrdfSamples, not a raw probability
            ' density.
            ctmpInd += ctmpSample * BrdfSamples.Samples(iSampleNumber).PDF
         End If
      Next

      If ntmpDepth = 0 Then Return ctmpInd
      ' The sum is divided by all requested samples, not only the valid ones. For example, with 9
      ' requested and 6 valid, the result is the sum over 6 divided by 9.
      Return (ctmpInd) * (1 / ntmpDepth)
   End Function

   Friend Sub Get_BrdfSamples(ByRef r_RenderSession As RenderSession, _
                              ByVal v_BRDFS As N3DBRDF.BaseBRDFS, _
                              ByRef BrdfSamples As N3DMaterial.Surface.RTBrdfSamples)
      Dim vTmpSampleLocal As Point3D
      Dim nTmpPDF As Single
      Dim iSampleNumber As Integer
      Dim vtmpNormal As Point3D
      Dim vTmpView As Point3D
      Dim MonteCarloSample As Single()
      Dim vTmpH As Point3D
      Dim vTmpBinormal As Point3D
      Dim fterm As Single
      Dim nSampleNum As Integer
      Dim rand1 As Single
      Dim rand2 As Single
      Dim vTmpbak As Point3D
      Dim vtmpLbak As Point3D

      Dim u As Single
      Dim v As Single

      ReDim MonteCarloSample(1)
      ' One random shift pair is drawn per call and reused for every sample, so the whole
      ' Hammersley pattern moves together.
      rand1 = modCommons.RandFrom(0, 1)
      rand2 = modCommons.RandFrom(0, 1)

      vtmpNormal = r_RenderSession.N
      vTmpView = r_RenderSession.V
      nSampleNum = BrdfSamples.SampleNumber

      vTmpSampleLocal.X = 0
      vTmpSampleLocal.Y = 0
      vTmpSampleLocal.Z = 1
      ' When the normal lies along Z, the reference axis becomes X, so the product with the normal
      ' never degenerates and H can be normalized.
      If vtmpNormal.X = 0 And vtmpNormal.Y = 0 Then
         vTmpSampleLocal.X = 1
         vTmpSampleLocal.Z = 0
      End If
      vTmpH = (vTmpSampleLocal * vtmpNormal)
      vTmpH.Normalize()
      vTmpBinormal = vtmpNormal * vTmpH
      ' The view direction is stored on the session in the local (H, binormal, normal) frame
      ' before any sample is drawn.
      vTmpbak = Point3D.WorldToLocal(vTmpView, vTmpH, vTmpBinormal, vtmpNormal)
      r_RenderSession.wo = vTmpbak

      For iSampleNumber = 0 To nSampleNum - 1

         Hammersley2(MonteCarloSample, _
                     iSampleNumber, _
                     nSampleNum, _
                     rand1, _
                     rand2)

         '*-- Sphere
         u = 1 - 2 * MonteCarloSample(0)
         ' The unit-square point is mapped to -1..1 for the disk sampler.
         v = 1 - 2 * MonteCarloSample(1)
         vTmpSampleLocal = Point3D.GetSampleDisk(u, v, False, 1)
         ' (x + 1) / 2 maps -1..1 back to 0..1, so -0.5 becomes 0.25. Only Y and Z go on as the 2D
         ' sample.
         vTmpSampleLocal.Y = (vTmpSampleLocal.Y + 1) / 2
         vTmpSampleLocal.Z = (vTmpSampleLocal.Z + 1) / 2

         BrdfSamples.Samples(iSampleNumber) = v_BRDFS.BRDFSample(r_RenderSession, _
                                                                 New PointF2D(vTmpSampleLocal.Y, _
                                                                              vTmpSampleLocal.Z))

         If BrdfSamples.Samples(iSampleNumber).PDF > 0 Then
            '*-- Transform the samples from local to world coordinates
            BrdfSamples.Samples(iSampleNumber).Sample = _
               Point3D.LocalToWorld(BrdfSamples.Samples(iSampleNumber).Sample, _
                                    vTmpH, _
                                    vTmpBinormal, _
                                    vtmpNormal)

            '*-- Calculate PDF
            vTmpbak = r_RenderSession.V
            ' V and L are swapped in only for this BRDF evaluation and restored right after,
            ' because r_RenderSession belongs to the caller. L points opposite the sampled
            ' direction.
            r_RenderSession.V = vTmpView
            vtmpLbak = r_RenderSession.L
            r_RenderSession.L = BrdfSamples.Samples(iSampleNumber).Sample * -1
            nTmpPDF = v_BRDFS.BRDF(r_RenderSession).Average()
            r_RenderSession.V = vTmpbak
            r_RenderSession.L = vtmpLbak
            fterm = Math.Abs(vtmpNormal.DOT(BrdfSamples.Samples(iSampleNumber).Sample))
            ' Weight = BRDF average × |N·dir| / PDF, which overwrites the PDF field. For example,
            ' BRDF 0.2, cosine 0.5 and PDF 0.25 give 0.4.
            BrdfSamples.Samples(iSampleNumber).PDF = nTmpPDF * fterm / BrdfSamples.Samples(iSampleNumber).PDF
         Else
            BrdfSamples.Samples(iSampleNumber).PDF = 0
         End If
      Next
   End Sub

   ''' <summary>
   ''' U is the base-2 radical inverse of I, built by mirroring I's bits behind the binary point. I
   ''' = 6 (110) gives 0.25 + 0.125 = 0.375. V places the N points at cell centres, so I = 6 and N =
   ''' 9 give 6.5 / 9 ≈ 0.722.
   ''' </summary>
   Private Sub Hammersley2Distrib(ByVal I As Integer, _
                                  ByVal N As Integer, _
                                  ByRef U As Single, _
                                  ByRef V As Single)
      Dim k As Integer
      Dim kMask As Single

      U = 0
      kMask = 0.5
      k = I
      Do While k <> 0
         If (k Mod 2) = 1 Then U += kMask
         kMask = kMask * 0.5
         k = k \ 2
      Loop
      V = (I + 0.5) / N
   End Sub

   ''' <summary>
   ''' Writes into the caller's array through the shared reference, then adds the shifts and wraps
   ''' each coordinate once. For example, 0.75 + 0.4 = 1.15 becomes 0.15, while a sum of exactly 1
   ''' is left unchanged.
   ''' </summary>
   Sub Hammersley2(ByVal jitter As Single(), _
                   ByVal S As Integer, _
                   ByVal Samples As Integer, _
                   ByVal sShiftX As Single, _
                   ByVal sShiftY As Single)
      Hammersley2Distrib(S, Samples, jitter(0), jitter(1))
      jitter(0) += sShiftX
      If jitter(0) > 1 Then jitter(0) -= 1

      jitter(1) += sShiftY
      If jitter(1) > 1 Then jitter(1) -= 1
   End Sub
#End Region

End Class
End Namespace
