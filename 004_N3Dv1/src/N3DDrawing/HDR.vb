' Holds a high-dynamic-range picture as four bytes per pixel, three mantissas and a shared
' exponent in slot 3, and converts it to colors through a 256-by-256 lookup table. The table
' depends on Exposure and Gamma and is rebuilt by Precalcule whenever the base class reports an
' attribute change. ScanLine_Reader decodes one run-length-encoded line into the pixel array, one
' component at a time. SetValue, CreateBuffer and ResetBuffer do nothing, so the image is
' read-only.
Namespace N3DDrawing
Partial Public Class HDR : Inherits ImageBase

#Region " Events "

    Public Delegate Sub OnHeaderLoadedEventHandler(ByVal v_Size As Size)

    Public Event OnHeaderLoaded As OnHeaderLoadedEventHandler

#End Region

#Region " Constants "

    Private Const m_cstMaxHeaderLenght As Int32 = 10000

#End Region

#Region " Declarations "

    Private m_arTest() As String

    Private m_Flip As Flip3D

    ''' <summary>
    ''' Indexed (x, y, component): components 0..2 are mantissas, 3 the exponent.
    ''' </summary>
    Private m_arHDR(,,) As Byte

    Private g_bEnd As Boolean

    Private m_HDRLoading As Boolean
    Private m_HDRReLoading As Boolean

    ''' <summary>
    ''' Indexed (exponent, mantissa), giving the final channel value with exposure and gamma
    ''' applied.
    ''' </summary>
    Private arPrecalcHDRSingle(,) As Single

    Dim arTest As Object

#End Region

#Region " Constructors "

    Public Sub New()
        modNow3D.Initialize()
        Initialize()
    End Sub

    Private Sub Initialize()

        Try

            modFile.g_WFFileType = modFile.impFileType.OnlyReturn

            Me.m_arTest = New String() {"+Y", "-Y", "+X", "-X"}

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
                .m_arHDR = Nothing
                .arPrecalcHDRSingle = Nothing


            End If

            MyBase.Dispose(disposing)
            .m_Disposed = True

        End With

    End Sub

    Public Overrides Sub LoadPicture(ByVal strFileName As String)

        Try
            ' An empty name clears both names and leaves a 1x1 array of zero bytes, whose Length
            ' of 4 still lets GetValue take its lookup path.
            If strFileName = "" Then
                Me.m_strFileLoaded = ""
                Me.m_strFileName = ""
                ReDim Me.m_arHDR(0, 0, 3) '3 : position of the exponent
                Exit Sub
            End If

            Me.Init()
            Me.LoadPicturePriv(strFileName)

        Catch ex As Exception
            Throw New N3DException.Exception(ex)

        End Try

    End Sub

    Public Overrides Function GetValue(ByVal TX As Integer, ByVal TY As Integer) As N3DColor.ColorF

        Dim B0, B1, B2, B3 As Integer

        Try

            If Me.m_arHDR.Length > 0 Then

                ' The flipped branches reverse the order of 0..Width-1 and 0..Height-1.
                If Me.m_Flip.X Then TX = m_PicSize.Width - 1 - TX
                If Me.m_Flip.Y Then TY = m_PicSize.Height - 1 - TY

                B0 = Me.m_arHDR(TX, TY, 0)
                B1 = Me.m_arHDR(TX, TY, 1)
                B2 = Me.m_arHDR(TX, TY, 2)
                B3 = Me.m_arHDR(TX, TY, 3)
                ' Each channel is one table lookup with exponent B3 as row and the channel byte as
                ' column; Precalcule must have built the table.
                Dim nColor As New N3DColor.ColorF(Me.arPrecalcHDRSingle(B3, B0), _
                                                  Me.arPrecalcHDRSingle(B3, B1), _
                                                  Me.arPrecalcHDRSingle(B3, B2))

                Return nColor

            End If

            Return N3DColor.ColorF.Null

        Catch ex As Exception


            Throw New N3DException.Exception(ex)

        End Try

    End Function

    Public Overrides Sub SetValue(ByVal TX As Integer, ByVal TY As Integer, ByVal v_Color As N3DColor.ColorF)
    End Sub

    ''' <summary>
    ''' Does nothing
    ''' </summary>
    Public Overrides Sub CreateBuffer(ByVal v_PicSize As Size)
    End Sub

    Public Overrides Sub ResetBuffer(ByVal v_PicSize As System.Drawing.Size, ByVal v_BackColor As N3DColor.ColorF)
    End Sub

#End Region

#Region " NOT OVERRIDED "

    Protected Overrides Sub AttributesChanged()

        ' Any change to Bifilter, Exposure or Gamma rebuilds all 65,536 entries.
        Me.Precalcule()

    End Sub

    Public Sub Init()

        Me.m_HDRLoading = False
        Me.m_HDRReLoading = False
        Me.g_bEnd = True

    End Sub

    Private Sub Precalcule()

        With Me

            ReDim Me.arPrecalcHDRSingle(255, 255)

            Dim i As Integer ' Exponent
            Dim j As Integer
            Dim x As Single

            For i = 0 To 255

                For j = 0 To 255

                    x = modNow3D.g_HDRExp(i)
                    x = x * Me.ExposurePrecalc
                    ' Adding 0.5 takes the middle of the mantissa step. Example: Exposure 0 and
                    ' Gamma 1 make both factors 1, so entry (i, j) is (j + 0.5) * g_HDRExp(i) /
                    ' 255.
                    x = ((j + 0.5) * x)
                    x = x ^ Me.GammaPrecalc
                    Me.arPrecalcHDRSingle(i, j) = (x) / 255

                Next

            Next

        End With

    End Sub

    ''' <summary>
    ''' Decodes line Y: a marker byte of 2, three skipped bytes, then per component blocks until
    ''' Width values are filled. Returns False on a bad marker or any exception.
    ''' </summary>
    Private Function ScanLine_Reader(ByRef v_File As N3DFile.N3DFileBinaryReader, ByVal Y As Integer) As Boolean

        Try

            Const iBufLen As Integer = 128

            Dim dwCount As Integer

            Dim x As Integer

            Dim ucBlock As Byte
            Dim ucChar0 As Byte

            Dim vTempBufLen As Integer
            Dim vBuf() As Byte

            If v_File.getBinaryChar() <> 2 Then Return False

            v_File.getBinaryReadNext(N3DFile.ValueType.[Char])
            v_File.getBinaryReadNext(N3DFile.ValueType.[Char])
            v_File.getBinaryReadNext(N3DFile.ValueType.[Char])

            dwCount = 0

            For dwVecIndex As Integer = 0 To 3

                x = -1

                While x < m_PicSize.Width - 1

                    ucBlock = v_File.getBinaryChar
                    ' A count above 128 is a run of count-128 copies of the next byte; otherwise
                    ' that many literal bytes follow. A count of 0 reads nothing and leaves x
                    ' unchanged.
                    If ucBlock > 128 Then
                        ' RLE secuence
                        ucBlock -= 128
                        ucChar0 = v_File.getBinaryChar

                        Dim TempTotal As Integer = ucBlock
                        ' Runs are cut at the line end. Example: width 10, x 7, block 133 gives a
                        ' run of 5, but only columns 8 and 9 are written.
                        If x + 1 + ucBlock > m_PicSize.Width Then TempTotal = m_PicSize.Width - (x + 1)

                        For i As Integer = 1 To TempTotal
                            m_arHDR(x + 1, Y, dwVecIndex) = ucChar0
                            x += 1
                        Next

                    Else
                        ' No RLE

                        vTempBufLen = ucBlock
                        If x + 1 + ucBlock > m_PicSize.Width Then vTempBufLen = m_PicSize.Width - (x + 1)

                        vBuf = v_File.ReadBytes(vTempBufLen)

                        For i As Integer = 1 To vTempBufLen

                            m_arHDR(x + 1, Y, dwVecIndex) = vBuf(i - 1)
                            x += 1

                        Next

                    End If

                    dwCount += 1
                    If dwCount = 50 Then
                        dwCount = 0
                        ' When g_bEnd or m_HDRReLoading is set, every 50 blocks the message loop
                        ' is pumped and True is returned with the line only partly decoded.
                        If g_bEnd Or Me.m_HDRReLoading Then
                            System.Windows.Forms.Application.DoEvents()
                            Return True
                        End If
                    End If

                End While
            Next

            Return True

        Catch

            Return False

        End Try

    End Function

#End Region

#End Region

End Class
End Namespace
