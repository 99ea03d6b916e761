' Keeps a 24-bit picture as one raw byte array and reads or writes single pixels by computing byte
' offsets into it. LoadPicture or CreateBuffer must run first, since they set the size, the padded
' row stride and the array, and they reset the cached row used by GetValue and SetValue. Every
' accessor assumes the blue, green, red byte order of the 24-bit GDI+ format. GetValue and the
' bilinear sampler scale bytes into 0..1, and ResetBuffer fills the array with one gray level
' through a native fill.
Imports N3Dv1.N3DColor
Imports System.Drawing.Imaging

Namespace N3DDrawing
Public Class Bitmap : Inherits ImageBase

#Region " Declarations "

    ''' <summary>
    ''' Pixel bytes, row after row, each row XBuffer bytes long; only the first Width*3 bytes of a
    ''' row hold pixels.
    ''' </summary>
    Private Buffer() As Byte
    ''' <summary>
    ''' Row stride in bytes; LoadPicture sets it to Width*3 rounded up to a multiple of four,
    ''' matching the rows LockBits returns.
    ''' </summary>
    Private XBuffer As Int32

    ''' <summary>
    ''' Row cache shared by GetValue and SetValue: the last row index and its start offset
    ''' XBuffer*row. -1 marks it stale so the next access recomputes it.
    ''' </summary>
    Private m_OldTY As Int32
    Private m_PrecalcAbsY As Int32

#End Region

#Region " Constructors "

    Public Sub New()
        modNow3D.Initialize()
    End Sub

#End Region

#Region " Methods "

#Region " OVERRIDED "

    ''' <summary>
    ''' Disposes every allocated ressources by this instance
    ''' </summary>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)

        With Me

            If Not .m_Disposed Then

                .Buffer = Nothing

            End If

            MyBase.Dispose(disposing)
            .m_Disposed = True

        End With

    End Sub

    ''' <summary>
    ''' Loads a picture from the specified file
    ''' </summary>
    ''' <param name="strFileName"></param>
    Public Overrides Sub LoadPicture(ByVal strFileName As String)

        Dim BM As System.Drawing.Bitmap = Nothing

        Try
            With Me

                If Not .Buffer Is Nothing Then
                    .Buffer = Nothing

                    System.GC.Collect()
                End If

                If strFileName = "" Then Exit Sub

                BM = Drawing.Bitmap.FromFile(strFileName)

                ' Flipping vertically makes buffer row 0 the bottom row of the file's image.
                BM.RotateFlip(Drawing.RotateFlipType.RotateNoneFlipY)

                .m_PicSize = BM.Size

                ' Addition binds tighter than And, so the sum is masked. Example: width 5 gives
                ' 15+3 = 18, masked to 16; width 4 gives 15, masked to 12.
                .XBuffer = .m_PicSize.Width * 3 + 3 And &HFFFFFC
                .m_OldTY = -1

                '
                ' We need to force the pixel format to a known value
                '
                If BM.PixelFormat <> System.Drawing.Imaging.PixelFormat.Format24bppRgb _
                                                                                        Then

                    ' A pixel-by-pixel copy into a 24-bit bitmap, so the block copy and three-byte
                    ' layout below hold for any source format.
                    Dim TempBM As New Drawing.Bitmap(BM.Width, BM.Height, Drawing.Imaging.PixelFormat.Format24bppRgb)

                    Dim x, y As Int32
                    For x = 0 To BM.Width - 1
                        For y = 0 To BM.Height - 1

                            TempBM.SetPixel(x, y, BM.GetPixel(x, y))

                        Next
                    Next

                    BM.Dispose()
                    BM = TempBM

                End If

                ReDim .Buffer(.XBuffer * .m_PicSize.Height - 1)

                Dim Data As Drawing.Imaging.BitmapData = _
                BM.LockBits(New Drawing.Rectangle(0, 0, BM.Width, BM.Height), _
                            Drawing.Imaging.ImageLockMode.ReadOnly, _
                            System.Drawing.Imaging.PixelFormat.Format24bppRgb)

                ' One block copy works because the locked rows use the same four-byte-aligned
                ' stride as XBuffer.
                System.Runtime.InteropServices.Marshal.Copy(Data.Scan0, .Buffer, 0, .Buffer.Length)

                BM.UnlockBits(Data)

                .m_strFileName = strFileName
                .m_strFileLoaded = strFileName

            End With

        Catch ex As System.IO.FileNotFoundException

            Throw New Exception("File not Found Exception! (" & ex.Message & ")", ex)

        Catch ex As Exception

            Throw ex

        Finally
            If Not BM Is Nothing Then BM.Dispose()

        End Try

    End Sub

    ''' <summary>
    ''' Gets the color at a given vector (TX, TY)
    ''' </summary>
    Public Overrides Function GetValue(ByVal TX As Int32, _
                                       ByVal TY As Int32) As ColorF
        With Me

            ' PERF: We preffed acces speed, so it's not platform or datatype safe
            ' If you want to add more formats supports look at old N3D v0.0.038

            If TY <> .m_OldTY Then
                .m_PrecalcAbsY = .XBuffer * TY
                .m_OldTY = TY
            End If

            ' Example: XBuffer 16, TY 2, TX 3 gives 32 + 9 = 41; blue is byte 41, green 42, red
            ' 43.
            Dim vOffset As Int32 = TX * 3 + .m_PrecalcAbsY

            Dim ResultColor As New ColorF(CType(.Buffer(vOffset + 2), Single), _
                                          CType(.Buffer(vOffset + 1), Single), _
                                          CType(.Buffer(vOffset), Single))

            ' 0.003921568 is 1/255, mapping each byte 0..255 into 0..1.
            Return ResultColor * 0.003921568F

        End With

    End Function

    ''' <summary>
    ''' Sets the color at a given vector (TX, TY).
    ''' </summary>
    Public Overrides Sub SetValue(ByVal TX As Int32, _
                                  ByVal TY As Int32, _
                                  ByVal v_Color As ColorF)

        With Me

            ' PERF: We preffed acces speed, so it's not platform or datatype safe
            ' If you want to add more formats supports look at old N3D v0.0.038

            If TY <> .m_OldTY Then
                .m_PrecalcAbsY = .XBuffer * TY
                .m_OldTY = TY
            End If

            Dim vOffset As Int32 = TX * 3 + .m_PrecalcAbsY

            ' Components are stored with no 1/255 scaling, so callers pass colors already in the
            ' 0..255 range.
            .Buffer(vOffset + 2) = v_Color.R
            .Buffer(vOffset + 1) = v_Color.G
            .Buffer(vOffset) = v_Color.B

        End With

    End Sub

    ''' <summary>
    ''' Creates the Buffer for the render.
    ''' </summary>
    Public Overrides Sub CreateBuffer(ByVal v_PicSize As Size)

        With Me

            .m_PicSize = v_PicSize
            .XBuffer = v_PicSize.Width * 3 + 3 And &HFFFC
            .m_OldTY = -1

            If Not .Buffer Is Nothing Then .Buffer = Nothing

            ReDim .Buffer(.XBuffer * v_PicSize.Height - 1)

        End With

    End Sub

    Public Overrides Sub ResetBuffer(ByVal v_PicSize As System.Drawing.Size, ByVal v_BackColor As ColorF)

        With Me

            ' The back color collapses to the average of its components, so every byte gets the
            ' same value and the fill is a gray; the average must fit 0..255.
            Dim vFill As Byte = CType(v_BackColor.Average(), Byte)

            ' Pinning stops the garbage collector from moving the array while the native fill
            ' writes through its address. Buffer must already exist.
            Dim memHandle As System.Runtime.InteropServices.GCHandle = System.Runtime.InteropServices.GCHandle.Alloc(.Buffer, System.Runtime.InteropServices.GCHandleType.Pinned)
            modNow3D.FillMemory(memHandle.AddrOfPinnedObject(), .Buffer.Length, vFill)
            memHandle.Free()

        End With

    End Sub

#End Region

#Region " NOT OVERRIDED "

    ''' <summary>
    ''' Nothing to rebuild: stored bytes and GetValue do not depend on exposure or gamma.
    ''' </summary>
    Protected Overrides Sub AttributesChanged()
    End Sub

    ''' <summary>
    ''' Returns the color of a given vector.
    ''' </summary>
    ''' <param name="TX, TY">The coordinates of the vector</param>
    ''' <remarks>2D Linear Interpolation used</remarks>
    Protected Overrides Function GetBifilterValue(ByVal TX As Single, _
                                                  ByVal TY As Single) As ColorF

        With Me

            Dim x, x1 As Int32

            ' CType rounds to nearest, so x is the closest column and x1 the neighbour on TX's
            ' side. Example: TX 2.3 gives x 2, x1 3, weights 0.7 and 0.3; TX 2.7 gives x 3, x1 2,
            ' again 0.7 on the nearer one.
            x = CType(TX, Int32)

            Dim vWeightX1 As Single = TX - x
            x1 = x + Math.Sign(vWeightX1)
            vWeightX1 = Math.Abs(vWeightX1)

            Dim vWeightX As Single = Math.Abs(TX - x1)

            Dim y, y1 As Int32
            y = CType(TY, Int32)

            Dim vWeightY1 As Single = TY - y
            y1 = y + Math.Sign(vWeightY1)
            vWeightY1 = Math.Abs(vWeightY1)

            Dim vWeightY As Single = Math.Abs(TY - y1)

            ''''''''''''''''''''
            ' Bifilter

            Dim vWeight_BR, vWeight_BL, vWeight_UR, vWeight_UL As Single

            ' With one zero fraction only two texels count, with both zero only (x, y); the
            ' weights always sum to 1.
            If vWeightX1 = 0 Or vWeightY1 = 0 Then

                If vWeightX1 = 0 And vWeightY1 <> 0 Then
                    ' Only vertically

                    vWeight_BR = 0
                    vWeight_BL = vWeightY1

                    vWeight_UR = 0
                    vWeight_UL = vWeightY

                ElseIf vWeightX1 <> 0 And vWeightY1 = 0 Then
                    ' Only horizontally

                    vWeight_BR = 0
                    vWeight_BL = 0

                    vWeight_UR = vWeightX1
                    vWeight_UL = vWeightX

                Else
                    ' Doesn't need interpolation

                    vWeight_BR = 0
                    vWeight_BL = 0

                    vWeight_UR = 0
                    vWeight_UL = 1

                End If

            Else
                ' Bilinear weights, e.g. fractions 0.3 and 0.4 give BR 0.12, BL 0.28, UR 0.18, UL
                ' 0.42.
                vWeight_BR = vWeightX1 * vWeightY1
                vWeight_BL = vWeightX * vWeightY1

                vWeight_UR = vWeightX1 * vWeightY
                vWeight_UL = vWeightX * vWeightY

            End If

            ' Folding 1/255 into the weights lets raw bytes sum directly into a 0..1 color.
            Const CoefNormal As Single = 0.003921568F
            vWeight_UL *= CoefNormal
            vWeight_UR *= CoefNormal
            vWeight_BL *= CoefNormal
            vWeight_BR *= CoefNormal

            ''''''''''''''''''''
            ' Clamp

            x = modCommons.Clamp(x, 0, .m_PicSize.Width - 1)
            ' Clamping after weighting makes out-of-range neighbours reread the edge texel.
            x1 = modCommons.Clamp(x1, 0, .m_PicSize.Width - 1)

            y = modCommons.Clamp(y, 0, .m_PicSize.Height - 1)
            y1 = modCommons.Clamp(y1, 0, .m_PicSize.Height - 1)

            ''''''''''''''''''''
            ' Bifilter

            Dim vOffset_UL As Int32 = x * 3 + .XBuffer * y

            Dim vOffset_UR As Int32 = x1 * 3 + .XBuffer * y

            Dim vOffset_BL As Int32 = x * 3 + .XBuffer * y1

            Dim vOffset_BR As Int32 = x1 * 3 + .XBuffer * y1

            ' Reads bytes directly instead of calling GetValue four times as the base class does.
            Dim ResultColor As New ColorF(vWeight_UL * .Buffer(vOffset_UL + 2) + _
                                          vWeight_UR * .Buffer(vOffset_UR + 2) + _
                                          vWeight_BL * .Buffer(vOffset_BL + 2) + _
                                          vWeight_BR * .Buffer(vOffset_BR + 2), _
                                          vWeight_UL * .Buffer(vOffset_UL + 1) + _
                                          vWeight_UR * .Buffer(vOffset_UR + 1) + _
                                          vWeight_BL * .Buffer(vOffset_BL + 1) + _
                                          vWeight_BR * .Buffer(vOffset_BR + 1), _
                                          vWeight_UL * .Buffer(vOffset_UL) + _
                                          vWeight_UR * .Buffer(vOffset_UR) + _
                                          vWeight_BL * .Buffer(vOffset_BL) + _
                                          vWeight_BR * .Buffer(vOffset_BR))

            Return ResultColor

        End With

    End Function

#End Region

#End Region

End Class
End Namespace
