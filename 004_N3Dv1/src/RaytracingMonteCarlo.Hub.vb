' Adaptive antialiasing and scene octree construction for the ray tracer. For each pixel, the
' sampler traces a first batch of jittered rays placed by g_HaltonSamples and measures how much
' they differ. It keeps adding rays in groups of up to three while that spread stays above a
' threshold that loosens as the count grows, then returns the mean. CreateOctree sizes the octree
' root to the union of the renderable objects' transformed bounding boxes and then inserts each
' object, so instances must already be transformed into the camera before it runs.
Imports System.Drawing.Imaging
Imports System.Drawing.Drawing2D
Imports N3Dv1.N3DEngine
Imports System.Runtime.InteropServices


Partial Public NotInheritable Class Scene


    ''' <summary>
    ''' Returns the mean colour of between AA_Depth and AA_Samples jittered rays around pixel (X,
    ''' Y), each traced with Scan_Raytracing.
    ''' </summary>
    Private Function Scan_AdaptiveAntialiasingRaytracing(ByVal objCamera As N3DInstance.BaseCamera, ByVal X As Single, ByVal Y As Single) As N3DColor.RTColor
        Dim ColorVariance As N3DColor.ColorF
        Dim DepthVariance As Single

        Dim RTColor As N3DColor.RTColor

        Dim isNotConverged As Boolean

        Dim i, Length, AA_Samples, AA_Depth, CurrentSample, StartSample As Integer

        ' Both antialiasing modes use the same table of first-batch size and limit: Low 3 and 12,
        ' Medium 6 and 30, High 9 and 81, SuperHigh 12 and 225.
        Select Case m_RTParameters.Antialiasing
            Case RTAntiAliasingEnum.GeometricAdaptive
                Select Case m_RTParameters.AntialiasThreshold
                    Case ThreeStates.Low
                        AA_Depth = 3
                        AA_Samples = 12
                    Case ThreeStates.Medium
                        AA_Depth = 6
                        AA_Samples = 30
                    Case ThreeStates.High
                        AA_Depth = 9
                        AA_Samples = 81
                    Case ThreeStates.SuperHigh
                        AA_Depth = 12
                        AA_Samples = 225
                End Select
            Case Else
                Select Case m_RTParameters.AntialiasThreshold
                    Case ThreeStates.Low
                        AA_Depth = 3
                        AA_Samples = 12
                    Case ThreeStates.Medium
                        AA_Depth = 6
                        AA_Samples = 30
                    Case ThreeStates.High
                        AA_Depth = 9
                        AA_Samples = 81
                    Case ThreeStates.SuperHigh
                        AA_Depth = 12
                        AA_Samples = 225
                End Select
        End Select

        Const ArraySize As Integer = 2

        Dim SampleX(ArraySize) As Single
        ' SampleY holds the two Halton coordinates of the current sample.
        Dim SampleY(ArraySize - 1) As Single

        CurrentSample = AA_Depth
        Dim RTScreenArray(CurrentSample - 1) As N3DColor.RTColor


        Dim X_Sample As Single
        Dim Y_Sample As Single
        For i = 0 To CurrentSample - 1
            ' StartSample is left at 0, so sample i reads g_HaltonSamples(i).
            SampleY(0) = CSng(g_HaltonSamples(i + StartSample).X)
            SampleY(1) = CSng(g_HaltonSamples(i + StartSample).Y)

            ' A coordinate h becomes an offset of (1 - 2h) times m_RTAntialiasingSizeValue. For
            ' example, h = 0.25 with size 0.6 gives 0.3, and h from 0 to 1 spans +0.6 to -0.6.
            X_Sample = (1 - 2 * SampleY(0)) * m_RTAntialiasingSizeValue
            Y_Sample = (1 - 2 * SampleY(1)) * m_RTAntialiasingSizeValue
            X_Sample = X + X_Sample
            Y_Sample = Y + Y_Sample
            Dim RTScreen As N3DColor.RTColor = Scan_Raytracing(objCamera, X_Sample, Y_Sample)
            RTColor += RTScreen
            ' Every sample is kept, so the variance is computed over all samples taken so far.
            RTScreenArray(i) = RTScreen
        Next

        Length = AA_Samples - CurrentSample
        Dim TempThreshold As Single
        Dim MinThrreshold As Single
        Dim MaxThreshold As Single


        ' The threshold starts at 0.006 divided by the square of the sample limit and can grow to
        ' 1000 times that. For Medium it runs from 0.006/900 ≈ 6.7e-6 towards 6.7e-3.
        MinThrreshold = 0.006F / (AA_Samples * AA_Samples)
        MaxThreshold = MinThrreshold * 1000
        TempThreshold = MinThrreshold

        Select Case m_RTParameters.Antialiasing
            Case RTAntiAliasingEnum.GeometricAdaptive
                DepthVariance = modNow3D.Get_VarianceArrayDepth(RTScreenArray, RTColor).Depth
                ' Geometric mode tests the variance of the samples' depth. The other mode tests
                ' each colour component and keeps sampling if any one of them exceeds the
                ' threshold.
                isNotConverged = DepthVariance > TempThreshold
            Case Else
                ColorVariance = modNow3D.Get_VarianceArray(RTScreenArray, RTColor.ToColorF())
                isNotConverged = ColorVariance.R > TempThreshold Or ColorVariance.G > TempThreshold Or ColorVariance.B > TempThreshold
        End Select

        Dim Percentage As Single
        Do While isNotConverged And CurrentSample < AA_Samples
            ' Adds up to three samples per pass, growing RTScreenArray with ReDim Preserve, and
            ' stops early at the limit.
            For j As Integer = 1 To 3
                If CurrentSample >= AA_Samples Then Exit For

                CurrentSample += 1
                ReDim Preserve RTScreenArray(CurrentSample - 1)
                i = CurrentSample - 1
                SampleY(0) = CSng(g_HaltonSamples(i + StartSample).X)
                SampleY(1) = CSng(g_HaltonSamples(i + StartSample).Y)

                Dim RTScreen As N3DColor.RTColor
                X_Sample = (1 - 2 * SampleY(0)) * m_RTAntialiasingSizeValue
                Y_Sample = (1 - 2 * SampleY(1)) * m_RTAntialiasingSizeValue
                X_Sample = X + X_Sample
                Y_Sample = Y + Y_Sample

                RTScreen = Scan_Raytracing(objCamera, X_Sample, Y_Sample)
                RTColor += RTScreen
                RTScreenArray(i) = RTScreen

            Next

            ' Once the limit is reached, no further test is made and the loop condition ends the
            ' loop.
            If CurrentSample < AA_Samples Then
                ' k is the number of samples added beyond the first batch, because AA_Samples -
                ' Length equals AA_Depth. For Medium after one pass there are 9 samples, so k = 3,
                ' Percentage = 3/24 = 0.125, and the threshold is ≈ 6.7e-6 + 0.125 × 6.66e-3 ≈
                ' 8.4e-4.
                Dim k As Integer = CurrentSample - (AA_Samples - Length)
                Percentage = CSng(k) / Length

                TempThreshold = MinThrreshold + (MaxThreshold - MinThrreshold) * Percentage

                Select Case m_RTParameters.Antialiasing
                    Case RTAntiAliasingEnum.GeometricAdaptive
                        DepthVariance = modNow3D.Get_VarianceArrayDepth(RTScreenArray, RTColor).Depth
                        isNotConverged = DepthVariance > TempThreshold
                    Case Else
                        ColorVariance = modNow3D.Get_VarianceArray(RTScreenArray, RTColor.ToColorF())
                        isNotConverged = ColorVariance.R > TempThreshold Or ColorVariance.G > TempThreshold Or ColorVariance.B > TempThreshold
                End Select
            End If

        Loop


        ' Divides by the number of samples actually taken, which lies between AA_Depth and
        ' AA_Samples.
        Scan_AdaptiveAntialiasingRaytracing = RTColor * (1.0F / CurrentSample)
    End Function

    ''' <summary>
    ''' Rebuilds m_OcTreeScreen from scratch, with its depth and minimum element count taken from
    ''' the parameters.
    ''' </summary>
    Private Sub CreateOctree(ByVal objCamera As N3DInstance.BaseCamera, ByVal RTParameters As RT_Parameters)
        If m_OcTreeScreen IsNot Nothing Then
            m_OcTreeScreen.Dispose()
        End If

        m_OcTreeScreen = New N3DOctree.OcTreeScene()

        m_OcTreeScreen.MaxDepth = RTParameters.Octree_Scene_Depth
        m_OcTreeScreen.MinFindElements = RTParameters.Octree_Scene_MinFoundElements


        ' Calculate octree dimension
        Dim SceneBox As BoundingBox = BoundingBox.Default
        ' The first pass grows the default box by the max and min corners of every renderable
        ' object's transformed bounding box; the camera is left out.
        For Each Instance As N3DInstance.BaseInstance In m_colObject
            With Instance
                If .Visible Then
                    If .Shape IsNot Nothing Then
                        If Not .Equals(objCamera) Then
                            If .CanRender Then
                                If .CanRenderScanline Then
                                    SceneBox.AddPoint(.TransformedBoundBox.XMax, .TransformedBoundBox.YMax, .TransformedBoundBox.ZMax)
                                    SceneBox.AddPoint(.TransformedBoundBox.XMin, .TransformedBoundBox.YMin, .TransformedBoundBox.ZMin)
                                End If
                            End If
                        End If
                    End If
                End If
            End With
        Next

        ' The root must span the full scene box before any Add. The second pass then inserts the
        ' same set of objects that sized it.
        m_OcTreeScreen.ResetRoot(SceneBox)

        For Each Instance As N3DInstance.BaseInstance In m_colObject
            With Instance
                If .Visible Then
                    If .Shape IsNot Nothing Then
                        If Not .Equals(objCamera) Then
                            If .CanRender Then
                                If .CanRenderScanline Then
                                    m_OcTreeScreen.Add(Instance, Instance.TransformedBoundBox)

                                End If
                            End If
                        End If
                    End If
                End If
            End With
        Next

        ' Optimize runs once, after all objects have been inserted.
        m_OcTreeScreen.Optimize()
    End Sub

End Class
