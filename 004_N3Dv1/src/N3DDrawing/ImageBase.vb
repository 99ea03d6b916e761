' Base for pictures sampled by the renderer: subclasses supply per-pixel access, buffer setup and
' loading, and this class maps texture coordinates to pixels. GetPixel scales a UV pair to pixel
' coordinates and either rounds to the nearest pixel or blends four neighbours in
' GetBifilterValue, built on GetValue. Setting Bifilter, Exposure or Gamma updates precomputed
' factors and calls AttributesChanged so subclasses can rebuild dependent caches. Setting FileName
' reloads only when the name differs from the last loaded file.
Imports N3Dv1.N3DColor

Namespace N3DDrawing
Public MustInherit Class ImageBase : Inherits N3DDispose

#Region " Declarations "

    Protected m_bBifilter As Boolean

    ''' <summary>
    ''' Exposure acts as a power of two and Gamma as its reciprocal; see ExposurePrecalc and
    ''' GammaPrecalc.
    ''' </summary>
    Protected m_Exposure As Single
    Protected m_Gamma As Single

    Protected m_strFileName As String

    ''' <summary>
    ''' Precomputed forms of Exposure and Gamma, read by subclasses. Initialize sets them to match
    ''' the default Exposure and Gamma.
    ''' </summary>
    Friend GammaPrecalc As Single
    Friend ExposurePrecalc As Single

    Protected m_strFileLoaded As String

    ''' <summary>
    ''' Size in pixels, set by subclasses on load or allocation; GetPixel and the clamps rely on it.
    ''' </summary>
    Protected m_PicSize As Size

#End Region

#Region " MustOverride Methods "

    Public MustOverride Sub LoadPicture(ByVal strFileName As String)

    Public MustOverride Function GetValue(ByVal TX As Int32, _
                                          ByVal TY As Int32) As ColorF

    Public MustOverride Sub SetValue(ByVal TX As Int32, _
                                     ByVal TY As Int32, _
                                     ByVal v_Color As ColorF)

    ''' <summary>
    ''' Allocates memory in the buffer (to avoid mistakes).
    ''' </summary>
    ''' <param name="v_PicSize">The size of the buffer to allocate</param>
    Public MustOverride Sub CreateBuffer(ByVal v_PicSize As Size)

    Public MustOverride Sub ResetBuffer(ByVal v_PicSize As Size, ByVal v_BackColor As ColorF)

    Protected MustOverride Sub AttributesChanged()

#End Region

#Region " Constructors "

    Public Sub New()
        modNow3D.Initialize()
        Initialize()
    End Sub

    Private Sub Initialize()

        Try

            Me.m_bBifilter = True
            Me.m_Exposure = 0
            Me.m_Gamma = 1
            ' Exposure 0 gives 1; each unit doubles or halves it, e.g. -1 gives 0.5.
            Me.ExposurePrecalc = 2 ^ Me.m_Exposure
            ' Gamma 2 gives 0.5. Gamma 0 yields an infinite factor, not an error, since the
            ' division is floating point.
            Me.GammaPrecalc = 1 / Me.m_Gamma
            Me.m_strFileName = ""

        Catch ex As Exception

            Throw New N3DException.Exception(ex)

        End Try

    End Sub

#End Region

#Region " Methods "

#Region " OVERRIDED "

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)

        With Me

            If Not .m_Disposed Then

            End If

            MyBase.Dispose(disposing)
            .m_Disposed = True

        End With

    End Sub

#End Region

#Region " NOT OVERRIDED "

    Public Property Bifilter() As Boolean
        Set(ByVal Value As Boolean)

            Me.m_bBifilter = Value
            ' The field and its factor are stored before AttributesChanged runs, so subclasses see
            ' the new values.
            Me.AttributesChanged()

        End Set
        Get

            Return Me.m_bBifilter

        End Get
    End Property

    Public Property Exposure() As Single
        Set(ByVal Value As Single)

            Me.m_Exposure = Value
            Me.ExposurePrecalc = 2 ^ Me.m_Exposure
            Me.AttributesChanged()

        End Set
        Get

            Return Me.m_Exposure

        End Get
    End Property

    Public Property Gamma() As Single
        Set(ByVal Value As Single)

            Me.m_Gamma = Value
            Me.GammaPrecalc = 1 / Me.m_Gamma
            Me.AttributesChanged()

        End Set
        Get

            Return Me.m_Gamma

        End Get
    End Property

    Public Property FileName() As String
        Set(ByVal Value As String)

            ' LoadPicture runs before the name is stored, so a failed load leaves FileName
            ' unchanged; the already loaded name skips the reload.
            If Not (Value = Me.m_strFileLoaded) Then Me.LoadPicture(Value)
            Me.m_strFileName = Value

        End Set
        Get

            Return Me.m_strFileName

        End Get
    End Property

    ''' <summary>
    ''' Get the loaded picture size
    ''' </summary>
    Public ReadOnly Property Size() As Size
        Get
            Return Me.m_PicSize
        End Get
    End Property

    ''' <summary>
    ''' Returns the color at a given vector (PUV).
    ''' </summary>
    ''' <param name="pUV">The referenced vector</param>
    ''' <returns></returns>
    ''' <remarks>Added with N3D v1.0.2436</remarks>
    Public Function GetPixel(ByRef pUV As PointF2D) As ColorF

        ' UV in 0..1 maps to 0..Width-1 and 0..Height-1. Example: width 256 and u 0.5 give 127.5.
        Dim X As Single = pUV.x * (m_PicSize.Width - 1)
        Dim Y As Single = pUV.y * (m_PicSize.Height - 1)

        If m_bBifilter Then
            Return GetBifilterValue(X, Y)
        Else
            ' CType rounds halves to even, so 127.5 reads column 128.
            Return GetValue(CType(X, Int32), CType(Y, Int32))
        End If

    End Function

    ''' <summary>
    ''' Returns the color of a given vector.
    ''' </summary>
    ''' <param name="TX, TY">The coordinates of the vector</param>
    ''' <remarks>2D Linear Interpolation used</remarks>
    Protected Overridable Function GetBifilterValue(ByVal TX As Single, _
                                                    ByVal TY As Single) As ColorF

        Dim x, x1 As Integer

        x = CType(TX, Integer)

        Dim vWeightX1 As Single = TX - x
        x1 = x + Math.Sign(vWeightX1)
        vWeightX1 = Math.Abs(vWeightX1)

        ' When x1 differs from x this is 1 - vWeightX1, so the nearer column gets the larger
        ' weight.
        Dim vWeightX As Single = Math.Abs(TX - x1)

        Dim y, y1 As Integer
        y = CType(TY, Integer)

        Dim vWeightY1 As Single = TY - y
        y1 = y + Math.Sign(vWeightY1)
        vWeightY1 = Math.Abs(vWeightY1)

        Dim vWeightY As Single = Math.Abs(TY - y1)

        ''''''''''''''''''''
        ' Bifilter

        Dim vWeight_BR, vWeight_BL, vWeight_UR, vWeight_UL As Single

        ' Every branch keeps the weights summing to 1, so results stay in GetValue's range.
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
            vWeight_BR = vWeightX1 * vWeightY1
            vWeight_BL = vWeightX * vWeightY1

            vWeight_UR = vWeightX1 * vWeightY
            vWeight_UL = vWeightX * vWeightY

        End If

        ''''''''''''''''''''
        ' Clamp

        x = modCommons.Clamp(x, 0, Me.m_PicSize.Width - 1)
        ' Clamping after weighting makes edge samples reread the border pixel.
        x1 = modCommons.Clamp(x1, 0, Me.m_PicSize.Width - 1)

        y = modCommons.Clamp(y, 0, Me.m_PicSize.Height - 1)
        y1 = modCommons.Clamp(y1, 0, Me.m_PicSize.Height - 1)

        ' The scale of the result is whatever the subclass's GetValue returns.
        Return vWeight_UL * Me.GetValue(x, y) + _
               vWeight_UR * Me.GetValue(x1, y) + _
               vWeight_BL * Me.GetValue(x, y1) + _
               vWeight_BR * Me.GetValue(x1, y1)

    End Function

#End Region

#End Region

End Class
End Namespace
