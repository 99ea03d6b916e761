' Keeps a software frame for a 3D scene: byte, depth and accumulation buffers sized to the screen,
' a bitmap that receives the finished frame, and mouse hit-testing that turns clicks and hovers
' into instance selection and events. SetScreen must run first to size the buffers. RenderScanLine
' then transforms the instances, fills Buffer and ZBuffer through RenderViewportScanLine (one
' pass, or four shifted A-buffer passes summed by Accumulate) and copies Buffer into Image with
' Get_ImageBuffer. RenderWireframe draws outlines with GDI+ straight onto Image. The camera and
' this viewport refer to each other, and every projection refresh uses the current ScreenSize.
Imports System.Drawing
Imports System.Windows.Forms

Partial Public NotInheritable Class ViewPort
    Inherits N3DDispose

    Dim m_ScreenBuffer As N3DDrawing.ImageBase
    ''' <summary>
    ''' Setting a camera also points the camera back at this viewport and rebuilds its projection
    ''' for the current ScreenSize. Setting Nothing only clears the field.
    ''' </summary>
    Property Camera() As N3DInstance.BaseCamera
        Get
            Return m_Camera
        End Get
        Set(ByVal Value As N3DInstance.BaseCamera)
            m_Camera = Value
            If Not m_Camera Is Nothing Then
                m_Camera.ViewPort = Me
                m_Camera.RefreshProjectionMatrix(ScreenSize)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Width and Height read the screen size set by SetScreen. During an anti-aliased render they
    ''' report the doubled size until GenerateAntialiasing halves it again.
    ''' </summary>
    Public ReadOnly Property Width() As Integer
        Get
            Return m_ScreenSize.X
        End Get
    End Property
    Public ReadOnly Property Height() As Integer
        Get
            Return m_ScreenSize.Y
        End Get
    End Property

    ''' <summary>
    ''' The bitmap that Get_ImageBuffer copies the frame into and RenderWireframe draws on. The
    ''' setter does not dispose the previous image.
    ''' </summary>
    Property Image() As Image
        Get
            Return m_Image
        End Get
        Set(ByVal Value As Image)
            m_Image = Value
        End Set
    End Property
    ReadOnly Property ScreenSize() As Point2D
        Get
            Return m_ScreenSize
        End Get
    End Property
    ''' <summary>
    ''' A sub-pixel shift of the projected picture. RenderScanLine sets it to each A-buffer offset
    ''' in turn and puts it back to (0, 0) afterwards.
    ''' </summary>
    Property OffSet2D() As PointF2D
        Get
            Return m_sOffSet2D
        End Get
        Set(ByVal Value As PointF2D)
            m_sOffSet2D = Value
        End Set
    End Property
    ''' <summary>
    ''' When True, RenderViewportScanLine walks AllInstances, cameras and lights included. When
    ''' False it walks only Objects. Initialize sets it to True.
    ''' </summary>
    Property GetBuffer() As Boolean
        Get
            Return m_bGetBuffer
        End Get
        Set(ByVal Value As Boolean)
            m_bGetBuffer = Value
        End Set
    End Property
    ''' <summary>
    ''' The grey level that SetScreen puts into ABuffer_Line. A change shows in the A-buffer only
    ''' after the next SetScreen.
    ''' </summary>
    Property BackGround() As Byte
        Get
            Return m_byteBackGround
        End Get
        Set(ByVal Value As Byte)
            m_byteBackGround = Value
        End Set
    End Property

    ''' <summary>
    ''' Assigning a control hooks the WithEvents mouse handlers below to it. Assigning Nothing
    ''' unhooks them.
    ''' </summary>
    <System.ComponentModel.Browsable(False)> Property EventControl() As Control
        Get
            Return m_EventControl
        End Get
        Set(ByVal Value As Control)
            m_EventControl = Value
        End Set
    End Property

    ''' <summary>
    ''' AntiAliasing renders at twice the size and scales the frame down, and it is ignored when an
    ''' external engine is used. ABufferAA adds four offset passes instead.
    ''' </summary>
    Property AntiAliasing() As Boolean
        Get
            Return m_AntiAliasing
        End Get
        Set(ByVal Value As Boolean)
            m_AntiAliasing = Value
        End Set
    End Property

    Property ABufferAA() As Boolean
        Get
            Return m_ABufferAA
        End Get
        Set(ByVal Value As Boolean)
            m_ABufferAA = Value
        End Set
    End Property

    Friend ReadOnly Property ClipArea() As ClipArea
        Get
            Return m_ClipArea
        End Get
    End Property

    Friend ReadOnly Property UseExternalEngine() As Boolean
        Get
            Return m_bUseExternalEngine
        End Get
    End Property

    ''' <summary>
    ''' The share of the background that each A-buffer pass carries. Initialize sets it to 1 /
    ''' cstABufferPasses.
    ''' </summary>
    Friend Property WeightABuffer() As Single
        Get
            Return m_sWeightABuffer
        End Get
        Set(ByVal Value As Single)
            m_sWeightABuffer = Value
        End Set
    End Property

    ''' <summary>
    ''' These four flags hold the arguments of the latest RenderScanLine, or the defaults from
    ''' Initialize.
    ''' </summary>
    Friend ReadOnly Property ScanLineType() As RenderScanLineType
        Get
            Return m_ScanLineType
        End Get
    End Property
    Friend ReadOnly Property SimpleMaterial() As Boolean
        Get
            Return m_bSimpleMaterial
        End Get
    End Property
    Friend ReadOnly Property FastShade() As Boolean
        Get
            Return m_bFastShade
        End Get
    End Property
    Friend ReadOnly Property FlatColor() As Boolean
        Get
            Return m_bFlatColor
        End Get
    End Property

    ''' <summary>
    ''' Set by SetScreen to cover the whole screen. It bounds the pixels Get_ZBuffer writes and is
    ''' the clip region for RenderWireframe.
    ''' </summary>
    Dim m_ClipArea As ClipArea

    ''' <summary>
    ''' Screen size in pixels: X is the width and Y is the height.
    ''' </summary>
    Dim m_ScreenSize As Point2D

    Private WithEvents m_Camera As N3DInstance.BaseCamera

    Dim m_Image As Image
    Dim m_sOffSet2D As PointF2D

    Dim m_bGetBuffer As Boolean

    Dim m_byteBackGround As Byte

    Dim m_sWeightABuffer As Single

    Dim m_bUseExternalEngine As Boolean
    Dim m_bUseExternalEngineZBuffer As Boolean

    Dim m_AntiAliasing As Boolean
    Dim m_ABufferAA As Boolean

    'Strutture che saranno necessarie in fase di render
    Dim m_ScanLineType As RenderScanLineType
    'Flat, Gouraud, Phong
    Dim m_bSimpleMaterial As Boolean 'Se tutti hanno Phong semplificato devo
    'renderizzare con il rendering simple

    'velocizzare il tutto...
    Dim m_bFastShade As Boolean 'Se nessuno ha le luci allora utilizzo il Flat
    Dim m_bFlatColor As Boolean

    ''' <summary>
    ''' Bytes per row of Buffer: three per pixel, rounded up to a multiple of four so that Buffer
    ''' can be copied into a 24-bit bitmap row by row.
    ''' </summary>
    Public XBuffer As Integer
    ''' <summary>
    ''' The frame as 24-bit pixels, XBuffer bytes per row and ScreenSize.Y rows. Init_Buffer fills
    ''' it with 255 before each pass.
    ''' </summary>
    Public Buffer() As Byte

    ''' <summary>
    ''' One depth per pixel, at index y * ScreenSize.X + x. Init_Buffer resets it.
    ''' ZBufferTransparent starts each pass as a copy of it.
    ''' </summary>
    Public ZBuffer() As Single
    Public ZBufferTransparent() As Single

    Public m_ImageAppo As Image

    ''' <summary>
    ''' A 16-bit level for each byte of Buffer, so it has the same length. It is filled by
    ''' Init_ABuffer and summed by Accumulate.
    ''' </summary>
    Public ABuffer() As UShort
    Public AZBuffer() As Single
    Dim ABuffer_Line() As UShort

    ''' <summary>
    ''' Shaded triangles kept for an external engine. RenderScanLine empties it before an external
    ''' render, and ReDimDXBuffer resizes it.
    ''' </summary>
    Public Gouraud2DTrianglesBuffer() As Gouraud2DTriangle

    ''' <summary>
    ''' Depth range used to normalise the triangle depths for an external engine. RenderScanLine
    ''' resets it to the extreme Single values before an external render.
    ''' </summary>
    Friend MinZ As Single
    Friend MaxZ As Single

    ''' <summary>
    ''' Upper bound on each side of a screen taken from a Graphics in SetScreen. Explicit sizes
    ''' passed to SetScreen are not clamped.
    ''' </summary>
    Dim cstMaxScreenSize As Integer = 20000 'questa costante determina la massima in due direzione per creare schermi (20.000 mi sembra veramente un limite altissimo...)


    Public Event onRender()         'Quando ha finito di Renderizzare
    Public Event onScreenSet()      'Quando viene RINFRESCATO l'immagine (Quando init Screen)

    Public Event RefreshViewport()

    Public Event InstanceSelected(ByVal instance As N3DInstance.BaseInstance, ByVal e As MouseEventArgs)
    Public Event InstanceUnSelected(ByVal objInstance As N3DInstance.BaseInstance, ByVal e As MouseEventArgs)
    Public Event InstanceMouseEnter(ByVal objInstance As N3DInstance.BaseInstance, ByVal e As MouseEventArgs)
    Public Event InstanceMouseMove(ByVal objInstance As N3DInstance.BaseInstance, ByVal e As MouseEventArgs)
    Public Event InstanceMouseLeave(ByVal objInstance As N3DInstance.BaseInstance, ByVal e As MouseEventArgs)
    Public Event InstanceMouseClick(ByVal objInstance As N3DInstance.BaseInstance, ByVal e As MouseEventArgs)
    Public Event InstanceMouseDoubleClick(ByVal objInstance As N3DInstance.BaseInstance, ByVal e As MouseEventArgs)

    ''' <summary>
    ''' Get_ZBuffer treats depths at or below this value as empty pixels, both when finding the
    ''' range and when drawing.
    ''' </summary>
    Public Const MinZBuffer As Single = -1.6947395E+38F

    ''' <summary>
    ''' Mouse arguments that also carry the viewport, so that an instance handling its own mouse
    ''' event can reach the viewport that raised it.
    ''' </summary>
    Public Class ViewportEventArgs
        Inherits MouseEventArgs

        Private m_ViewPort As ViewPort
        Public Sub New(ByVal v_ViewPort As ViewPort, ByVal e As MouseEventArgs)
            ' Button, clicks, position and wheel delta are copied from the original event.
            MyBase.New(e.Button, e.Clicks, e.X, e.Y, e.Delta)
            m_ViewPort = v_ViewPort
        End Sub
        ReadOnly Property Viewport() As ViewPort
            Get
                Return m_ViewPort
            End Get
        End Property
    End Class

    ''' <summary>
    ''' NormalTracing and Default_ shade at the vertices, as Gouraud does; LightMapOnly shades every
    ''' pixel, as Phong does.
    ''' </summary>
    Public Enum RenderScanLineType
        ''' <summary>
        ''' Only two distinct values exist. NormalTracing and Default_ equal Gouraud (1), and
        ''' LightMapOnly equals Phong (2), so a Select Case on Gouraud and Phong covers all five
        ''' names.
        ''' </summary>
        Gouraud = 1
        Phong
        NormalTracing = Gouraud
        LightMapOnly = Phong
        Default_ = Gouraud
    End Enum

    ''' <summary>
    ''' The camera is stored directly rather than through the Camera property, so no projection is
    ''' built here. SetScreen builds it once a screen size is known.
    ''' </summary>
    Public Sub New(ByVal v_Camera As N3DInstance.BaseCamera)
        m_Camera = v_Camera
        If Not m_Camera Is Nothing Then m_Camera.ViewPort = Me
        ' Module setup runs before this viewport sets its own defaults.
        modNow3D.Initialize()

        Initialize()
    End Sub

    ''' <summary>
    ''' Render flags off, a white background at full A-buffer weight and an empty triangle buffer
    ''' for the external engine. SetScreen creates the screen buffers.
    ''' </summary>
    Private Sub Initialize()
        m_ScanLineType = RenderScanLineType.Gouraud
        m_bUseExternalEngine = False
        m_bUseExternalEngineZBuffer = False
        m_bSimpleMaterial = False
        m_bFastShade = False
        m_bFlatColor = False
        m_AntiAliasing = False
        m_ABufferAA = False
        m_bGetBuffer = True
        m_byteBackGround = 255
        ' With cstABufferPasses = 4 the weight is 0.25, so four passes that each hold the
        ' background add up to about one full background.
        m_sWeightABuffer = 1.0F / cstABufferPasses
        m_sOffSet2D = New PointF2D(0.0F, 0.0F)
        Gouraud2DTrianglesBuffer = New Gouraud2DTriangle() {}
    End Sub

    ''' <summary>
    ''' Restores the defaults from Initialize. It keeps the buffers, screen size and camera, and
    ''' wraps any failure in an N3DException.
    ''' </summary>
    Public Sub Clear()
        Try
            Initialize()
        Catch ex As Exception
            Throw New N3DException.Exception(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Images are disposed only when called with disposing True. Every reference is dropped in both
    ''' cases, and the flag is set even on repeated calls.
    ''' </summary>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If Not m_Disposed Then
            If disposing Then
                ' Dispose of managed resources here
                If Not m_ScreenBuffer Is Nothing Then m_ScreenBuffer.Dispose()
                If Not Buffer Is Nothing Then Buffer = Nothing
                If Not ZBuffer Is Nothing Then ZBuffer = Nothing
                If Not ZBufferTransparent Is Nothing Then ZBufferTransparent = Nothing
                If Not m_ImageAppo Is Nothing Then m_ImageAppo.Dispose()
                If Not m_Image Is Nothing Then m_Image.Dispose()
                If Not ABuffer Is Nothing Then ABuffer = Nothing
                If Not ABuffer_Line Is Nothing Then ABuffer_Line = Nothing
                If Not Gouraud2DTrianglesBuffer Is Nothing Then Gouraud2DTrianglesBuffer = Nothing
            End If
            ' Clearing the references outside the disposing branch leaves the object without
            ' buffers even when it is finalised.
            m_ScreenBuffer = Nothing
            Buffer = Nothing
            ZBuffer = Nothing
            ZBufferTransparent = Nothing
            m_ImageAppo = Nothing
            m_Image = Nothing
            ABuffer = Nothing
            ABuffer_Line = Nothing
            Gouraud2DTrianglesBuffer = Nothing
        End If
        m_Disposed = True
    End Sub
    Private WithEvents m_EventControl As Windows.Forms.Control
    ''' <summary>
    ''' Each button handler first runs CheckInstanceSelection, which selects or deselects as a side
    ''' effect. One click therefore runs it for MouseDown, MouseClick and MouseUp, and can raise
    ''' InstanceSelected once for each.
    ''' </summary>
    Private Sub m_EventControl_MouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles m_EventControl.MouseClick
        Dim objInstance As N3DInstance.BaseInstance = CheckInstanceSelection(sender, e)
        If Not objInstance Is Nothing Then
            objInstance.Fire_MouseClick(New ViewportEventArgs(Me, e))
            RaiseEvent InstanceMouseClick(objInstance, e)
        End If
    End Sub
    Private Sub m_EventControl_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles m_EventControl.MouseDoubleClick
        Dim objInstance As N3DInstance.BaseInstance = CheckInstanceSelection(sender, e)
        If Not objInstance Is Nothing Then
            objInstance.Fire_MouseDoubleClick(New ViewportEventArgs(Me, e))
            RaiseEvent InstanceMouseDoubleClick(objInstance, e)
        End If
    End Sub
    Private Sub m_EventControl_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles m_EventControl.MouseDown
        Dim objInstance As N3DInstance.BaseInstance = CheckInstanceSelection(sender, e)
        If Not objInstance Is Nothing Then
            objInstance.Fire_MouseDown(New ViewportEventArgs(Me, e))
        End If
    End Sub
    ''' <summary>
    ''' Hit-tests the mouse position through the camera. A hit marks the first instance found as
    ''' selected and raises selection events. A miss deselects the scene's current SelectedItem and
    ''' raises InstanceUnSelected. The hit instance, or Nothing, is returned so that callers forward
    ''' the event only on a hit.
    ''' </summary>
    Private Function CheckInstanceSelection(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) As N3DInstance.BaseInstance
        Dim arrInstance As ArrayList

        Dim TrovatoOggetto As N3DInstance.BaseInstance = Nothing
        ' The camera's Parent.Parent supplies AllInstances. Without the full chain there is
        ' nothing to test, and no events fire.
        If m_Camera Is Nothing Then Return Nothing
        If m_Camera.Parent Is Nothing Then Return Nothing
        If m_Camera.Parent.Parent Is Nothing Then Return Nothing
        arrInstance = m_Camera.HitTest(e.X, e.Y, ScreenSize)

        If arrInstance.Count > 0 Then
            ' Only the first entry that HitTest returns is used; further hits are ignored.
            TrovatoOggetto = DirectCast(arrInstance(0), InstanceHitted).Instance
            If Not TrovatoOggetto Is Nothing Then
                TrovatoOggetto.Selected = True
                TrovatoOggetto.Fire_onSelection(New ViewportEventArgs(Me, e))
                RaiseEvent InstanceSelected(TrovatoOggetto, e)
            End If
        Else
            TrovatoOggetto = m_Camera.Parent.Parent.AllInstances.SelectedItem
            If Not TrovatoOggetto Is Nothing Then
                TrovatoOggetto.Selected = False
                TrovatoOggetto.Fire_onSelection(New ViewportEventArgs(Me, e))
                RaiseEvent InstanceUnSelected(TrovatoOggetto, e)
                ' After deselecting, Nothing is returned so that the calling handler fires no
                ' click, down or up event.
                TrovatoOggetto = Nothing
            End If
        End If

        Return TrovatoOggetto
    End Function
    Private Sub m_EventControl_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles m_EventControl.MouseUp
        Dim objInstance As N3DInstance.BaseInstance = CheckInstanceSelection(sender, e)
        If Not objInstance Is Nothing Then objInstance.Fire_MouseUp(New ViewportEventArgs(Me, e))
    End Sub
    Private Sub m_EventControl_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles m_EventControl.MouseMove
        ' Static keeps the last handled position between calls, for this viewport only. It is
        ' updated only when the handler runs to its end.
        Static OldMouseLocation As Point
        Dim InstanceObject As N3DInstance.BaseInstance
        Dim arrInstance As ArrayList
        Dim objInstance As N3DInstance.BaseInstance

        If m_Image Is Nothing Then Exit Sub 'In teoria non dovrebbe MAI accadere
        If m_Camera Is Nothing Then Exit Sub
        If m_Camera.Parent Is Nothing Then Exit Sub
        If m_Camera.Parent.Parent Is Nothing Then Exit Sub

        'Agisco solamente se il mouse è andato da un punto ad uno diverso 
        'So that it unproduces unbelieavable useless refreshing  
        'of component to the viewport (in particular the instance move one 
        'which are heavy to the performance expecially in wireframe mode)
        If OldMouseLocation.X = e.X And OldMouseLocation.Y = e.Y Then Exit Sub

        ' With no button held this tracks hovering: it hit-tests and pairs enter and leave events
        ' as the hovered instance changes. With a button held it only forwards moves to the
        ' selected instance, which suits dragging.
        If e.Button = Windows.Forms.MouseButtons.None Then
            'Checking hitting test only! Possible MouseIn and MouseOut

            arrInstance = m_Camera.HitTest(e.X, e.Y, ScreenSize)

            If arrInstance.Count > 0 Then
                Dim IH As InstanceHitted = CType(arrInstance(0), InstanceHitted)
                InstanceObject = IH.Instance
                'Se differente dal precedente allora lo collaudo ******************************************************
                objInstance = InstanceObject
                ' A change of hovered instance, including from none, fires leave on the old one
                ' before enter on the new one. RefreshViewport lets the host redraw hover
                ' feedback.
                If objInstance.Equals(m_OldInstanceMouseMove) = False Then
                    If Not m_OldInstanceMouseMove Is Nothing Then
                        m_OldInstanceMouseMove.Fire_MouseLeave(New ViewportEventArgs(Me, e))
                        RaiseEvent InstanceMouseLeave(m_OldInstanceMouseMove, e)
                        m_OldInstanceMouseMove = Nothing
                    End If
                    objInstance.Fire_MouseEnter(New ViewportEventArgs(Me, e))
                    RaiseEvent InstanceMouseEnter(objInstance, e)
                    RaiseEvent RefreshViewport()
                    m_OldInstanceMouseMove = objInstance
                End If
                ' MouseMove fires on every handled move over an instance, whether or not it has
                ' just been entered.
                objInstance.Fire_MouseMove(New ViewportEventArgs(Me, e))
                RaiseEvent InstanceMouseMove(objInstance, e)
            Else
                ' The pointer has left every instance: the last hovered one gets its leave and the
                ' hover state is cleared.
                If Not m_OldInstanceMouseMove Is Nothing Then
                    m_OldInstanceMouseMove.Fire_MouseLeave(New ViewportEventArgs(Me, e))
                    RaiseEvent InstanceMouseLeave(m_OldInstanceMouseMove, e)
                    m_OldInstanceMouseMove = Nothing
                    RaiseEvent RefreshViewport()
                End If
            End If
        Else
            ' While a button is held no hit test runs. Moves go to the selected instance even when
            ' the pointer is no longer over it.
            objInstance = m_Camera.Parent.Parent.AllInstances.SelectedItem
            If Not objInstance Is Nothing Then
                objInstance.Fire_MouseMove(New ViewportEventArgs(Me, e))
                RaiseEvent InstanceMouseMove(objInstance, e)
            End If
        End If
        OldMouseLocation = e.Location
    End Sub

#Region " Events "
    ''' <summary>
    ''' The instance currently under the pointer, or Nothing. MouseMove uses it to pair MouseEnter
    ''' with MouseLeave.
    ''' </summary>
    Private m_OldInstanceMouseMove As N3DInstance.BaseInstance
#End Region

    ''' <summary>
    ''' Makes a new ABuffer of XBuffer * ScreenSize.Y values. With bZeroState True every value stays
    ''' 0, which is the starting point of a sum. Otherwise every value is set to the background
    ''' level from ABuffer_Line. ABuffer_Line must exist, so SetScreen must have run.
    ''' </summary>
    Public Sub Init_ABuffer(ByVal bZeroState As Boolean)
        If Not ABuffer Is Nothing Then ABuffer = Nothing ' needed to erase the old buffer content
        ABuffer = New UShort(XBuffer * m_ScreenSize.Y - 1) {}
        If bZeroState Then Exit Sub
        Dim i As Integer
        Dim iMid As Integer = ABuffer_Line.Length
        ' Seeds the first 1024 values, or fewer if the buffer is smaller, then doubles the filled
        ' run by copying the buffer onto itself. For a length of 3000: 1024 are seeded, then 1024
        ' more are copied to index 1024, then the last 952 to index 2048, and the loop stops at
        ' 4096. A buffer shorter than 1024 is filled by the seed alone.
        Array.Copy(ABuffer_Line, 0, ABuffer, 0, Clamp(ABuffer_Line.Length, 0, ABuffer.Length))
        While iMid <= ABuffer.Length
            i += 1
            If iMid + iMid > ABuffer.Length Then
                Array.Copy(ABuffer, 0, ABuffer, iMid, ABuffer.Length - iMid)
            Else
                Array.Copy(ABuffer, 0, ABuffer, iMid, iMid)
            End If
            iMid += iMid
        End While
    End Sub

    ''' <summary>
    ''' Sizes the screen and rebuilds every per-pixel buffer; the new buffers hold zeros until
    ''' Init_Buffer or Init_ABuffer runs. With a Graphics the size comes from its visible clip and
    ''' both bitmaps are recreated. With G = Nothing the given size is used and the bitmaps are
    ''' kept, so Image may no longer match until RefreshSize runs. The call ends by rebuilding the
    ''' camera projection and raising onScreenSet.
    ''' </summary>
    Public Sub SetScreen(ByRef G As Graphics, ByVal iWidth As Integer, ByVal iHeight As Integer, ByVal bABuffer As Boolean)
        Dim s As UShort
        Dim i As Integer

        If Not G Is Nothing Then
            If Not m_Image Is Nothing Then
                m_Image.Dispose()
            End If
            ' Clamping keeps a collapsed or huge clip between 1 and cstMaxScreenSize pixels on
            ' each side.
            m_ScreenSize.X = CInt(Clamp(G.VisibleClipBounds.Width, 1, cstMaxScreenSize))
            m_ScreenSize.Y = CInt(Clamp(G.VisibleClipBounds.Height, 1, cstMaxScreenSize))
            m_Image = New Bitmap(m_ScreenSize.X, m_ScreenSize.Y, G)
        Else
            m_ScreenSize.X = iWidth
            m_ScreenSize.Y = iHeight
        End If

        m_ClipArea.SetValues(0, 0, m_ScreenSize.X, m_ScreenSize.Y)

        ' And binds after +, so the sum is masked. For a width of 10: 10 * 3 + 3 = 33 and 33 And
        ' 65532 = 32, the 30 pixel bytes padded to 32. For a width of 11: 36 stays 36.
        XBuffer = m_ScreenSize.X * 3 + 3 And 65532 ' 65532 is BINARY -> 1111 1111 1111 1100 Which eliminate last 2 bit and not consider it

        If Not Buffer Is Nothing Then Buffer = Nothing
        Buffer = New Byte(XBuffer * m_ScreenSize.Y - 1) {}

        If Not ZBuffer Is Nothing Then ZBuffer = Nothing
        ZBuffer = New Single(m_ScreenSize.X * m_ScreenSize.Y - 1) {}

        If Not ZBufferTransparent Is Nothing Then ZBufferTransparent = Nothing
        ZBufferTransparent = New Single(m_ScreenSize.X * m_ScreenSize.Y - 1) {}

        If Not ABuffer_Line Is Nothing Then ABuffer_Line = Nothing
        ABuffer_Line = New UShort(1023) {}

        ' Background level scaled to 16 bits and to one pass's share. For BackGround 255 and
        ' weight 0.25: 1 * 65535 * 0.25 = 16383.75, which CUShort rounds to 16384.
        s = CUShort(CDbl(m_byteBackGround / 255) * 65535 * m_sWeightABuffer)


        For i = 0 To ABuffer_Line.Length - 1
            ABuffer_Line(i) = s
        Next i

        If Not G Is Nothing Then
            If Not m_ImageAppo Is Nothing Then
                m_ImageAppo.Dispose()
            End If
            ' The scratch bitmap for GenerateAntialiasing is made only when a Graphics is given,
            ' so it keeps the on-screen size while the screen is doubled.
            m_ImageAppo = New Bitmap(m_ScreenSize.X, m_ScreenSize.Y)
        End If
        ' Forces a collection so that the dropped buffers, which can be large, are freed before
        ' the next render allocates more.
        GC.Collect()
        If Not m_Camera Is Nothing Then m_Camera.RefreshProjectionMatrix(ScreenSize)
        RaiseEvent onScreenSet()

    End Sub

    ''' <summary>
    ''' Scales the double-size Image by half into m_ImageAppo, draws the result back at the top-left
    ''' of Image, and halves the screen again through SetScreen. It returns an anti-aliased Graphics
    ''' on Image that the caller must dispose. The rest of Image keeps the full-size picture.
    ''' </summary>
    Friend Function GenerateAntialiasing() As Graphics
        Dim g1 As Graphics
        Dim g2 As Graphics

        g2 = Graphics.FromImage(m_ImageAppo)
        ' A half scale with bicubic filtering averages each 2x2 block of the large frame into one
        ' pixel.
        g2.ScaleTransform(0.5F, 0.5F)
        g2.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
        g2.DrawImage(m_Image, 0, 0)
        g2.Dispose()
        g2 = Nothing

        g1 = Graphics.FromImage(m_Image)

        g1.DrawImage(m_ImageAppo, 0, 0)

        ' SetScreen is called without a Graphics, so both bitmaps are kept. Only the size and the
        ' buffers return to the original dimensions.
        SetScreen(CType(Nothing, Graphics), CInt(Width * 0.5F), CInt(Height * 0.5F), False)

        g1.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias

        Return g1
    End Function

    ''' <summary>
    ''' Prepares the buffers for one pass: every byte of Buffer becomes 255, every byte of each
    ''' ZBuffer Single becomes &amp;HFE, and ZBufferTransparent becomes an independent copy of the
    ''' reset depths. Pinning keeps the arrays in place while FillMemory writes through their
    ''' addresses.
    ''' </summary>
    Friend Sub Init_Buffer()
        ' It doesn't initialize the ABuffer
        Dim Buffer_Handle As System.Runtime.InteropServices.GCHandle = System.Runtime.InteropServices.GCHandle.Alloc(Buffer, System.Runtime.InteropServices.GCHandleType.Pinned)
        modNow3D.FillMemory(Buffer_Handle.AddrOfPinnedObject, Buffer.Length, 255)
        Buffer_Handle.Free()

        Dim all_Zbuffer As System.Runtime.InteropServices.GCHandle = System.Runtime.InteropServices.GCHandle.Alloc(ZBuffer, System.Runtime.InteropServices.GCHandleType.Pinned)
        ' The byte count is four per Single, so the whole depth array is covered.
        modNow3D.FillMemory(all_Zbuffer.AddrOfPinnedObject, ZBuffer.Length * 4, &HFE)
        all_Zbuffer.Free()

        ZBufferTransparent = CType(ZBuffer.Clone, Single())



    End Sub
    ''' <summary>
    ''' Copies Buffer into Image as 24-bit pixels in one block. This relies on the bitmap being
    ''' ScreenSize in size, which RefreshSize ensures, and on its row stride equalling XBuffer, so
    ''' that Buffer.Length equals stride times height.
    ''' </summary>
    Public Sub Get_ImageBuffer()
        Dim bt As Bitmap = CType(m_Image, Bitmap)

        Dim bmD As System.Drawing.Imaging.BitmapData = bt.LockBits(New Rectangle(0, 0, bt.Size.Width, bt.Size.Height), System.Drawing.Imaging.ImageLockMode.WriteOnly, System.Drawing.Imaging.PixelFormat.Format24bppRgb)

        System.Runtime.InteropServices.Marshal.Copy(Buffer, 0, bmD.Scan0, Buffer.Length)
        bt.UnlockBits(bmD)

    End Sub
    ''' <summary>
    ''' Converts each 16-bit A-buffer level back to a byte, then copies the frame into Image.
    ''' ABuffer must be at least as long as Buffer.
    ''' </summary>
    Public Sub Get_ABuffer()
        Dim i As Integer
        For i = 0 To Buffer.Length - 1
            ' For example 65535 becomes 255, and 16384 becomes 16384 / 65535 * 255 = 63.75, which
            ' rounds to 64.
            Buffer(i) = CByte(ABuffer(i) / 65535 * 255)
        Next
        Get_ImageBuffer()
    End Sub

    ''' <summary>
    ''' Adds a finished pass into ABuffer, the running sum, one value per byte of Buffer. Each sum
    ''' is clamped to 0..65535 before narrowing, so values that would overflow stay at full
    ''' brightness.
    ''' </summary>
    Private Sub Accumulate(ByRef v_ABuffer() As UShort, ByRef sWeight As Single) 'Accumula un nuovo livello su quello precedente del colore dell'oggetto
        'E' ovvio che i livelli generano un incremento di luce...
        Dim temp As Single
        Dim i As Integer
        For i = 0 To Buffer.Length - 1
            ' The sum is taken in Single, so two 16-bit values can exceed 65535 without wrapping
            ' before the clamp.
            temp = ABuffer(i) + v_ABuffer(i) * sWeight
            If temp < 0 Then temp = 0
            If temp > 65535 Then temp = 65535
            ABuffer(i) = CUShort(temp)
        Next i
    End Sub
    ''' <summary>
    ''' Recreates Image as a 24-bit bitmap when its size differs from ScreenSize, for example after
    ''' SetScreen was called without a Graphics. Image must not be Nothing on entry.
    ''' </summary>
    Friend Sub RefreshSize()
        Dim bt As Bitmap = CType(m_Image, Bitmap)
        If bt.Size.Width <> m_ScreenSize.X Or bt.Size.Height <> m_ScreenSize.Y Then
            If Not m_Image Is Nothing Then
                m_Image.Dispose()
                m_Image = Nothing
            End If
            m_Image = New Bitmap(m_ScreenSize.X, m_ScreenSize.Y, Imaging.PixelFormat.Format24bppRgb)
        End If
    End Sub
    ''' <summary>
    ''' Draws ZBuffer into Buffer as a grey depth image and copies it into Image. The range is found
    ''' first: the minimum ignores empty depths, while the maximum covers every value. Pixels inside
    ''' ClipArea with a real depth get 1 minus their normalised depth; empty pixels are left as they
    ''' are in Buffer.
    ''' </summary>
    Public Sub Get_ZBuffer()
        Dim sZBufferDifference As Single
        Dim sPercValue As Single
        Dim sMaxZ As Single
        Dim c As N3DColor.ColorF = N3DColor.ColorF.Zero
        Dim XX As Integer
        Dim i As Integer

        Dim y As Integer
        Dim sCurrentZ As Single
        Dim sMinZ As Single

        sMinZ = Single.MaxValue
        sMaxZ = Single.MinValue

        For i = 0 To ZBuffer.Length - 1
            If ZBuffer(i) < sMinZ And ZBuffer(i) > MinZBuffer Then
                sMinZ = ZBuffer(i)
            End If
            If ZBuffer(i) > sMaxZ Then
                sMaxZ = ZBuffer(i)
            End If
        Next

        ' A zero range, for example a single depth, falls back to a factor of 1 so that no
        ' division by zero occurs.
        sZBufferDifference = sMaxZ - sMinZ
        If sZBufferDifference <> 0 Then
            sPercValue = 1 / sZBufferDifference
        Else
            sPercValue = 1
        End If

        With m_ClipArea
            For y = .Top To .Down - 1
                XX = XBuffer * y
                For i = .Left To .Right - 1
                    If ZBuffer(y * m_ScreenSize.X + i) > MinZBuffer Then
                        ' With a minimum of 2 and a maximum of 10 the factor is 0.125, so a depth
                        ' of 4 gives 1 - 0.125 * 2 = 0.75. Larger depths come out darker.
                        sCurrentZ = 1 - sPercValue * (ZBuffer(y * m_ScreenSize.X + i) - sMinZ)
                        c.set_Values(sCurrentZ)
                        c.ToBMPBuffer(Buffer, i * 3 + XX)
                    Else
                        sCurrentZ = 1
                    End If
                Next i
            Next y
        End With

        Get_ImageBuffer()

    End Sub

    'Unione delle tre funzioni perche in pratica si deve chiamare sempre lo scanline!
    'Consente con un solo ENGINE di fare ZBuffer,AA,texture,Trasparenze BOOOM!
    Friend Sub RenderViewportScanLine(ByVal objScene As Scene, ByVal ScanLineType As ViewPort.RenderScanLineType, ByVal bAlsoWireFrame As Boolean)
        ' Runs one scanline pass over the scene into the shared buffers. Buffers are reset only
        ' for the built-in engine. Gouraud shades each eligible instance directly. Phong shades
        ' the opaque instances first and then the transparent ones, sorted by depth. For an
        ' external engine the collected triangles are then either rescaled to a 0..1 depth or
        ' sorted by depth.
        Dim imgTemp As Image = Nothing

        Try
            If Not m_bUseExternalEngine Then Init_Buffer()

            Dim Lights() As N3DInstance.Light

            Dim transparent_children_exists As Boolean = False

            Lights = N3DInstance.Light.ToArray(objScene.Lights)
            Dim Instances As N3DInstance.BaseInstances = Nothing
            If GetBuffer Then
                'Passo al ZBuffer TUTTI gli strumenti anche se il loro materiale è settato come NON modificatore/render
                'come camera, light...
                Instances = objScene.AllInstances
            Else
                Instances = objScene.Objects
            End If
            For Each objInstance As N3DInstance.BaseInstance In Instances
                'Render only visible objects
                With objInstance
                    If .Visible Then
                        If Not .Shape Is Nothing Then
                            ' The camera that views the scene is never drawn. Wireframe-only
                            ' instances are included only when bAlsoWireFrame is set.
                            If Not .Equals(m_Camera) Then
                                If .CanRender AndAlso (.CanRenderScanline Or bAlsoWireFrame) Then
                                    Select Case ScanLineType
                                        Case ViewPort.RenderScanLineType.Gouraud
                                            .Shape.Gouraud(objInstance, m_Camera, Me, Lights)
                                        Case ViewPort.RenderScanLineType.Phong
                                            'Get the transparent object
                                            transparent_children_exists = False
                                            ' A transparent material on an instance that has a
                                            ' mesh shape is skipped here; RenderTransparentPhong
                                            ' draws it after all opaque instances.
                                            If Not .Material Is Nothing Then
                                                If .Material.Trasparent Then
                                                    transparent_children_exists = Not modNow3D.get_MeshShape(objInstance) Is Nothing
                                                End If
                                            End If
                                            If transparent_children_exists = False Then
                                                .Shape.Phong(objInstance, m_Camera, Me, Lights)
                                            End If


                                    End Select
                                End If
                            End If
                        End If
                    End If
                End With
            Next

            If ScanLineType = ViewPort.RenderScanLineType.Phong Then
                'Render the transparent object from the deepest to the nearest
                'Render first the transparent material
                'In this procedure the ZBuffer is not used but instead an ACTUAL SORTING is
                'RENDERERED!
                RenderTransparentPhong(objScene)
            End If

            If m_bUseExternalEngine Then
                'Ordinamento per punto
                Dim iTotTriangles As Integer = Gouraud2DTrianglesBuffer.Length
                Dim sZBufferDifference As Single
                Dim sPercValue As Single

                ' MinZ and MaxZ bound the triangle depths. The range is widened by a thousandth so
                ' that the farthest triangle stays inside the scale.
                sZBufferDifference = MaxZ - MinZ

                'Adjust Max e Min Z (+ 1/1000 per essere sicuri che anche il poligono più
                'lontano sia ancora visibile e  un decimo abbondante sia comunque un valore
                '"sano" per il render (in particolare per i modelli che sfruttano la Light Mapping
                'piùcaldo viene chiamato, più luminoso risulta il pixel) e quindi il punto non va troppo
                'fuori range!
                sZBufferDifference = sZBufferDifference + (sZBufferDifference / 1000)

                If sZBufferDifference <> 0 Then
                    If m_bUseExternalEngineZBuffer Then
                        'The This console ZBuffer it's ONLY from 0 to 1
                        sPercValue = CSng(1 / sZBufferDifference)
                    Else
                        'Il Vector Engine esterno richiede un ZBUFFER strano che lavora
                        'da (0 a quasi 2^31 - 1 (Integer.MaxValue)
                        sPercValue = 2.1464836E+09F / sZBufferDifference
                    End If
                Else
                    sPercValue = 1
                End If

                Dim i As Integer
                If m_bUseExternalEngineZBuffer Then
                    'Il buffer va da un minimo di 0 ad un massimo di uno,
                    'chi lo stesso approccio della console stessa
                    For i = 0 To iTotTriangles - 1
                        With Gouraud2DTrianglesBuffer(i)
                            ' This maps nearer triangles towards 1 and farther ones down to 0. For
                            ' MinZ 10 and MaxZ 1010 the widened range is 1001 and the factor is
                            ' 1/1001: a depth of 10 gives 1000/1001, about 0.999, and a depth of
                            ' 1010 gives 1000/1001 - 1000/1001 = 0.
                            .Z1 = CSng((1 - sPercValue) - sPercValue * (.Z1 - MinZ))
                            .Z2 = CSng((1 - sPercValue) - sPercValue * (.Z2 - MinZ))
                            .Z3 = CSng((1 - sPercValue) - sPercValue * (.Z3 - MinZ))
                        End With
                    Next i
                Else
                    Dim Sorted_for_ZBuffer() As Integer = New Integer(iTotTriangles - 1) {}

                    For i = 0 To iTotTriangles - 1
                        With Gouraud2DTrianglesBuffer(i)
                            ' The key is the scaled mean of the three vertex depths above MinZ.
                            ' Because of the widened range it stays below the scale factor, which
                            ' keeps CInt within Integer.
                            Sorted_for_ZBuffer(i) = CInt(sPercValue * ((.Z1 + .Z2 + .Z3) * 0.3333333F - MinZ))
                        End With
                    Next i

                    ' Sorting the keys reorders the triangles with them, from the smallest mean
                    ' depth to the largest.
                    Array.Sort(Sorted_for_ZBuffer, Gouraud2DTrianglesBuffer)
                End If

            End If

        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Draws the transparent meshes after the opaque pass. It collects the polygons of every
    ''' eligible instance whose opacity is below 1, sorts all of them together by an integer depth
    ''' key, then hands each run of consecutive polygons from one instance to that mesh's
    ''' PhongTransparent. An instance whose polygons interleave with another's by depth is drawn in
    ''' several runs.
    ''' </summary>
    Private Sub RenderTransparentPhong(ByVal objScene As Scene)
        Dim dblArray() As Single
        Dim intArray() As Integer
        Dim intArray2() As Integer
        Dim Array_To_Sort() As modNow3D.tpSortPolygons
        Dim Sorted_for_ZBuffer() As Integer
        Dim iThisIndex As Integer = -1
        ' These locals hide the MinZ and MaxZ fields, so this pass never touches the range used by
        ' the external engine.
        Dim MinZ As Single = Single.MaxValue
        Dim MaxZ As Single = Single.MinValue

        ReDim dblArray(-1)
        ReDim intArray(-1)
        ReDim Array_To_Sort(-1)
        ReDim Sorted_for_ZBuffer(-1)

        'Search out for transparent object (as will as PURE mesh shape)
        Dim objMesh As N3DShape.Mesh = Nothing
        For Each objInstance As N3DInstance.BaseInstance In objScene.AllInstances
            With objInstance
                If .Visible Then
                    If Not .Shape Is Nothing Then
                        If Not .Equals(m_Camera) Then
                            If .CanRender AndAlso .CanRenderScanline Then
                                If Not .Material Is Nothing Then
                                    If .Material.OpacityMap.Intensity < 1 Then
                                        'Ho un oggetto trasparente
                                        objMesh = modNow3D.get_MeshShape(objInstance)
                                        If Not objMesh Is Nothing Then
                                            ' The arguments are passed ByRef: each call appends to
                                            ' the depth and polygon arrays, advances iThisIndex
                                            ' and widens MinZ and MaxZ.
                                            objMesh.get_PolygonsToRender(objInstance, m_Camera, iThisIndex, MinZ, MaxZ, dblArray, Array_To_Sort)
                                        End If
                                        objMesh = Nothing
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End With
        Next

        ' Trims the arrays to the iThisIndex + 1 entries collected. With nothing found, iThisIndex
        ' stays -1 and every array becomes empty.
        ReDim Preserve dblArray(iThisIndex)
        ReDim Preserve intArray(iThisIndex)
        ReDim Preserve Array_To_Sort(iThisIndex)
        ReDim Preserve Sorted_for_ZBuffer(iThisIndex)

        Dim sZBufferDifference As Single
        Dim sPercValue As Single
        sZBufferDifference = MaxZ - MinZ


        If sZBufferDifference <> 0 Then
            'The Z value make me to understand the LIGHT INFORMATION (on wich pixel is mapped for the perspective BitMap Lighting)
            'MUST BE the maximum value (that coming from the camera) is the darkest and vice versa
            sPercValue = 2.1464836E+09F / sZBufferDifference
        Else
            sPercValue = 1
        End If

        Dim Jindx As Integer
        For Jindx = 0 To dblArray.Length - 1
            ' Depths map to integers from 0 upwards, so Array.Sort can order Array_To_Sort by the
            ' key array.
            intArray(Jindx) = CInt(sPercValue * (dblArray(Jindx) - MinZ))
        Next

        dblArray = Nothing


        'Riempio il buffer degli oggetti

        Array.Sort(intArray, Array_To_Sort)



        'Qui ORGANIZZO la lista degli oggetti da renderizzare: a mano a mano che viene chiamato allora devo applicare
        'le giuste trasformazioni (se previste ovviamente)

        intArray2 = New Integer() {}
        Dim iThisObject As Integer = -1
        Dim oldInstance As N3DInstance.BaseInstance = Nothing
        Dim oldMesh As N3DShape.Mesh = Nothing

        For Indx As Integer = 0 To Array_To_Sort.Length - 1
            Dim Instance As N3DInstance.BaseInstance = Array_To_Sort(Indx).iInstance
            'Per ogni CAMBIO DI OGGETTO che avviene nella lista allora devo renderizzare l'oggetto...

            If Not Instance.Equals(oldInstance) And Not oldInstance Is Nothing Then
                ' The instance has changed, so the run collected so far is trimmed to its real
                ' length, drawn, and the list is emptied for the next instance.
                oldMesh = modNow3D.get_MeshShape(oldInstance)
                ReDim Preserve intArray2(iThisObject)
                oldMesh.PhongTransparent(intArray2, oldInstance, m_Camera, Me)
                oldMesh = Nothing
                iThisObject = -1
                ReDim intArray2(iThisObject)
            End If

            oldInstance = Instance


            ' The list grows by doubling: from empty, ReDim to an upper bound of 2 gives three
            ' slots, and then (3 + 1) * 2 = 8 gives nine.
            iThisObject += 1
            If iThisObject > intArray2.Length - 1 Then
                ReDim Preserve intArray2(((intArray2.Length + 1) * 2) + 0)
            End If

            intArray2(iThisObject) = Array_To_Sort(Indx).iPolygon
        Next Indx

        ' se la lista è Nothing allora non ho renderizzato nulla

        If Not oldInstance Is Nothing Then
            ' The last run is not followed by a change of instance, so it is drawn here.
            ' oldInstance is Nothing only when no polygon was collected.
            oldMesh = modNow3D.get_MeshShape(oldInstance)
            ReDim Preserve intArray2(iThisObject)
            oldMesh.PhongTransparent(intArray2, oldInstance, m_Camera, Me)
            oldMesh = Nothing
            oldInstance = Nothing
        End If


        intArray = Nothing
        Array_To_Sort = Nothing
        Sorted_for_ZBuffer = Nothing

    End Sub

    ''' <summary>
    ''' The argument is an upper bound, so the buffer ends with iTrianglesUbound + 1 triangles, and
    ''' existing triangles up to that bound are kept.
    ''' </summary>
    Friend Sub ReDimDXBuffer(ByVal iTrianglesUbound As Integer)
        ReDim Preserve Gouraud2DTrianglesBuffer(iTrianglesUbound)
    End Sub

    ''' <summary>
    ''' Sub-pixel offsets of the A-buffer passes; each pass adds a quarter of its colours.
    ''' </summary>
    Private Const cstABufferPasses As Integer = 4
    ''' <summary>
    ''' Four offsets: none, half a pixel right, half a pixel down, and both. Their order is the
    ''' order of the passes.
    ''' </summary>
    Private ReadOnly m_arABufferOffsets() As PointF2D = {New PointF2D(0.0F, 0.0F), New PointF2D(0.5F, 0.0F), New PointF2D(0.0F, 0.5F), New PointF2D(0.5F, 0.5F)}

    ''' <summary>
    ''' Renders the scene through the scanline engine. Lights that cast shadows render their depth
    ''' first, then every instance is transformed for the camera and drawn into Image. With
    ''' bUseExternalEngine nothing is drawn: the shaded triangles are left, sorted, in
    ''' Gouraud2DTrianglesBuffer for another engine. AntiAliasing draws at twice the size and scales
    ''' down; ABufferAA adds four passes, each shifted by half a pixel, in the A-buffer.
    ''' Unless bOnlyScanLineInstances, the instances that render only as wireframe (editors, other
    ''' cameras) are outlined over the picture; bAlsoWireFrame outlines them too.
    ''' </summary>
    Public Sub RenderScanLine(ByVal objScene As Scene, ByVal ScanLineType As RenderScanLineType, ByVal bOnlyScanLineInstances As Boolean, _
                              ByVal bUseExternalEngine As Boolean, ByVal bUseExternalEngineZBuffer As Boolean, ByVal bSimpleMaterial As Boolean, _
                              ByVal bFastShade As Boolean, ByVal bFlatColor As Boolean, ByVal bAlsoWireFrame As Boolean)
        Try
            If Me.Image Is Nothing Then
                Throw New N3DException.ScreenBufferNothingException
            End If
            If m_Camera Is Nothing Then
                Throw New N3DException.CameraNothingException
            End If

            ' Stores the render switches first so that the Friend properties report them to the
            ' whole pass.
            m_ScanLineType = ScanLineType
            m_bUseExternalEngine = bUseExternalEngine
            m_bUseExternalEngineZBuffer = bUseExternalEngineZBuffer
            m_bSimpleMaterial = bSimpleMaterial
            m_bFastShade = bFastShade
            m_bFlatColor = bFlatColor

            ' Shadow depths are computed before the screen is resized or anything is transformed.
            objScene.PrecalcScanlineShadows(ScanLineType, bOnlyScanLineInstances)

            Dim bAntiAliasing As Boolean = m_AntiAliasing And Not bUseExternalEngine
            ' Rendering at double size: SetScreen without a Graphics doubles the buffers, and
            ' RefreshSize below enlarges Image to match.
            If bAntiAliasing Then SetScreen(CType(Nothing, Graphics), Width * 2, Height * 2, False)
            ' The projection is refreshed for the screen size this render will use, whether or not
            ' it was just doubled.
            m_Camera.RefreshProjectionMatrix(Me.ScreenSize)
            ' Instances are transformed once for the camera, so every A-buffer pass reuses the
            ' same transforms and only the 2D offset differs.
            For Each objInstance As N3DInstance.BaseInstance In objScene.AllInstances
                If objInstance.Visible AndAlso objInstance.CanRender Then objInstance.Transform(m_Camera)
            Next

            If bUseExternalEngine Then
                ' Empties the triangle buffer and widens MinZ/MaxZ to the opposite extremes so
                ' that any stored depth narrows them. Nothing is written to Image, and no
                ' wireframe overlay is drawn.
                Gouraud2DTrianglesBuffer = New Gouraud2DTriangle() {}
                MinZ = Single.MaxValue
                MaxZ = Single.MinValue
                RenderViewportScanLine(objScene, ScanLineType, bAlsoWireFrame)
            Else
                RefreshSize()
                If m_ABufferAA Then
                    Dim sWeight As Single = 1.0F
                    ' Starts a zero-filled sum. Each pass then gets a fresh background-filled
                    ' ABuffer, and its result is added into the sum.
                    Init_ABuffer(True)
                    Dim arSum() As UShort = ABuffer
                    For Each Offset As PointF2D In m_arABufferOffsets
                        m_sOffSet2D = Offset
                        Init_ABuffer(False)
                        RenderViewportScanLine(objScene, ScanLineType, bAlsoWireFrame)
                        ' The finished pass is taken aside and ABuffer is pointed back at the sum,
                        ' which Accumulate adds into. The next Init_ABuffer then allocates a new
                        ' array and leaves the sum untouched.
                        Dim arPass() As UShort = ABuffer
                        ABuffer = arSum
                        Accumulate(arPass, sWeight)
                    Next
                    ' The offset is reset so that later renders and the wireframe overlay are not
                    ' shifted.
                    m_sOffSet2D = New PointF2D(0.0F, 0.0F)
                    Get_ABuffer()
                Else
                    RenderViewportScanLine(objScene, ScanLineType, bAlsoWireFrame)
                    Get_ImageBuffer()
                End If
                If bAntiAliasing Then
                    ' The scaled frame lies in the top-left quarter; Image becomes that quarter.
                    ' SetScreen zeroes the buffers at the new size; for Get_ZBuffer they are
                    ' cleared again and ZBuffer takes every other depth of the double-size one.
                    Dim arZBuffer() As Single = ZBuffer, iDoubleWidth As Integer = Width
                    GenerateAntialiasing().Dispose()
                    Init_Buffer()
                    For i As Integer = 0 To ZBuffer.Length - 1
                        ' Takes every other depth from every other row of the double-size buffer.
                        ' For Width 100, i = 250 is row 2, column 50, and reads index 2 * 2 * 200
                        ' + 50 * 2 = 900: row 4, column 100 of the large buffer.
                        ZBuffer(i) = arZBuffer((i \ Width) * 2 * iDoubleWidth + (i Mod Width) * 2)
                    Next
                    ' Image becomes a new bitmap of the restored size holding the top-left
                    ' quarter, so the scaled frame is all that remains.
                    Dim bmpFrame As New Bitmap(Width, Height, Imaging.PixelFormat.Format24bppRgb)
                    Using gFrame As Graphics = Graphics.FromImage(bmpFrame)
                        gFrame.DrawImageUnscaled(m_Image, 0, 0)
                    End Using
                    m_Image.Dispose()
                    m_Image = bmpFrame
                End If
                ' The wireframe is drawn after any anti-aliasing, at the final size, over the
                ' finished frame. RenderWireframe raises onRender as well, so onRender then fires
                ' twice.
                If bAlsoWireFrame Or Not bOnlyScanLineInstances Then RenderWireframe(objScene, Color.Empty, True)
            End If

            RaiseEvent onRender()
        Catch ex As Exception
            Throw New N3DException.Exception(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Outlines instances with GDI+ straight onto Image. It clears Image first unless
    ''' BackGroundColor is Color.Empty, which is how RenderScanLine uses it as an overlay. Each
    ''' instance drawn is transformed again for the camera. Its outline is collected into one path
    ''' and stroked with the instance's colour.
    ''' </summary>
    Public Sub RenderWireframe(ByVal objScene As Scene, ByVal BackGroundColor As Drawing.Color, ByVal bOnlyWireFrameInstances As Boolean)

        Try

            If Me.Image Is Nothing Then
                Throw New N3DException.ScreenBufferNothingException
            End If
            If m_Camera Is Nothing Then
                Throw New N3DException.CameraNothingException
            End If

            m_Camera.RefreshProjectionMatrix(Me.ScreenSize)

            Dim gg As Graphics = Graphics.FromImage(m_Image)
            Dim gp As System.Drawing.Drawing2D.GraphicsPath

            If BackGroundColor <> Color.Empty Then gg.Clear(BackGroundColor)
            If m_AntiAliasing Then gg.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
            ' Outlines are clipped to ClipArea, which SetScreen sets to the whole screen.
            gg.Clip = Me.ClipArea.ToRegion

            For Each objInstance As N3DInstance.BaseInstance In objScene.AllInstances
                With objInstance
                    If .Shape Is Nothing = False Then
                        If Not .Equals(m_Camera) Then
                            If .CanRender And .CanRenderWireframe Then
                                ' With bOnlyWireFrameInstances set, only instances that cannot
                                ' render as scanline are outlined, so shaded ones are not drawn
                                ' over.
                                If bOnlyWireFrameInstances = False Or .CanRenderScanline = False Then
                                    gp = New System.Drawing.Drawing2D.GraphicsPath
                                    gp.StartFigure()
                                    .Transform(m_Camera)
                                    .Shape.WireFrame(objInstance, m_Camera, Me, gp)
                                    gp.CloseFigure()
                                    Using objPen As New System.Drawing.Pen(.Color.ToColor(True))
                                        gg.DrawPath(objPen, gp)
                                    End Using
                                    gp.Dispose()
                                    gp = Nothing

                                End If
                            End If
                        End If
                    End If
                End With
            Next
            gg.Dispose()
            gg = Nothing

            ' Raised after every wireframe draw, including the overlay that follows a scanline
            ' render.
            RaiseEvent onRender()
        Catch ex As Exception
            Throw New N3DException.Exception(ex)
        End Try
    End Sub

End Class
