' Stand-in for Managed DirectX's Direct3D, the device that N3DViewer (002) and Form1 (005) draw
' through when their DirectX option is on. It holds only the types and members those two call. A
' Device draws the transformed, coloured triangle lists it is given on its window with GDI+, each
' triangle filled with the mean of its vertex colours (or outlined in wireframe); it is no
' replacement for a graphics card.
Imports System.ComponentModel
Imports System.Drawing
Imports System.Windows.Forms

Namespace Microsoft.DirectX.Direct3D

    Public Enum DeviceType
        Hardware = 1
    End Enum

    <Flags>
    Public Enum CreateFlags
        FpuPreserve = &H2
        SoftwareVertexProcessing = &H20
    End Enum

    Public Enum PresentInterval
        [Default] = 0
        Immediate = &H80000000
    End Enum

    Public Enum SwapEffect
        Discard = 1
    End Enum

    Public Enum Format
        Unknown = 0
        X8R8G8B8 = 22
    End Enum

    Public Enum DepthFormat
        D32 = 71
        D24S8 = 75
        D24X8 = 77
        D16 = 80
    End Enum

    Public Enum Usage
        DepthStencil = 2
        [WriteOnly] = 8
    End Enum

    Public Enum ResourceType
        Surface = 1
    End Enum

    Public Enum Pool
        [Default] = 0
    End Enum

    <Flags>
    Public Enum LockFlags
        None = 0
    End Enum

    <Flags>
    Public Enum ClearFlags
        Target = 1
        ZBuffer = 2
    End Enum

    <Flags>
    Public Enum VertexFormats
        Transformed = 4
        Diffuse = &H40
    End Enum

    Public Enum PrimitiveType
        TriangleList = 4
    End Enum

    Public Enum FillMode
        WireFrame = 2
        Solid = 3
    End Enum

    Public Enum Compare
        Less = 2
    End Enum

    Public Class GraphicsException
        Inherits Exception
    End Class
    Public Class NotAvailableException : Inherits GraphicsException : End Class
    Public Class DeviceLostException : Inherits GraphicsException : End Class
    Public Class InvalidCallException : Inherits GraphicsException : End Class
    Public Class InvalidDeviceException : Inherits GraphicsException : End Class
    Public Class ConflictingRenderStateException : Inherits GraphicsException : End Class
    Public Class DeviceNotResetException : Inherits GraphicsException : End Class
    Public Class DriverInternalErrorException : Inherits GraphicsException : End Class
    Public Class DriverInvalidCallException : Inherits GraphicsException : End Class
    Public Class MoreDataException : Inherits GraphicsException : End Class
    Public Class NotFoundException : Inherits GraphicsException : End Class
    Public Class OutOfVideoMemoryException : Inherits GraphicsException : End Class
    Public Class TooManyOperationsException : Inherits GraphicsException : End Class
    Public Class WasStillDrawingException : Inherits GraphicsException : End Class

    Public Class PresentParameters
        Public EnableAutoDepthStencil As Boolean
        Public AutoDepthStencilFormat As DepthFormat
        Public BackBufferCount As Integer
        Public BackBufferWidth As Integer
        Public BackBufferHeight As Integer
        Public BackBufferFormat As Format
        Public DeviceWindow As Control
        Public PresentationInterval As PresentInterval
        Public SwapEffect As SwapEffect
        Public Windowed As Boolean
    End Class

    Public Class Manager
        ''' <summary>
        ''' Every depth format is reported as supported.
        ''' </summary>
        Public Shared Function CheckDeviceFormat(ByVal adapter As Integer, ByVal deviceType As DeviceType, ByVal adapterFormat As Format, ByVal usage As Usage, ByVal resourceType As ResourceType, ByVal checkFormat As DepthFormat) As Boolean
            Return True
        End Function
    End Class

    Public Class RasterCaps
        Public ReadOnly Property SupportsMultisampleToggle As Boolean
            Get
                Return False
            End Get
        End Property
    End Class

    Public Class Caps
        Public ReadOnly Property MaxPrimitiveCount As Integer
            Get
                ' A fixed value in this stub; Direct3D reports the limit of the installed device.
                Return 1048575
            End Get
        End Property

        Public ReadOnly Property MaxStreams As Integer
            Get
                Return 1
            End Get
        End Property

        Public ReadOnly Property RasterCaps As New RasterCaps
    End Class

    Public Class RenderStateManager
        Public Property ZBufferEnable As Boolean
        Public Property ZBufferFunction As Compare = Compare.Less
        Public Property FillMode As FillMode = FillMode.Solid
    End Class

    Public Class CustomVertex
        ''' <summary>
        ''' A vertex already in screen space: X and Y in pixels, Z the depth, Rhw its reciprocal
        ''' W, Color an ARGB value.
        ''' </summary>
        Public Structure TransformedColored
            Public X As Single
            Public Y As Single
            Public Z As Single
            Public Rhw As Single
            Public Color As Integer
            Public Const Format As VertexFormats = VertexFormats.Transformed Or VertexFormats.Diffuse

            Public Sub New(ByVal xvalue As Single, ByVal yvalue As Single, ByVal zvalue As Single, ByVal rhwvalue As Single, ByVal c As Integer)
                X = xvalue
                Y = yvalue
                Z = zvalue
                Rhw = rhwvalue
                Color = c
            End Sub
        End Structure
    End Class

    Public Class VertexBuffer
        Implements IDisposable

        Private m_Data As Array

        ''' <summary>
        ''' The device, usage, format and pool are ignored and the buffer is a plain managed array,
        ''' unlike Direct3D, which allocates it in that pool on the device.
        ''' </summary>
        Public Sub New(ByVal typeVertexType As Type, ByVal numVerts As Integer, ByVal device As Device, ByVal usage As Usage, ByVal vertexFormat As VertexFormats, ByVal pool As Pool)
            m_Data = Array.CreateInstance(typeVertexType, numVerts)
        End Sub

        Public Sub SetData(ByVal data As Object, ByVal lockAtOffset As Integer, ByVal flags As LockFlags)
            Array.Copy(DirectCast(data, Array), 0, m_Data, lockAtOffset, DirectCast(data, Array).Length)
        End Sub

        Friend ReadOnly Property Data As Array
            Get
                Return m_Data
            End Get
        End Property

        Public Sub Dispose() Implements IDisposable.Dispose
            m_Data = Nothing
        End Sub
    End Class

    Public Class Device
        Implements IDisposable

        Public Event DeviceResizing As CancelEventHandler

        Private ReadOnly m_Window As Control
        Private ReadOnly m_Caps As New Caps
        Private ReadOnly m_RenderState As New RenderStateManager
        Private m_Stream As VertexBuffer
        Private m_Frame As Bitmap
        Private m_InScene As Boolean

        ''' <summary>
        ''' The adapter, device type, flags and presentation parameters are ignored, so no back
        ''' buffer or depth buffer is made, where Direct3D builds them from the parameters.
        ''' </summary>
        Public Sub New(ByVal adapter As Integer, ByVal renderDeviceType As DeviceType, ByVal renderWindow As Control, ByVal behaviorFlags As CreateFlags, ByVal ParamArray presentationParameters As PresentParameters())
            m_Window = renderWindow
            AddHandler m_Window.Resize, AddressOf Window_Resize
        End Sub

        Public ReadOnly Property DeviceCaps As Caps
            Get
                Return m_Caps
            End Get
        End Property

        Public ReadOnly Property RenderState As RenderStateManager
            Get
                Return m_RenderState
            End Get
        End Property

        Public Property VertexFormat As VertexFormats

        Public Sub Reset(ByVal ParamArray presentationParameters As PresentParameters())
            ' The new parameters are ignored; only the current frame is dropped.
            FreeFrame()
        End Sub

        Public Sub SetStreamSource(ByVal streamNumber As Integer, ByVal streamData As VertexBuffer, ByVal offsetInBytes As Integer)
            m_Stream = streamData
        End Sub

        ''' <summary>
        ''' Starts a frame of the window's size filled with the colour.
        ''' </summary>
        Public Sub Clear(ByVal flags As ClearFlags, ByVal color As Color, ByVal zdepth As Single, ByVal stencil As Integer)
            ' The flags, depth and stencil are ignored: the whole frame is always cleared, unlike
            ' Direct3D, which clears only the targets the flags name.
            FreeFrame()
            m_Frame = New Bitmap(Math.Max(1, m_Window.ClientSize.Width), Math.Max(1, m_Window.ClientSize.Height))
            Using g As Graphics = Graphics.FromImage(m_Frame)
                g.Clear(color)
            End Using
        End Sub

        Public Sub BeginScene()
            If m_InScene Then Throw New InvalidCallException
            m_InScene = True
        End Sub

        ''' <summary>
        ''' Draws primitiveCount triangles from the stream, starting at vertex startVertex.
        ''' </summary>
        Public Sub DrawPrimitives(ByVal primitiveType As PrimitiveType, ByVal startVertex As Integer, ByVal primitiveCount As Integer)
            ' The primitive type is ignored, and so are the ZBufferEnable state, Z and Rhw, so
            ' later triangles simply paint over earlier ones. Each triangle gets one flat colour,
            ' where Direct3D's default Gouraud shading blends the vertex colours.
            If Not m_InScene OrElse m_Stream Is Nothing OrElse m_Frame Is Nothing Then Throw New InvalidCallException
            Dim arVertices() As CustomVertex.TransformedColored = DirectCast(m_Stream.Data, CustomVertex.TransformedColored())
            Using g As Graphics = Graphics.FromImage(m_Frame)
                For i As Integer = startVertex To startVertex + primitiveCount * 3 - 1 Step 3
                    Dim arPoints() As PointF = {New PointF(arVertices(i).X, arVertices(i).Y), New PointF(arVertices(i + 1).X, arVertices(i + 1).Y), New PointF(arVertices(i + 2).X, arVertices(i + 2).Y)}
                    Dim cMean As Color = MeanColor(arVertices(i).Color, arVertices(i + 1).Color, arVertices(i + 2).Color)
                    If m_RenderState.FillMode = FillMode.WireFrame Then
                        Using p As New Pen(cMean)
                            g.DrawPolygon(p, arPoints)
                        End Using
                    Else
                        Using b As New SolidBrush(cMean)
                            g.FillPolygon(b, arPoints)
                        End Using
                    End If
                Next
            End Using
        End Sub

        Private Shared Function MeanColor(ByVal c1 As Integer, ByVal c2 As Integer, ByVal c3 As Integer) As Color
            Dim a = Color.FromArgb(c1), b = Color.FromArgb(c2), c = Color.FromArgb(c3)
            Return Color.FromArgb((CInt(a.R) + b.R + c.R) \ 3, (CInt(a.G) + b.G + c.G) \ 3, (CInt(a.B) + b.B + c.B) \ 3)
        End Function

        Public Sub EndScene()
            If Not m_InScene Then Throw New InvalidCallException
            m_InScene = False
        End Sub

        ''' <summary>
        ''' Shows the frame on the window.
        ''' </summary>
        Public Sub Present()
            If m_Frame Is Nothing Then Exit Sub
            Using g As Graphics = m_Window.CreateGraphics()
                g.DrawImageUnscaled(m_Frame, 0, 0)
            End Using
        End Sub

        Private Sub Window_Resize(ByVal sender As Object, ByVal e As EventArgs)
            Dim args As New CancelEventArgs
            RaiseEvent DeviceResizing(Me, args)
            If Not args.Cancel Then FreeFrame()
        End Sub

        Private Sub FreeFrame()
            If m_Frame IsNot Nothing Then m_Frame.Dispose()
            m_Frame = Nothing
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            RemoveHandler m_Window.Resize, AddressOf Window_Resize
            FreeFrame()
        End Sub
    End Class

End Namespace
