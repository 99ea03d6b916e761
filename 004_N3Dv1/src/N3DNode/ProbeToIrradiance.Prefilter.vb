Imports N3Dv1.N3DColor

Namespace N3DNode

    Partial Public NotInheritable Class ProbeToIrradiance

        ''' <summary>
        ''' Projects the probe image on the nine spherical harmonics of the diffuse prefilter. The
        ''' image is an angular map: the pixel at (u, v) of the unit disc looks along the direction
        ''' at angle pi * r from +Z, turned by the angle of (u, v), and covers the solid angle
        ''' (2 pi / Width) (2 pi / Height) sin(theta) / theta. Nothing is done while the
        ''' coefficients are current or there is no picture.
        ''' </summary>
        Private Sub Get_Prefilter_HDRDiffuseMap()
            If Me.m_Prefiltered OrElse Me.m_Image Is Nothing OrElse Me.m_Image.FileName = "" Then Exit Sub

            Dim iWidth As Integer = Me.m_Image.Size.Width
            Dim iHeight As Integer = Me.m_Image.Size.Height
            For i As Integer = 0 To 8
                Me.m_arPrefilter(i) = New ArrayColorPoint(True)
            Next

            Dim sColor(2) As Single
            Dim dPixel As Double = (2 * Math.PI / iWidth) * (2 * Math.PI / iHeight)
            For Y As Integer = 0 To iHeight - 1
                Dim V As Double = 2 * (Y + 0.5) / iHeight - 1
                For X As Integer = 0 To iWidth - 1
                    Dim U As Double = 2 * (X + 0.5) / iWidth - 1
                    Dim R As Double = Math.Sqrt(U * U + V * V)
                    If R > 1 Then Continue For
                    Dim Theta As Double = Math.PI * R
                    Dim Phi As Double = Math.Atan2(V, U)
                    Dim SinTheta As Double = Math.Sin(Theta)
                    Dim Domega As Double = dPixel
                    If Theta > 0 Then Domega *= SinTheta / Theta
                    Dim C As ColorF = Me.m_Image.GetValue(X, Y)
                    sColor(0) = C.R : sColor(1) = C.G : sColor(2) = C.B
                    Me.Update_Prefilter_DiffuseMap_Coeffs(sColor, CSng(Domega), New Point3D(CSng(SinTheta * Math.Cos(Phi)), CSng(SinTheta * Math.Sin(Phi)), CSng(Math.Cos(Theta))))
                Next
            Next

            Me.Prefilter = New Prefilter_Type(Me.m_arPrefilter(0).ToColor, Me.m_arPrefilter(1).ToColor, Me.m_arPrefilter(2).ToColor, Me.m_arPrefilter(3).ToColor, _
                                              Me.m_arPrefilter(4).ToColor, Me.m_arPrefilter(5).ToColor, Me.m_arPrefilter(6).ToColor, Me.m_arPrefilter(7).ToColor, Me.m_arPrefilter(8).ToColor)
        End Sub

        Partial Public Structure Prefilter_Type

            ''' <summary>
            ''' The inverse of ToString: nine colours of three numbers each, separated by single
            ''' spaces. Any other count, or a number that fails, is rethrown as "Prefilter_Type type
            ''' mismatch" with the cause as InnerException.
            ''' </summary>
            Public Function Parse(ByVal Value As String, ByVal formatProvider As System.IFormatProvider) As Prefilter_Type Implements IParseable(Of Prefilter_Type).Parse
                Try
                    Dim v_ofArray As String() = Split(Value, " ")
                    If v_ofArray.Length <> 27 Then Throw New Exception
                    Dim v_L(8) As ColorF
                    For i As Integer = 0 To 8
                        v_L(i) = ColorF.Zero.Parse(v_ofArray(i * 3) & " " & v_ofArray(i * 3 + 1) & " " & v_ofArray(i * 3 + 2), formatProvider)
                    Next
                    Return New Prefilter_Type(v_L(0), v_L(1), v_L(2), v_L(3), v_L(4), v_L(5), v_L(6), v_L(7), v_L(8))
                Catch ex As Exception
                    Throw New Exception("Prefilter_Type type mismatch", ex)
                End Try
            End Function

        End Structure

    End Class

End Namespace
