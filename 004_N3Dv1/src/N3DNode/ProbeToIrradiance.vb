' Turns an image file into a colour for each direction. The node keeps nine colour coefficients in
' m_Prefilter and, in GetElaboration, evaluates a polynomial with constant, linear and quadratic
' terms of the In_Point direction on them, then applies the image's exposure and gamma factors.
' Changing FileName, Exposure or Gamma clears m_Prefiltered and calls Get_Prefilter_HDRDiffuseMap,
' unless m_JustPrefiltered is set. ReadAttributes sets that flag while it restores saved
' coefficients, so the restored values are not replaced during loading.
' Update_Prefilter_DiffuseMap_Coeffs adds one weighted sample into the nine-slot m_arPrefilter
' accumulator, using the same basis terms that GetPrefilterValue reads back from m_Prefilter.
Imports N3Dv1.N3DDrawing
Imports N3Dv1.N3DColor
Imports N3Dv1.N3DColor.ColorConverter
Imports N3Dv1.N3DNode.N3DConnection


Namespace N3DNode

    Public NotInheritable Partial Class ProbeToIrradiance
        Inherits BaseNode


#Region "Connection"

        ''' <summary>
        ''' GetElaboration writes the evaluated colour here, or ColorF.Zero when there is no image
        ''' or the image has an empty file name.
        ''' </summary>
        Public ReadOnly Out_Color As N3DConnection.Color

        ''' <summary>
        ''' Direction at which the coefficients are evaluated. Initialize sets it to Point3D.Zero,
        ''' so until it is connected only the constant terms contribute.
        ''' </summary>
        Public ReadOnly In_Point As N3DConnection.Point3D

#End Region


        ''' <summary>
        ''' Set to True by Initialize. The FileName setter sets Bifilter on the image to True
        ''' directly rather than from this field.
        ''' </summary>
        Protected m_bBifilter As Boolean

        ''' <summary>
        ''' Kept on the node so that an image created later by the FileName setter receives the
        ''' current value. Initialize resets it to 0.
        ''' </summary>
        Protected m_Exposure As Single

        ''' <summary>
        ''' Kept on the node for the same reason as m_Exposure. Initialize resets it to 1.
        ''' </summary>
        Protected m_Gamma As Single


        ''' <summary>
        ''' Created, replaced and disposed only by this node. It is Nothing until FileName is first
        ''' set, and Clear does not release it.
        ''' </summary>
        Private m_Image As ImageBase

        ''' <summary>
        ''' True only between the two points in ReadAttributes where it is set and cleared. While it
        ''' is True, the FileName, Exposure and Gamma setters skip the call to
        ''' Get_Prefilter_HDRDiffuseMap so that coefficients loaded from the file are kept.
        ''' </summary>
        Private m_JustPrefiltered As Boolean

        ''' <summary>
        ''' Cleared before every Get_Prefilter_HDRDiffuseMap call. The Prefilter setter sets it to
        ''' True whenever the new coefficients differ from Prefilter_Type.Zero.
        ''' </summary>
        Private m_Prefiltered As Boolean

        ''' <summary>
        ''' Nine colour coefficients read by GetPrefilterValue and saved as the "prefilter"
        ''' attribute.
        ''' </summary>
        Private m_Prefilter As Prefilter_Type


#Region "Initialize"

        ''' <summary>
        ''' Both connections have to exist before Initialize runs, because Initialize writes the
        ''' default value into In_Point.
        ''' </summary>
        Public Sub New()

            Out_Color = New N3DConnection.Color(Me)
            Me.m_colOutConnection.Add(Out_Color, "Color", False)

            In_Point = New N3DConnection.Point3D(Me)
            Me.m_colInConnection.Add(In_Point, "Point", False)

            modNow3D.Initialize()

            Initialize()

        End Sub

        Private Sub Initialize()

            Try

                m_Name = "ProbeToIrradiance"


                In_Point.SetValue(Point3D.Zero)


                'Render Redefinition

                m_bBifilter = True

                m_Exposure = 0

                m_Gamma = 1

                'Azzero il Prefilter

                Me.m_Prefilter.L00 = ColorF.Zero

                Me.m_Prefilter.L1_1 = ColorF.Zero
                Me.m_Prefilter.L10 = ColorF.Zero
                Me.m_Prefilter.L11 = ColorF.Zero

                Me.m_Prefilter.L2_1 = ColorF.Zero
                Me.m_Prefilter.L2_2 = ColorF.Zero
                Me.m_Prefilter.L20 = ColorF.Zero
                Me.m_Prefilter.L21 = ColorF.Zero
                Me.m_Prefilter.L22 = ColorF.Zero

                ' Whichever of the assignments above runs, every coefficient ends at Zero and both
                ' flags end False, so a new or cleared node outputs no light until coefficients
                ' are set or computed.
                Me.m_Prefilter = Prefilter_Type.Zero
                Me.m_Prefiltered = False
                Me.m_JustPrefiltered = False

            Catch ex As Exception

                Throw New N3DException.Exception(ex)

            End Try

        End Sub

#End Region

#Region "Clear"

        ''' <summary>
        ''' Restores the defaults (exposure 0, gamma 1, zero coefficients) but keeps m_Image and its
        ''' file name.
        ''' </summary>
        Public Overrides Sub Clear()

            Try

                MyBase.Clear()

                Initialize()

            Catch ex As Exception

                Throw New N3DException.Exception(ex)

            End Try

        End Sub

#End Region

#Region "Dispose"

        ''' <summary>
        ''' Connections and the image are disposed only on the disposing path. m_Image is dropped on
        ''' both paths, and the base class is always called.
        ''' </summary>
        Protected Overrides Sub Dispose(ByVal disposing As Boolean)

            If Not Me.m_Disposed Then

                If disposing Then

                    'Elimino tutte le connessioni 

                    Me.Out_Color.Dispose()
                    Me.In_Point.Dispose()

                    If Not Me.m_Image Is Nothing Then Me.m_Image.Dispose()

                End If

                Me.m_Image = Nothing


                'chiamo il dispose della mybase..

            End If

            MyBase.Dispose(disposing)

            Me.m_Disposed = True

        End Sub

#End Region

#Region "Property"

        ''' <summary>
        '''  Esposizione del file BITMAP.
        ''' </summary>
        Public Property Exposure() As Single
            Get
                Return Me.m_Exposure
            End Get
            Set(ByVal Value As Single)
                Me.m_Exposure = Value
                If Not Me.m_Image Is Nothing Then Me.m_Image.Exposure = Value

                ' While coefficients are being loaded in ReadAttributes, this call is skipped so
                ' they are not replaced.
                If Me.m_JustPrefiltered = False Then

                    Me.m_Prefiltered = False
                    Me.Get_Prefilter_HDRDiffuseMap()


                End If

            End Set
        End Property

        ''' <summary>
        ''' Gamma del file BITMAP.
        ''' </summary>
        Public Property Gamma() As Single
            Get
                Return Me.m_Gamma
            End Get
            Set(ByVal Value As Single)
                Me.m_Gamma = Value
                If Not Me.m_Image Is Nothing Then Me.m_Image.Gamma = Value


                If Me.m_JustPrefiltered = False Then

                    Me.m_Prefiltered = False
                    Me.Get_Prefilter_HDRDiffuseMap()

                End If

            End Set
        End Property

        ''' <summary>
        ''' Ritorna il Nome del file utilizzato.
        ''' </summary>
        <System.ComponentModel.Editor(GetType(AttributeEditors.FileNameEditorBMP), GetType(System.Drawing.Design.UITypeEditor))> _
        Public Property FileName() As String
            Get
                If Me.m_Image Is Nothing Then Return ""
                Return Me.m_Image.FileName
            End Get
            Set(ByVal Value As String)


                ' The extension test ignores case, so "a.hdr" and "a.HDR" both select the HDR
                ' reader. Any other extension selects Bitmap, and an existing image of the wrong
                ' type is disposed and replaced.
                If System.IO.Path.GetExtension(Value).ToUpper = ".HDR" Then

                    If Me.m_Image Is Nothing OrElse TypeOf (Me.m_Image) Is N3DDrawing.HDR = False Then

                        If Not Me.m_Image Is Nothing Then Me.m_Image.Dispose()
                        Me.m_Image = New N3DDrawing.HDR

                    End If

                Else

                    If Me.m_Image Is Nothing OrElse TypeOf (Me.m_Image) Is N3DDrawing.Bitmap = False Then

                        If Not Me.m_Image Is Nothing Then Me.m_Image.Dispose()
                        Me.m_Image = New N3DDrawing.Bitmap

                    End If

                End If

                ' The cached settings are copied to the image every time, including when an
                ' existing image of the right type is reused.
                Me.m_Image.Bifilter = True
                Me.m_Image.Exposure = Me.m_Exposure
                Me.m_Image.Gamma = Me.m_Gamma

                ' Setting the same name again only reapplies the settings above, without reloading
                ' or triggering coefficient work.
                If Me.m_Image.FileName <> Value Then
                    Me.m_Image.FileName = Value

                    If Me.m_JustPrefiltered = False Then
                        Me.m_Prefiltered = False
                        Me.Get_Prefilter_HDRDiffuseMap()
                    End If

                End If

            End Set
        End Property

        ''' <summary>
        ''' Ritorna Size del Bitmap,solo in lettura.
        ''' </summary>
        Public ReadOnly Property Size() As System.Drawing.Size
            Get
                If Not Me.m_Image Is Nothing Then Return Me.m_Image.Size
                Return System.Drawing.Size.Empty
            End Get
        End Property

        ''' <summary>
        ''' Settaggio e Ritorno del valore di Prefilter
        ''' </summary>
        Friend Property Prefilter() As Prefilter_Type
            Get
                Return Me.m_Prefilter
            End Get
            Set(ByVal Value As Prefilter_Type)
                ' Ignores a value equal to the current one. Otherwise m_Prefiltered records
                ' whether the new coefficients are non-zero; for example, assigning
                ' Prefilter_Type.Zero leaves it False.
                If Value <> Me.m_Prefilter Then
                    Me.m_Prefiltered = (Value <> Prefilter_Type.Zero)

                    Me.m_Prefilter = Value

                End If
            End Set
        End Property


#Region "Prefilter"

        ''' <summary>
        ''' Requires m_Image to be non-null because it reads ExposurePrecalc and GammaPrecalc from
        ''' it. GetElaboration checks this before calling.
        ''' </summary>
        Private Function GetPrefilterValue(ByVal D As Point3D) As ColorF


            Dim k1 As Single
            Dim k2 As Single

            Dim Val As ColorF

            Dim xx As Single = D.X * D.X
            Dim yy As Single = D.Y * D.Y
            Dim zz As Single = D.Z * D.Z
            Dim xy As Single = D.X * D.Y
            Dim yz As Single = D.Y * D.Z
            Dim zx As Single = D.X * D.Z


            ' Each channel uses the same formula with that channel's coefficients. For D =
            ' (0,0,1): xx = yy = xy = yz = zx = 0 and zz = 1, so R = c3*L20.R + c4*L00.R -
            ' c5*L20.R + 2*c2*L10.R.
            Val = New ColorF(cstPref_c1 * m_Prefilter.L22.R * (xx - yy) + _
                              cstPref_c3 * Me.m_Prefilter.L20.R * zz + _
                              cstPref_c4 * Me.m_Prefilter.L00.R - _
                              cstPref_c5 * Me.m_Prefilter.L20.R + _
                              2 * cstPref_c1 * (m_Prefilter.L2_2.R * xy + _
                                                m_Prefilter.L21.R * zx + _
                                                m_Prefilter.L2_1.R * yz) + _
                              2 * cstPref_c2 * (m_Prefilter.L11.R * D.X + _
                                                m_Prefilter.L1_1.R * D.Y + _
                                                m_Prefilter.L10.R * D.Z), _
                            cstPref_c1 * m_Prefilter.L22.G * (xx - yy) + _
                              cstPref_c3 * Me.m_Prefilter.L20.G * zz + _
                              cstPref_c4 * Me.m_Prefilter.L00.G - _
                              cstPref_c5 * Me.m_Prefilter.L20.G + _
                              2 * cstPref_c1 * (m_Prefilter.L2_2.G * xy + _
                                                m_Prefilter.L21.G * zx + _
                                                m_Prefilter.L2_1.G * yz) + _
                              2 * cstPref_c2 * (m_Prefilter.L11.G * D.X + _
                                                m_Prefilter.L1_1.G * D.Y + _
                                                m_Prefilter.L10.G * D.Z), _
                            cstPref_c1 * m_Prefilter.L22.B * (xx - yy) + _
                              cstPref_c3 * Me.m_Prefilter.L20.B * zz + _
                              cstPref_c4 * Me.m_Prefilter.L00.B - _
                              cstPref_c5 * Me.m_Prefilter.L20.B + _
                              2 * cstPref_c1 * (m_Prefilter.L2_2.B * xy + _
                                                m_Prefilter.L21.B * zx + _
                                                m_Prefilter.L2_1.B * yz) + _
                              2 * cstPref_c2 * (m_Prefilter.L11.B * D.X + _
                                                m_Prefilter.L1_1.B * D.Y + _
                                                m_Prefilter.L10.B * D.Z))


            k1 = Me.m_Image.ExposurePrecalc

            k2 = Me.m_Image.GammaPrecalc

            ' The power is applied to the magnitude and the sign is put back afterwards, because
            ' Math.Pow of a negative base with a fractional exponent gives NaN. For example, with
            ' k1 = 1 and k2 = 2, -3 becomes -9 rather than 9.
            If Val.R < 0 Then
                Val.R = -Math.Pow(Math.Abs(Val.R * k1), k2)
            Else
                Val.R = Math.Pow(Val.R * k1, k2)
            End If

            If Val.G < 0 Then
                Val.G = -Math.Pow(Math.Abs(Val.G * k1), k2)
            Else
                Val.G = Math.Pow(Val.G * k1, k2)
            End If

            If Val.B < 0 Then
                Val.B = -Math.Pow(Math.Abs(Val.B * k1), k2)
            Else
                Val.B = Math.Pow(Val.B * k1, k2)
            End If

            ' Each channel is passed through QuickMax with 0 as the final step, after exposure and
            ' gamma.
            Val.R = QuickMax(Val.R, 0)
            Val.G = QuickMax(Val.G, 0)
            Val.B = QuickMax(Val.B, 0)


            Return Val

        End Function

        ''' <summary>
        ''' Holds one accumulator slot with three channels (R, G, B). arCol stays Nothing until
        ''' Initialize is called.
        ''' </summary>
        Private Structure ArrayColorPoint

            Public arCol() As Single

            Public Shared ReadOnly [Default] As BoundingBox

            Public Sub New(ByVal bGetDefault As Boolean)
                Me.New()
                If bGetDefault Then Me.Initialize()
            End Sub

            Public Sub Initialize()

                ' ReDim arCol(2) gives indices 0 to 2, which are the three colour channels.
                ReDim arCol(2)

            End Sub

            Public Function ToColor() As N3DColor.ColorF
                Dim Val As N3DColor.ColorF = New N3DColor.ColorF(Me.arCol(0), Me.arCol(1), Me.arCol(2))
                Return Val
            End Function

        End Structure

        ''' <summary>
        ''' Adds one sample to all nine accumulators, for each of the three channels. Each
        ''' accumulator receives the sample colour times a basis term of the direction XYZ times the
        ''' weight domega. Every m_arPrefilter element must have had Initialize called, and sColor
        ''' needs at least three entries.
        ''' </summary>
        Private Sub Update_Prefilter_DiffuseMap_Coeffs(ByRef sColor() As Single, ByVal domega As Single, ByVal XYZ As Point3D)

            Dim csh As Single

            For M As Integer = 0 To 2

                csh = 0.282095 'csh = K_00_Coeff
                ' Example: sColor(0) = 2, domega = 0.1 and XYZ = (0,0,1). Slot 0 gains
                ' 2*0.282095*0.1 = 0.056419, slot 2 gains 2*0.488603*0.1 = 0.0977206, and the X
                ' and Y terms add nothing.
                m_arPrefilter(0).arCol(M) = m_arPrefilter(0).arCol(M) + sColor(M) * csh * domega
                csh = 0.488603 ' csh = K_11_CoeffN
                m_arPrefilter(1).arCol(M) = m_arPrefilter(1).arCol(M) + sColor(M) * (csh * XYZ.Y) * domega
                m_arPrefilter(2).arCol(M) = m_arPrefilter(2).arCol(M) + sColor(M) * (csh * XYZ.Z) * domega
                m_arPrefilter(3).arCol(M) = m_arPrefilter(3).arCol(M) + sColor(M) * (csh * XYZ.X) * domega
                csh = 1.092548  'csh = K_21_CoeffN
                m_arPrefilter(4).arCol(M) = m_arPrefilter(4).arCol(M) + sColor(M) * (csh * XYZ.X * XYZ.Y) * domega
                m_arPrefilter(5).arCol(M) = m_arPrefilter(5).arCol(M) + sColor(M) * (csh * XYZ.Y * XYZ.Z) * domega
                m_arPrefilter(7).arCol(M) = m_arPrefilter(7).arCol(M) + sColor(M) * (csh * XYZ.X * XYZ.Z) * domega
                csh = 0.315392     'K20_Coeff
                ' This term is nonzero even for directions with Z = 0. In the example above, 3*1*1
                ' - 1 = 2, so slot 6 gains 2*0.315392*2*0.1 = 0.1261568.
                m_arPrefilter(6).arCol(M) = m_arPrefilter(6).arCol(M) + sColor(M) * (csh * (3 * XYZ.Z * XYZ.Z - 1)) * domega
                csh = 0.546274
                m_arPrefilter(8).arCol(M) = m_arPrefilter(8).arCol(M) + sColor(M) * (csh * (XYZ.X * XYZ.X - XYZ.Y * XYZ.Y)) * domega

            Next

        End Sub

        Private Const cstPref_c1 As Single = 0.429043F
        Private Const cstPref_c2 As Single = 0.511664F
        Private Const cstPref_c3 As Single = 0.743125F
        Private Const cstPref_c4 As Single = 0.886227F
        Private Const cstPref_c5 As Single = 0.247708F
        Private Const cstPrefilterCoeff As Single = 0.2F

        ''' <summary>
        ''' Nine slots, indices 0 to 8. The slot order is: constant, Y, Z, X, XY, YZ, 3Z²-1, XZ,
        ''' X²-Y². This matches how GetPrefilterValue uses L00, L1_1, L10, L11, L2_2, L2_1, L20, L21
        ''' and L22.
        ''' </summary>
        Private m_arPrefilter(8) As ArrayColorPoint

#End Region

#End Region

#Region "Function"

        'Elaborazione del Nodo
        Public Overrides Sub GetElaboration()


            Dim Dir As Point3D = Me.In_Point.GetValue
            Dim s As String

            ' Without an image there are no exposure or gamma factors to read, so the output falls
            ' back to zero.
            If Me.m_Image Is Nothing Then
                Me.Out_Color.SetValue(ColorF.Zero)
                Exit Sub
            End If

            s = ""
            s = Me.m_Image.FileName

            If s = "" Then
                Me.Out_Color.SetValue(ColorF.Zero)
                Exit Sub
            End If

            ' The direction is used as it arrives, without normalising. A longer vector therefore
            ' scales the linear and quadratic terms.
            Dim iClr As ColorF = Me.GetPrefilterValue(Dir)
            Me.Out_Color.SetValue(iClr)

        End Sub

        Public Overrides Sub SetSchemas(ByVal Schemas As System.Collections.Generic.List(Of N3DXML.N3DSchemaType))

            ' Registers this node's schema together with the element, base node and connection
            ' schemas it depends on.
            Dim s As New N3DXML.N3DSchemaType("N3Dv1.N3DNode.ProbeToIrradiance", "Schemas/N3Dv1.N3DNode.ProbeToIrradiance.v1.0.xsd", Nothing, 1.0F, "")
            s.InnerSchemas = New System.Collections.Generic.List(Of N3DXML.N3DSchemaType)

            s.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DElement", "Schemas/N3Dv1.N3DElement.xsd", Nothing, 1.0F, ""))
            s.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.BaseNode", "Schemas/N3Dv1.N3DNode.BaseNode.v1.0.xsd", Nothing, 1.0F, ""))
            s.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.Connections", "Schemas/N3Dv1.N3DNode.Connections.v1.0.xsd", Nothing, 1.0F, ""))

            Schemas.Add(s)

        End Sub

#Region "XML"


        Friend Overrides Sub WriteAttributes(ByRef Attributes As N3DXML.N3DXMLAttributes)

            MyBase.WriteAttributes(Attributes)

            'salvo gli attributi

            Attributes.Add(New N3DXML.N3DXMLAttribute("prefilter", Me.m_Prefilter.ToString(g_EngCultureInfo)))
            ' The file name is stored relative to the directory of N3DXML.FilePath, and
            ' ReadAttributes resolves it against the same directory.
            Attributes.Add(New N3DXML.N3DXMLAttribute("filename", Get_RelativePath(Me.FileName, System.IO.Path.GetDirectoryName(N3DXML.FilePath))))
            Attributes.Add(New N3DXML.N3DXMLAttribute("exposure", Me.Exposure.ToString(g_EngCultureInfo)))
            Attributes.Add(New N3DXML.N3DXMLAttribute("gamma", Me.Gamma.ToString(g_EngCultureInfo)))

        End Sub

        Friend Overrides Sub ReadAttributes(ByRef Attributes As N3DXML.N3DXMLAttributes)

            ' Order matters. The saved coefficients are restored first, then the flag is set, so
            ' that the FileName, Exposure and Gamma setters below keep them. If the saved
            ' coefficients are Zero, the flag stays False and those setters trigger
            ' Get_Prefilter_HDRDiffuseMap as usual.
            Me.Prefilter = Me.m_Prefilter.Parse(Attributes.Read("prefilter", True), g_EngCultureInfo)
            Me.m_JustPrefiltered = (Me.m_Prefilter <> Prefilter_Type.Zero)

            Me.FileName = Get_AbsolutePath(Attributes.Read("filename", True), System.IO.Path.GetDirectoryName(N3DXML.FilePath))


            Dim sData As String

            ' Exposure and gamma are optional. When either is absent, the value left by Initialize
            ' or set earlier stays.
            sData = Attributes.Read("exposure", False)

            If Not sData Is Nothing Then
                Me.Exposure = Single.Parse(sData, g_EngCultureInfo)
            End If

            sData = Attributes.Read("gamma", False)

            If Not sData Is Nothing Then
                Me.Gamma = Single.Parse(sData, g_EngCultureInfo)
            End If

            ' Cleared before the base attributes are read, so any later property change triggers
            ' coefficient work again.
            Me.m_JustPrefiltered = False

            MyBase.ReadAttributes(Attributes)

        End Sub


#End Region

#End Region


        Public Partial Structure Prefilter_Type
            Implements IFormattable
            Implements IParseable(Of Prefilter_Type)

            ''' <summary>
            ''' Nine colour coefficients in the order listed. ToString writes them in this order,
            ''' separated by spaces.
            ''' </summary>
            Public L00 As ColorF

            Public L1_1 As ColorF
            Public L10 As ColorF
            Public L11 As ColorF

            Public L2_2 As ColorF
            Public L2_1 As ColorF
            Public L20 As ColorF
            Public L21 As ColorF
            Public L22 As ColorF

            ''' <summary>
            ''' Never assigned, so all nine colours keep their default values. The node compares
            ''' against it to mean "no coefficients".
            ''' </summary>
            Public Shared Zero As Prefilter_Type

            Public Sub New(ByVal v_L00 As ColorF, _
                           ByVal v_L1_1 As ColorF, ByVal v_L10 As ColorF, ByVal v_L11 As ColorF, _
                           ByVal v_L2_2 As ColorF, ByVal v_L2_1 As ColorF, ByVal v_L20 As ColorF, ByVal v_L21 As ColorF, ByVal v_L22 As ColorF)

                Me.New()

                Me.L00 = v_L00

                Me.L1_1 = v_L1_1
                Me.L10 = v_L10
                Me.L11 = v_L11

                Me.L2_2 = v_L2_2
                Me.L2_1 = v_L2_1
                Me.L20 = v_L20
                Me.L21 = v_L21
                Me.L22 = v_L22

            End Sub


#Region "IFormattable and IParseable"

            ''' <summary>
            ''' Ignores format and uses only formatProvider. The other ToString overloads end here
            ''' with g_EngCultureInfo or the provider passed in.
            ''' </summary>
            Public Overloads Function ToString(ByVal format As String, ByVal formatProvider As System.IFormatProvider) As String Implements System.IFormattable.ToString
                Return Me.L00.ToString(formatProvider) & " " & _
                         Me.L1_1.ToString(formatProvider) & " " & Me.L10.ToString(formatProvider) & " " & Me.L11.ToString(formatProvider) & " " & _
                         Me.L2_2.ToString(formatProvider) & " " & Me.L2_1.ToString(formatProvider) & " " & Me.L20.ToString(formatProvider) & " " & Me.L21.ToString(formatProvider) & " " & Me.L22.ToString(formatProvider)
            End Function

            Public Overloads Function ToString(ByVal format As String) As String
                Return Me.ToString("", g_EngCultureInfo)
            End Function

            Public Overloads Overrides Function ToString() As String
                Return Me.ToString("")
            End Function

            Public Overloads Function ToString(ByVal formatprovider As System.IFormatProvider) As String
                Return Me.ToString("", formatprovider)
            End Function

            Public Function Parse(ByVal Value As String) As ProbeToIrradiance.Prefilter_Type
                Return Me.Parse(Value, g_EngCultureInfo)
            End Function

            ''' <summary>
            ''' Equal only when all nine colours compare equal. The &lt;&gt; operator below returns
            ''' True as soon as any one differs.
            ''' </summary>
            Public Shared Operator =(ByVal A As ProbeToIrradiance.Prefilter_Type, ByVal B As ProbeToIrradiance.Prefilter_Type) As Boolean
                If A.L00 <> B.L00 Then Return False

                If A.L1_1 <> B.L1_1 Then Return False
                If A.L10 <> B.L10 Then Return False
                If A.L11 <> B.L11 Then Return False

                If A.L2_1 <> B.L2_1 Then Return False
                If A.L2_2 <> B.L2_2 Then Return False
                If A.L20 <> B.L20 Then Return False
                If A.L21 <> B.L21 Then Return False
                If A.L22 <> B.L22 Then Return False

                Return True
            End Operator

            Public Shared Operator <>(ByVal A As ProbeToIrradiance.Prefilter_Type, ByVal B As ProbeToIrradiance.Prefilter_Type) As Boolean

                If A.L00 <> B.L00 Then Return True
                If A.L1_1 <> B.L1_1 Then Return True
                If A.L10 <> B.L10 Then Return True
                If A.L11 <> B.L11 Then Return True
                If A.L2_1 <> B.L2_1 Then Return True
                If A.L2_2 <> B.L2_2 Then Return True
                If A.L20 <> B.L20 Then Return True
                If A.L21 <> B.L21 Then Return True
                If A.L22 <> B.L22 Then Return True

                Return False

            End Operator


#End Region


        End Structure

    End Class

End Namespace
