' Holds the engine's color types. ColorF keeps red, green and blue as Single values, mostly on a
' 0..1 scale, and provides channel-wise arithmetic. It converts to and from System.Drawing.Color,
' packed ARGB, bitmap byte or 16-bit buffers, and space-separated text. ColorFEditor and
' ColorFConverter are attached to ColorF by attributes; they let the property grid show and edit a
' ColorF by converting it to a Color and back, which rounds each channel to a 1/255 step. RTColor
' bundles diffuse, specular and emission ColorF channels with alpha and depth, and keeps the sum
' of the channels in Color. HSV and Spectrum convert to and from ColorF through HSV formulas and
' three-sample XYZ matrices, and a Spectrum's arrays exist only after Initialize has run.
#Region " IMPORTS "
Imports System.ComponentModel
Imports System.Windows.Forms.Design
Imports System.Drawing.Design
Imports System.Windows.Forms
Imports System.Drawing
#End Region

Namespace N3DColor

#Region " COLOR F (3 float) "
    ''' <summary>
    ''' The Editor and TypeConverter attributes send the design-time display, editing and text
    ''' conversion of every ColorF property through ColorFEditor and ColorFConverter below.
    ''' </summary>
    <Editor(GetType(ColorFEditor), GetType(System.Drawing.Design.UITypeEditor)), TypeConverter(GetType(ColorFConverter))> _
    Public Structure ColorF
        Implements IFormattable, IParseable(Of ColorF)

        ''' <summary>
        ''' Channels are public and mutable, and nothing clamps them on assignment. Most members
        ''' treat 0..1 as the displayable range, while ToArgb and ToColor(False) read them on a
        ''' 0..255 scale.
        ''' </summary>
        Public R, G, B As Single
#Region " INIT "
        Public Sub New(ByVal v_Grey As Single)
            Me.R = v_Grey
            Me.G = v_Grey
            Me.B = v_Grey
        End Sub
        Public Sub New(ByVal v_R As Single, ByVal v_G As Single, ByVal v_B As Single)
            Me.R = v_R
            Me.G = v_G
            Me.B = v_B
        End Sub
        ''' <summary>
        ''' 0.003921568 is just under 1/255, so a byte channel of 255 maps to 0.99999984 and 128
        ''' maps to about 0.50196. BuildByColor uses the same factor.
        ''' </summary>
        Public Sub New(ByVal v_Color As System.Drawing.Color)
            Me.R = v_Color.R * 0.003921568F
            Me.G = v_Color.G * 0.003921568F
            Me.B = v_Color.B * 0.003921568F
        End Sub
        Public Sub set_Values(ByVal v_R As Single, ByVal v_G As Single, ByVal v_B As Single)
            Me.R = v_R
            Me.G = v_G
            Me.B = v_B
        End Sub
        Public Sub set_Values(ByVal v_Grey As Single)
            Me.R = v_Grey
            Me.G = v_Grey
            Me.B = v_Grey
        End Sub
#End Region

        Public Shared ReadOnly Null As ColorF
        Public Shared ReadOnly Zero As New ColorF(0.0)
        Public Shared ReadOnly One As New ColorF(1.0)

#Region " OPERAZIONI (+) "
        Public Shared Operator +(ByVal A As ColorF, ByVal B As ColorF) As ColorF
            Return New ColorF(A.R + B.R, A.G + B.G, A.B + B.B)
        End Operator
        ''' <summary>
        ''' Adding a Single adds it to all three channels with no clamping, so (0.2, 0.5, 1) + 0.1
        ''' gives (0.3, 0.6, 1.1).
        ''' </summary>
        Public Shared Operator +(ByVal A As ColorF, ByVal k As Single) As ColorF
            Return New ColorF(A.R + k, A.G + k, A.B + k)
        End Operator
        ''' <summary>
        ''' Sum and Multiply take their arguments ByRef but only read them. The instance overloads
        ''' accumulate into this value in place instead of returning a new one.
        ''' </summary>
        Public Shared Function Sum(ByRef A As ColorF, ByRef B As ColorF) As ColorF
            Return New ColorF(A.R + B.R, A.G + B.G, A.B + B.B)
        End Function
        Public Sub Sum(ByRef A As ColorF)
            Me.R += A.R
            Me.G += A.G
            Me.B += A.B
        End Sub
#End Region

#Region " OPERAZIONI (*) "
        Public Shared Operator *(ByVal k As Single, ByVal A As ColorF) As ColorF
            Return New ColorF(k * A.R, k * A.G, k * A.B)
        End Operator
        Public Shared Operator *(ByVal A As ColorF, ByVal k As Single) As ColorF
            Return New ColorF(k * A.R, k * A.G, k * A.B)
        End Operator
        ''' <summary>
        ''' Division multiplies by the reciprocal, so k = 0 gives infinite channels, or NaN for a
        ''' zero channel, instead of raising an exception.
        ''' </summary>
        Public Shared Operator /(ByVal A As ColorF, ByVal k As Single) As ColorF
            Dim pK As Single = 1.0F / k
            Return New ColorF(A.R * pK, A.G * pK, A.B * pK)
        End Operator
        ''' <summary>
        ''' Color times color multiplies channel by channel, so (1, 0.5, 0.2) * (0.5, 0.5, 0.5)
        ''' gives (0.5, 0.25, 0.1).
        ''' </summary>
        Public Shared Operator *(ByVal A As ColorF, ByVal B As ColorF) As ColorF
            Return New ColorF(A.R * B.R, A.G * B.G, A.B * B.B)
        End Operator
        Public Shared Function Multiply(ByRef A As ColorF, ByRef B As ColorF) As ColorF
            Return New ColorF(A.R * B.R, A.G * B.G, A.B * B.B)
        End Function
        Public Sub Multiply(ByRef A As ColorF)
            Me.R *= A.R
            Me.G *= A.G
            Me.B *= A.B
        End Sub
#End Region

#Region " OPERAZIONI (-) "
        Public Shared Operator -(ByVal A As ColorF, ByVal B As ColorF) As ColorF
            Return New ColorF(A.R - B.R, A.G - B.G, A.B - B.B)
        End Operator
#End Region

#Region " OPERAZIONI (=) "
        ''' <summary>
        ''' Equality compares exact Single values with no tolerance. A NaN channel makes = return
        ''' False and &lt;&gt; return True, even when a value is compared with itself.
        ''' </summary>
        Public Shared Operator =(ByVal A As ColorF, ByVal B As ColorF) As Boolean
            If A.R <> B.R Then Return False
            If A.G <> B.G Then Return False
            If A.B <> B.B Then Return False
            Return True
        End Operator
        Public Shared Operator <>(ByVal A As ColorF, ByVal B As ColorF) As Boolean
            If A.R <> B.R Then Return True
            If A.G <> B.G Then Return True
            If A.B <> B.B Then Return True
            Return False
        End Operator
#End Region

#Region " Funzioni Erroneamente Registrate "
        ''' <summary>
        ''' VB's ^ computes in Double and the result is narrowed back to Single. A negative channel
        ''' with a fractional k yields NaN.
        ''' </summary>
        Public Shared Operator ^(ByVal A As ColorF, ByVal k As Single) As ColorF
            Return New ColorF(A.R ^ k, A.G ^ k, A.B ^ k)
        End Operator
#End Region

#Region " GESTIONE "
        ''' <summary>
        ''' Plain unweighted mean of the three channels, so (0.3, 0.6, 0.9) gives about 0.6.
        ''' </summary>
        Public Function Average() As Single
            ' Funzione che restituisce il valore medio del colore.
            Return (R + G + B) * 0.3333333F
        End Function
#End Region

#Region " CONVERSIONI "
        ''' <summary>
        ''' Reads elements 0 to 2 only. An array shorter than three throws IndexOutOfRangeException,
        ''' and extra elements are ignored.
        ''' </summary>
        Public Shared Function BuildByArray(ByRef arCol() As Single) As ColorF
            Return New ColorF(arCol(0), arCol(1), arCol(2))
        End Function
        Public Shared Function BuildByColor(ByRef v_Color As System.Drawing.Color) As ColorF
            Return New ColorF(v_Color.R * 0.003921568F, v_Color.G * 0.003921568F, v_Color.B * 0.003921568F)
        End Function
        ''' <summary>
        ''' Returns a new three-element Single array typed as Array, in R, G, B order, which is the
        ''' layout BuildByArray reads back.
        ''' </summary>
        Public Function ToArray() As Array
            Dim arResult(2) As Single
            arResult(0) = Me.R
            arResult(1) = Me.G
            arResult(2) = Me.B
            Return arResult
        End Function

        ''' <summary>
        ''' With bToByte True, 0..1 channels are scaled to 0..255; with False, they are taken as
        ''' already on that scale. Assigning the Single to an Integer rounds half to even, so R =
        ''' 0.5 gives 127.5 and then 128. A value such as 1.2 gives 306 and is clamped to 255,
        ''' because Color.FromArgb throws outside 0..255. The three-argument FromArgb gives an
        ''' opaque color.
        ''' </summary>
        Public Function ToColor(ByVal bToByte As Boolean) As Color
            Dim v_R, v_G, v_B As Integer
            If bToByte Then v_R = R * 255.0F Else v_R = R
            Select Case v_R
                Case Is > 255
                    v_R = 255
                Case Is < 0
                    v_R = 0
            End Select
            If bToByte Then v_G = G * 255.0F Else v_G = G
            Select Case v_G
                Case Is > 255
                    v_G = 255
                Case Is < 0
                    v_G = 0
            End Select
            If bToByte Then v_B = B * 255.0F Else v_B = B
            Select Case v_B
                Case Is > 255
                    v_B = 255
                Case Is < 0
                    v_B = 0
            End Select
            Return Color.FromArgb(v_R, v_G, v_B)
        End Function
#Region " TO BITMAP BUFFER "
        ''' <summary>
        ''' Writes three bytes starting at Offset in blue, green, red order, the byte layout of GDI+
        ''' 24- and 32-bit RGB pixels in locked bitmap data. The caller must leave at least three
        ''' bytes from Offset. Channels at or above 1 become 255 and negative channels become 0.
        ''' </summary>
        Public Sub ToBMPBuffer(ByRef Buffer() As Byte, ByVal Offset As Integer)
            ' Permette di convertire il colore dall'attuale formato float al formato LockBuffer della struttura BitmapData.
            Dim v_R, v_G, v_B As Byte
            Select Case R
                Case Is >= 1.0F
                    v_R = 255
                Case Is < 0.0F
                    v_R = 0
                Case Else
                    ' Inside the range, CType rounds to nearest with halves to even, so 0.5 gives
                    ' 127.5 and then 128.
                    v_R = CType(R * 255.0F, Byte)
            End Select
            Select Case G
                Case Is >= 1.0F
                    v_G = 255
                Case Is < 0.0F
                    v_G = 0
                Case Else
                    v_G = CType(G * 255.0F, Byte)
            End Select
            Select Case B
                Case Is >= 1.0F
                    v_B = 255
                Case Is < 0.0F
                    v_B = 0
                Case Else
                    v_B = CType(B * 255.0F, Byte)
            End Select
            Buffer(Offset + 2) = v_R
            Buffer(Offset + 1) = v_G
            Buffer(Offset) = v_B
        End Sub
        ''' <summary>
        ''' Uses the same blue, green, red layout as ToBMPBuffer, but with 16-bit slots. Each
        ''' channel is scaled by sWeight and by 65535 and clamped to 0..65535, so R = 0.5 with
        ''' sWeight = 0.5 stores 16384 (16383.75 rounded). The slot is overwritten, not added to.
        ''' </summary>
        Public Sub ToABuffer(ByRef ABuffer() As UInt16, ByVal sWeight As Single, ByVal Offset As Integer)
            ' Permette di convertire il colore dall'attuale formato float al formato LockBuffer della struttura BitmapData.
            Dim _R, _G, _B As Integer
            _R = R * sWeight * 65535.0F
            Select Case _R
                Case Is > 65535
                    _R = 65535
                Case Is < 0
                    _R = 0
            End Select
            _G = G * sWeight * 65535.0F
            Select Case _G
                Case Is > 65535
                    _G = 65535
                Case Is < 0
                    _G = 0
            End Select
            _B = B * sWeight * 65535.0F
            Select Case _B
                Case Is > 65535
                    _B = 65535
                Case Is < 0
                    _B = 0
            End Select

            ABuffer(Offset + 2) = _R
            ABuffer(Offset + 1) = _G
            ABuffer(Offset) = _B
        End Sub

#End Region
#End Region

#Region " MIX "
        ''' <summary>
        ''' Per channel, Perc sets how much of First to keep and the rest comes from Second: R =
        ''' First.R × Perc.R + Second.R × (1 − Perc.R). With First.R = 1, Second.R = 0 and Perc.R =
        ''' 0.25, the result R is 0.25. Perc values outside 0..1 extrapolate instead of clamping.
        ''' </summary>
        Public Shared Function Blend(ByRef First As ColorF, ByRef Second As ColorF, ByRef Perc As ColorF) As ColorF
            Return New ColorF(First.R * Perc.R + Second.R * (1 - Perc.R), First.G * Perc.G + Second.G * (1 - Perc.G), First.B * Perc.B + Second.B * (1 - Perc.B))
        End Function
#End Region

        ''' <summary>
        ''' True only when all three channels are negative infinity; one finite channel makes it
        ''' False.
        ''' </summary>
        Public ReadOnly Property IsNull() As Boolean
            Get
                Return (System.Single.IsNegativeInfinity(R) And System.Single.IsNegativeInfinity(G) And System.Single.IsNegativeInfinity(B))
            End Get
        End Property
        ''' <summary>
        ''' The resulting RTColor has Color and DiffuseChannel both equal to this value, while
        ''' specular, emission, alpha and depth stay zero.
        ''' </summary>
        Public Function ToRTColor() As RTColor
            Return New RTColor(Me)
        End Function
#Region " VERIFICA "
        Public Function CheckPositiveNoZero() As Boolean
            ' True when at least one channel is strictly positive, so (0, 0, 0.1) passes and (0,
            ' -1, 0) fails. Or does not short-circuit, so all three comparisons run.
            Return R > 0.0F Or G > 0.0F Or B > 0.0F
        End Function
#End Region

#Region " FORMATTAZIONE STRINGA "
        ''' <summary>
        ''' Expects channels on a 0..255 scale, unlike ToBMPBuffer. The clamping writes back into R,
        ''' G and B, so calling it changes the structure it is called on. Each channel is then
        ''' rounded to Integer and packed under an alpha byte of FF, so (255, 128, 0) gives
        ''' &amp;HFFFF8000.
        ''' </summary>
        Public Function ToArgb() As Int32
            Select Case R
                Case Is > 255.0F
                    R = 255.0F
                Case Is < 0.0F
                    R = 0.0F
            End Select
            Select Case G
                Case Is > 255.0F
                    G = 255.0F
                Case Is < 0.0F
                    G = 0.0F
            End Select
            Select Case B
                Case Is > 255.0F
                    B = 255.0F
                Case Is < 0.0F
                    B = 0.0F
            End Select
            ' &HFF000000 is a negative Integer literal, so the packed result always has the Int32
            ' sign bit set.
            Return &HFF000000 Or CType(R, Integer) << 16 Or CType(G, Integer) << 8 Or CType(B, Integer)
        End Function

        ''' <summary>
        ''' Ignores format and writes the three channels separated by single spaces, using the
        ''' provider's number format. This is the layout Parse splits on.
        ''' </summary>
        Public Overloads Function ToString(ByVal format As String, ByVal formatProvider As System.IFormatProvider) As String Implements System.IFormattable.ToString
            Return R.ToString(formatProvider) + " " + G.ToString(formatProvider) + " " + B.ToString(formatProvider)
        End Function
        ''' <summary>
        ''' Also ignores format and always uses modNow3D.g_EngCultureInfo, the same culture the
        ''' one-argument Parse reads with. The parameterless ToString routes here.
        ''' </summary>
        Public Overloads Function ToString(ByVal format As String) As String
            Return ToString("", modNow3D.g_EngCultureInfo)
        End Function
        Public Overrides Function ToString() As String
            Return ToString("")
        End Function
        Public Overloads Function ToString(ByVal formatProvider As IFormatProvider) As String
            Return ToString("", formatProvider)
        End Function

#End Region

#Region " Gestione Import "
        ''' <summary>
        ''' This is an instance method because IParseable requires one, and the current value is not
        ''' used. Value must split on single spaces into exactly three numbers, so "0.5 1 0" gives
        ''' (0.5, 1, 0). A double or trailing space produces extra empty parts and fails.
        ''' </summary>
        Public Function Parse(ByVal Value As String, ByVal formatProvider As System.IFormatProvider) As ColorF Implements IParseable(Of ColorF).Parse
            Try
                Dim v_ofArray As String() = Split(Value, " ")
                If v_ofArray.Length = 3 Then
                    Dim v_R, v_G, v_B As Single
                    v_R = Single.Parse(v_ofArray(0), formatProvider)
                    v_G = Single.Parse(v_ofArray(1), formatProvider)
                    v_B = Single.Parse(v_ofArray(2), formatProvider)
                    Return New ColorF(v_R, v_G, v_B)
                End If
                ' Reached when the part count is wrong. This and any Single.Parse failure are
                ' caught below and rethrown as one "ColorF type mismatch" exception, with the
                ' original as InnerException.
                Throw New Exception
            Catch ex As Exception
                Throw New Exception("ColorF type mismatch", ex)
            End Try
        End Function
        Public Function Parse(ByVal Value As String) As ColorF
            Return Parse(Value, modNow3D.g_EngCultureInfo)
        End Function
#End Region

    End Structure
#End Region

#Region " COLOR UI EDITOR "
    ''' <summary>
    ''' Reuses the standard color picker: the ColorF is turned into a Color with ToColor(True),
    ''' edited, and turned back with BuildByColor.
    ''' </summary>
    Friend Class ColorFEditor
        Inherits ColorEditor

        ''' <summary>
        ''' Always returns a ColorF, even when given a Color. The round trip rounds each channel to
        ''' a 1/255 step and clamps it to 0..1, so R = 0.5 comes back as about 0.50196 and R = 1.5
        ''' comes back as about 1.
        ''' </summary>
        Public Overrides Function EditValue(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal provider As System.IServiceProvider, ByVal value As Object) As Object
            Dim v_CListV As ColorF
            Dim v_CListN As Color
            If TypeOf value Is ColorF Then
                v_CListV = CType(value, ColorF)
                v_CListN = v_CListV.ToColor(True)
            Else
                v_CListN = CType(value, Color)
            End If
            Dim v_EV As Object = MyBase.EditValue(context, provider, v_CListN)
            Dim v_EditResult As Color = CType(v_EV, Color)
            Return ColorF.BuildByColor(v_EditResult)
        End Function
        ''' <summary>
        ''' Passes the base painter a new PaintValueEventArgs that keeps the context, graphics and
        ''' bounds but carries the converted Color as its value.
        ''' </summary>
        Public Overrides Sub PaintValue(ByVal e As System.Drawing.Design.PaintValueEventArgs)
            Dim v_CListV As ColorF
            Dim v_CListN As Color
            If TypeOf (e.Value) Is ColorF Then
                v_CListV = CType(e.Value, ColorF)
                v_CListN = v_CListV.ToColor(True)
            Else
                v_CListN = CType(e.Value, Color)
            End If
            Dim v_PVE As New System.Drawing.Design.PaintValueEventArgs(e.Context, v_CListN, e.Graphics, e.Bounds)
            MyBase.PaintValue(v_PVE)
        End Sub
    End Class
    ''' <summary>
    ''' Converts between ColorF and the text and Color values the base ColorConverter understands.
    ''' It always goes through a Color, so the same 1/255 rounding as in the editor applies.
    ''' </summary>
    Friend Class ColorFConverter
        Inherits ColorConverter

        Public Overrides Function CanConvertFrom(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal sourceType As System.Type) As Boolean
            If sourceType Is GetType(String) Then Return True
            If sourceType Is GetType(Color) Then Return True
            Return MyBase.CanConvertFrom(context, sourceType)
        End Function
        Public Overrides Function ConvertFrom(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal culture As System.Globalization.CultureInfo, ByVal value As Object) As Object
            ' A Color is converted directly. Anything else, such as a string, is first parsed by
            ' ColorConverter into a Color, so the text follows that converter's color syntax, not
            ' the space-separated form of ColorF.Parse.
            If TypeOf value Is Color Then Return ColorF.BuildByColor(CType(value, Color))
            Dim v_CC As Color = CType(MyBase.ConvertFrom(context, culture, value), Color)
            Return ColorF.BuildByColor(v_CC)
        End Function
        Public Overrides Function ConvertTo(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal culture As System.Globalization.CultureInfo, ByVal value As Object, ByVal destinationType As System.Type) As Object
            Dim v_CListV As ColorF
            ' Only string targets get the ColorF replaced by its Color, so the grid shows it the
            ' way the base converter formats colors. Other targets pass the value unchanged to the
            ' base.
            If destinationType Is GetType(String) Then
                If TypeOf value Is ColorF Then
                    v_CListV = CType(value, ColorF)
                    value = v_CListV.ToColor(True)
                End If
            End If
            Return MyBase.ConvertTo(context, culture, value, destinationType)
        End Function

        Public Overrides Function CanConvertTo(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal destinationType As System.Type) As Boolean
            If destinationType Is GetType(ColorF) Then Return True
            Return MyBase.CanConvertTo(context, destinationType)
        End Function
    End Class
#End Region

#Region " RTCOLOR "
    ''' <summary>
    ''' The five-argument constructor sets Color to Diffuse + Specular + Emission. Every operator
    ''' builds its result through that constructor, so the result's Color is recomputed from the
    ''' combined channels and the operands' own Color fields are never read.
    ''' </summary>
    Public Structure RTColor
        ' Classe che serve a memorizzare le componenti principali di come è formato il raytracing.
        Public Color As ColorF
        Public Alpha, Depth As Single
        Public DiffuseChannel As ColorF
        Public SpecularChannel As ColorF
        Public EmissionChannel As ColorF
        ''' <summary>
        ''' Sets Color and DiffuseChannel to the same value and leaves the other two channels, Alpha
        ''' and Depth at zero, so Color already equals the channel sum here.
        ''' </summary>
        Public Sub New(ByVal v_Color As ColorF)
            Me.Color = v_Color

            Me.DiffuseChannel = v_Color
        End Sub
        ''' <summary>
        ''' Color is the plain channel sum with no clamping, so diffuse (0.6, 0, 0) plus specular
        ''' (0.5, 0.5, 0.5) gives (1.1, 0.5, 0.5).
        ''' </summary>
        Public Sub New(ByVal v_DiffuseChannel As ColorF, ByVal v_SpecularChannel As ColorF, ByVal v_EmissionChannel As ColorF, ByVal v_Alpha As Single, ByVal v_Depth As Single)
            Me.DiffuseChannel = v_DiffuseChannel : Me.SpecularChannel = v_SpecularChannel : Me.EmissionChannel = v_EmissionChannel
            Me.Color = Me.DiffuseChannel + Me.SpecularChannel + Me.EmissionChannel
            Me.Alpha = v_Alpha
            Me.Depth = v_Depth
        End Sub
        Public Shared ReadOnly Zero As New RTColor(ColorF.Zero)
        Public Shared Operator +(ByVal A As RTColor, ByVal B As RTColor) As RTColor
            Return New RTColor(A.DiffuseChannel + B.DiffuseChannel, A.SpecularChannel + B.SpecularChannel, A.EmissionChannel + B.EmissionChannel, A.Alpha + B.Alpha, A.Depth + B.Depth)
        End Operator
        Public Shared Operator *(ByVal k As Single, ByVal A As RTColor) As RTColor
            Return New RTColor(k * A.DiffuseChannel, k * A.SpecularChannel, k * A.EmissionChannel, k * A.Alpha, k * A.Depth)
        End Operator
        Public Shared Operator *(ByVal A As RTColor, ByVal k As Single) As RTColor
            Return New RTColor(k * A.DiffuseChannel, k * A.SpecularChannel, k * A.EmissionChannel, k * A.Alpha, k * A.Depth)
        End Operator
        ''' <summary>
        ''' Products are taken channel by channel before summing, so Color becomes D1·D2 + S1·S2 +
        ''' E1·E2, not the product of the two Color sums. With diffuse and specular both 0.5 in each
        ''' operand, each Color is 1, but the result's Color is 0.25 + 0.25 = 0.5.
        ''' </summary>
        Public Shared Operator *(ByVal A As RTColor, ByVal B As RTColor) As RTColor
            Return New RTColor(A.DiffuseChannel * B.DiffuseChannel, A.SpecularChannel * B.SpecularChannel, A.EmissionChannel * B.EmissionChannel, A.Alpha * B.Alpha, A.Depth * B.Depth)
        End Operator
        Public Shared Operator -(ByVal A As RTColor, ByVal B As RTColor) As RTColor
            Return New RTColor(A.DiffuseChannel - B.DiffuseChannel, A.SpecularChannel - B.SpecularChannel, A.EmissionChannel - B.EmissionChannel, A.Alpha - B.Alpha, A.Depth - B.Depth)
        End Operator
        ''' <summary>
        ''' Only the three color channels are raised to k; Alpha and Depth are carried over from A
        ''' unchanged.
        ''' </summary>
        Public Shared Operator ^(ByVal A As RTColor, ByVal k As Single) As RTColor
            Return New RTColor(A.DiffuseChannel ^ k, A.SpecularChannel ^ k, A.EmissionChannel ^ k, A.Alpha, A.Depth)
        End Operator
        ''' <summary>
        ''' Returns the stored field, so it reflects direct edits to Color but not later direct
        ''' edits to the three channels.
        ''' </summary>
        Public Function ToColorF() As ColorF
            Return Me.Color
        End Function
    End Structure
#End Region

#Region " DEPRECATE "
    ''' <summary>
    ''' Converts between ColorF and hue, saturation and value. BuildByColorF stores Hue = -1 when
    ''' saturation is zero, and ToColorF ignores Hue in that case.
    ''' </summary>
    Public Structure HSV
        Public Hue As Single       ' HSV Hue Value 0..360[°]
        Public Saturation As Single  ' HSV Saturation 0..1
        Public Value As Single       ' HSV Value 0..1
        Public Sub New(ByVal v_Hue As Single, ByVal v_Saturation As Single, ByVal v_Value As Single)
            Me.Hue = v_Hue
            Me.Saturation = v_Saturation
            Me.Value = v_Value
        End Sub
        Public Sub set_Values(ByVal v_Hue As Single, ByVal v_Saturation As Single, ByVal v_Value As Single)
            Me.Hue = v_Hue
            Me.Saturation = v_Saturation
            Me.Value = v_Value
        End Sub
        ''' <summary>
        ''' This is an instance method that does not read its own fields; it builds and returns a
        ''' new HSV. For (0.5, 0, 1): Max = 1, Min = 0, Value = 1, Saturation = 1, and blue is the
        ''' maximum, so Hue = (4 + 0.5) × 60 = 270.
        ''' </summary>
        Public Function BuildByColorF(ByRef v_Color As ColorF) As HSV
            ' This is the Function that converts an RGB color into a HSV color.
            ' Input is in [0, 1]-Range (R,G,B respectivly)
            ' e.g. 0.5, 0, 1
            ' Output is in Hue Format [0, 360] and  [o, 1] [0, 1]
            Dim Max As Single = MAX3(v_Color.R, v_Color.G, v_Color.B)
            Dim Min As Single = MIN3(v_Color.R, v_Color.G, v_Color.B)
            Dim v_Result As New HSV
            v_Result.Value = Max                   ' Value
            ' Black has Max = 0, so saturation is set to 0 there instead of dividing by zero.
            If Max <> 0.0F Then
                v_Result.Saturation = CType(Max - Min, Single) / Max ' Saturation
            Else
                v_Result.Saturation = 0.0F
            End If
            If v_Result.Saturation = 0.0F Then
                v_Result.Hue = -1.0F                                   ' Hue
            Else
                Dim d As Single = Max - Min ' [0, 1]
                ' When two channels tie for the maximum, red is checked first and then green. So
                ' (1, 1, 0) takes the red branch and gives (1 − 0) / 1 × 60 = 60.
                If (v_Color.R = Max) Then
                    v_Result.Hue = CType(v_Color.G - v_Color.B, Single) / CType(d, Single)            ' Between Yellow ^ Magenta 
                Else
                    If (v_Color.G = Max) Then
                        v_Result.Hue = 2.0F + CType(v_Color.B - v_Color.R, Single) / CType(d, Single) ' Between Cyan ^ Yellow 
                    Else
                        Dim d_c1 As Single = CType(v_Color.R - v_Color.G, Single) / CType(d, Single)
                        If (v_Color.B = Max) Then v_Result.Hue = 4.0F + d_c1 ' Between Magenta ^ Cyan
                    End If
                End If

                v_Result.Hue = v_Result.Hue * 60
                ' The red branch gives a negative sector when G < B, and it wraps into 0..360: (1,
                ' 0, 0.5) gives -0.5 × 60 + 360 = 330.
                If v_Result.Hue < 0 Then v_Result.Hue = v_Result.Hue + 360.0F
            End If
            Return v_Result
        End Function
        ''' <summary>
        ''' Hue is read into a local copy (360 becomes 0, then the value is divided by 60), so the
        ''' structure is not changed and repeated calls give the same result. A hue
        ''' outside 0..360 gives a sector outside 0..5, no case matches, and the result is black.
        ''' Example: (108, 1, 0.4) gives sector 1, fraction 0.8 and result (0.08, 0.4, 0).
        ''' </summary>
        Public Function ToColorF() As ColorF
            ' This is the Function that converts a HSV color into a RGB color.
            ' Input is in Hue Format [0, 360] and [o, 1] for [0, 1]
            ' e.g. 108, 1, 0.4
            ' Output is in [0, 1]-Range (R,G,B respectivly)

            Dim n_R, n_G, n_B, n_Vmin, n_a, n_Vinc, n_Vdec, n_i As Single
            With Me
                If .Saturation = 0.0F Then
                    ' Acromatico
                    n_R = .Value
                    n_G = .Value
                    n_B = .Value
                Else
                    Dim n_h As Single = .Hue
                    If (n_h = 360.0F) Then n_h = 0.0F
                    n_h = n_h / 60
                    n_i = CType(System.Math.Floor(n_h), Single)
                    n_a = n_h - n_i
                    ' As the fraction n_a goes from 0 to 1, n_Vinc falls from Value to n_Vmin and
                    ' n_Vdec rises from n_Vmin to Value. Each sector uses one of them for its
                    ' changing channel.
                    n_Vmin = .Value * (1.0F - .Saturation)
                    n_Vinc = .Value * (1.0F - (.Saturation * n_a))
                    n_Vdec = .Value * (1.0F - (.Saturation * (1.0F - n_a)))

                    Select Case n_i
                        Case 0.0F
                            n_R = .Value : n_G = n_Vdec : n_B = n_Vmin
                        Case 1.0F
                            n_R = n_Vinc : n_G = .Value : n_B = n_Vmin
                        Case 2.0F
                            n_R = n_Vmin : n_G = .Value : n_B = n_Vdec
                        Case 3.0F
                            n_R = n_Vmin : n_G = n_Vinc : n_B = .Value
                        Case 4.0F
                            n_R = n_Vdec : n_G = n_Vmin : n_B = .Value
                        Case 5.0F
                            n_R = .Value : n_G = n_Vmin : n_B = n_Vinc
                    End Select
                End If
            End With

            Return New ColorF(n_R, n_G, n_B)
        End Function
    End Structure
    ''' <summary>
    ''' Holds three color samples in c, plus per-sample weights for X, Y and Z. A Spectrum made with
    ''' plain New Spectrum has c and all weight arrays set to Nothing. Only GetDefault and the
    ''' constructors with arguments call Initialize, and every method here indexes those arrays.
    ''' </summary>
    Public Structure Spectrum
        Private Const cstCOLOR_SAMPLES As Integer = 3
        Public c() As Single
        ''' <summary>
        ''' Reallocates c, so calling it on an existing Spectrum discards the samples and leaves
        ''' them at zero.
        ''' </summary>
        Public Sub Initialize()
            ReDim c(cstCOLOR_SAMPLES - 1)
            ReDim xweight(cstCOLOR_SAMPLES - 1)
            xweight(0) = 0.412453F
            xweight(1) = 0.35758F
            xweight(2) = 0.180423F

            ReDim yweight(cstCOLOR_SAMPLES - 1)
            yweight(0) = 0.212671F
            yweight(1) = 0.71516F
            yweight(2) = 0.072169F

            ReDim zweight(cstCOLOR_SAMPLES - 1)
            zweight(0) = 0.019334F
            zweight(1) = 0.119193F
            zweight(2) = 0.950227F
        End Sub
        Private xweight() As Single
        Private yweight() As Single
        Private zweight() As Single
        Public Shared Function GetDefault() As Spectrum
            GetDefault = New Spectrum
            GetDefault.Initialize()
        End Function
        Public Sub New(ByVal v As Single)
            Initialize()
            For i As Integer = 0 To cstCOLOR_SAMPLES - 1
                c(i) = v
            Next i
        End Sub
        ''' <summary>
        ''' Copies the first three elements of cs into the array Initialize just allocated, so later
        ''' changes to cs do not reach the Spectrum. An array shorter than three throws
        ''' IndexOutOfRangeException.
        ''' </summary>
        Public Sub New(ByVal cs() As Single)
            Initialize()
            For i As Integer = 0 To cstCOLOR_SAMPLES - 1
                c(i) = cs(i)
            Next i
        End Sub

        ''' <summary>
        ''' Copying the structure copies only array references, so c is cloned before adding, which
        ''' keeps A's samples unchanged. The weight arrays stay shared with A, and these operators
        ''' never write them.
        ''' </summary>
        Public Shared Operator +(ByVal A As Spectrum, ByVal B As Spectrum) As Spectrum
            Dim r As Spectrum = A
            r.c = CType(A.c.Clone(), Single())
            For i As Integer = 0 To cstCOLOR_SAMPLES - 1
                r.c(i) += B.c(i)
            Next
            Return r
        End Operator
        ''' <summary>
        ''' Clones c the same way, so B is left untouched; 2 × (0.1, 0.2, 0.3) gives (0.2, 0.4,
        ''' 0.6).
        ''' </summary>
        Public Shared Operator *(ByVal A As Single, ByVal B As Spectrum) As Spectrum
            Dim r As Spectrum = B
            r.c = CType(B.c.Clone(), Single())
            For i As Integer = 0 To cstCOLOR_SAMPLES - 1
                r.c(i) *= A
            Next
            Return r
        End Operator
        Public Shared Operator *(ByVal B As Spectrum, ByVal A As Single) As Spectrum
            Dim r As Spectrum = B
            r.c = CType(B.c.Clone(), Single())
            For i As Integer = 0 To cstCOLOR_SAMPLES - 1
                r.c(i) *= A
            Next
            Return r
        End Operator

        ''' <summary>
        ''' Each output is the dot product of c with one weight row. So c = (1, 1, 1) gives y =
        ''' 0.212671 + 0.71516 + 0.072169 = 1.0.
        ''' </summary>
        Public Sub ToXYZ(ByRef x As Single, ByRef y As Single, ByRef z As Single)
            x = 0.0
            y = 0.0
            z = 0.0
            For i As Integer = 0 To cstCOLOR_SAMPLES - 1
                x += xweight(i) * c(i)
                y += yweight(i) * c(i)
                z += zweight(i) * c(i)
            Next
        End Sub

        ''' <summary>
        ''' Overwrites c with a fixed 3×3 matrix applied to the X, Y and Z arguments, which are
        ''' ByRef but only read.
        ''' </summary>
        Public Sub FromXYZ(ByRef x As Single, ByRef y As Single, ByRef z As Single)
            c(0) = 3.240479 * x - 1.53715 * y - 0.498535 * z
            c(1) = -0.969256 * x + 1.875991 * y + 0.041556 * z
            c(2) = 0.055648 * x - 0.204043 * y + 1.057311 * z
        End Sub

        ''' <summary>
        ''' Gives the same value as the y output of ToXYZ, without computing x and z.
        ''' </summary>
        Public Function y() As Single
            Dim yy As Single = 0.0
            For i As Integer = 0 To cstCOLOR_SAMPLES - 1
                yy += yweight(i) * c(i)
            Next
            Return yy
        End Function

        ''' <summary>
        ''' Takes c to X, Y, Z with the weights and back through the same matrix FromXYZ uses. It
        ''' leaves c untouched and does not clamp the result.
        ''' </summary>
        Public Function ToColorF() As ColorF
            Dim v_X, v_Y, v_Z As Single
            ToXYZ(v_X, v_Y, v_Z)
            Return New ColorF(3.240479 * v_X - 1.53715 * v_Y - 0.498535 * v_Z, -0.969256 * v_X + 1.875991 * v_Y + 0.041556 * v_Z, 0.055648 * v_X - 0.204043 * v_Y + 1.057311 * v_Z)
        End Function
        ''' <summary>
        ''' Copies R, G and B into the three samples in that order.
        ''' </summary>
        Public Shared Function BuildByColorF(ByRef v_ColorF As ColorF) As Spectrum
            Dim grb(2) As Single
            grb(0) = v_ColorF.R
            grb(1) = v_ColorF.G
            grb(2) = v_ColorF.B
            Return New Spectrum(grb)
        End Function
    End Structure

#End Region

End Namespace
