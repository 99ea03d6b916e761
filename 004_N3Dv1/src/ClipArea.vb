#Region "Imports"

#End Region
''' <summary>
''' Screen rectangle for polygon clipping. Right and Down are edge coordinates, not width and
''' height.
''' </summary>
Public Structure ClipArea
    Public Left As Integer
    Public Right As Integer
    Public Top As Integer
    Public Down As Integer

    ''' <summary>
    ''' Arguments come in Left, Top, Right, Down order, which differs from the field order.
    ''' </summary>
    Public Sub SetValues(ByVal v_Left As Integer, ByVal v_Top As Integer, ByVal v_Right As Integer, ByVal v_Down As Integer)
        Left = v_Left
        Right = v_Right
        Top = v_Top
        Down = v_Down
    End Sub

    ''' <summary>
    ''' Clips the polygon in place, one edge after another. InLength is the index of the last
    ''' vertex, not the count, and it returns as -1 when nothing is left.
    ''' </summary>
    Public Sub PolyClip(ByRef INP() As Point2D, ByRef InLength As Integer)
        'clip against all four planes
        Dim TempArrray(INP.Length - 1) As Point2D
        Bordo_Clip(INP, TempArrray, InLength, 1, 0, Me.Right, 0) 'x=Me.Right
        ' InLength > 1 means at least three vertices remain, so later edges are skipped once the
        ' polygon has collapsed.
        If InLength > 1 Then Bordo_Clip(INP, TempArrray, InLength, 0, 1, 0, Me.Down) 'y=Me.Down
        If InLength > 1 Then Bordo_Clip(INP, TempArrray, InLength, -1, 0, Me.Left, 0) 'x=Me.Left
        If InLength > 1 Then Bordo_Clip(INP, TempArrray, InLength, 0, -1, 0, Me.Top) 'y=Me.Top
    End Sub

    ''' <summary>
    ''' (Nix, Niy) points outward from one edge. A point is inside when Nix*(X-BordoX) &lt;= 0 and
    ''' Niy*(Y-BordoY) &lt;= 0, so a point lying on the edge is kept. With Nix=1 and Niy=0 this
    ''' keeps X &lt;= Right, because the zero term always passes.
    ''' </summary>
    Private Sub Bordo_Clip(ByRef INP() As Point2D, ByRef OUT() As Point2D, ByRef InLength As Integer, ByVal Nix As Integer, ByVal Niy As Integer, ByVal BordoX As Integer, ByVal BordoY As Integer)
        Dim I As Integer, OutLength As Integer = -1, Xi As Integer, Yi As Integer, Xo As Integer, Yo As Integer

        'start with the last vertex in inPts
        Xi = INP(InLength).X
        Yi = INP(InLength).Y
        'for each point in INP
        For I = 0 To InLength
            ' Xi and Yi hold the previous vertex and start from the last one, so the edge that
            ' closes the polygon is clipped too.
            Xo = INP(I).X
            Yo = INP(I).Y
            ' Inside to inside emits the current point. Outside to inside emits the crossing, then
            ' the point. Inside to outside emits only the crossing, and outside to outside emits
            ' nothing.
            If Nix * (Xo - BordoX) <= 0 And Niy * (Yo - BordoY) <= 0 Then
                If Nix * (Xi - BordoX) <= 0 And Niy * (Yi - BordoY) <= 0 Then
                    OutLength = OutLength + 1
                    OUT(OutLength).X = Xo
                    OUT(OutLength).Y = Yo
                Else
                    Intersect(OUT, Xi, Yi, Xo, Yo, Nix, Niy, BordoX, BordoY, OutLength)
                    OutLength = OutLength + 1
                    OUT(OutLength).X = Xo
                    OUT(OutLength).Y = Yo
                End If
            ElseIf Nix * (Xi - BordoX) <= 0 And Niy * (Yi - BordoY) <= 0 Then
                Intersect(OUT, Xi, Yi, Xo, Yo, Nix, Niy, BordoX, BordoY, OutLength)
            End If
            Xi = Xo
            Yi = Yo
        Next I

        ' The whole buffer is copied back, so only entries 0 to InLength are meaningful
        ' afterwards.
        OUT.CopyTo(INP, 0)
        InLength = OutLength
    End Sub

    ''' <summary>
    ''' Writes the crossing with the edge at slot Punti+1 and advances Punti. For the edge y=10, the
    ''' segment (0,0)-(10,20) gives X = 0 + 10/20*10 = 5.
    ''' </summary>
    Private Sub Intersect(ByRef OUT() As Point2D, ByVal X1 As Integer, ByVal Y1 As Integer, ByVal X2 As Integer, ByVal Y2 As Integer, ByVal Nix As Integer, ByVal Niy As Integer, ByVal BordoX As Integer, ByVal BordoY As Integer, ByRef Punti As Integer)
        Punti = Punti + 1
        Dim Dx As Single, Dy As Single
        Dy = Y2 - Y1
        Dx = X2 - X1
        If Niy <> 0 Then
            If Dy Then
                OUT(Punti).X = X1 + (BordoY - Y1) / Dy * Dx
            Else
                OUT(Punti).X = Y1
            End If
        Else
            OUT(Punti).X = BordoX
        End If
        If Nix <> 0 Then
            If Dx Then
                OUT(Punti).Y = Y1 + (BordoX - X1) / Dx * Dy
            Else
                OUT(Punti).Y = X1
            End If
        Else
            OUT(Punti).Y = BordoY
        End If
    End Sub

    ' Short cut method to easily obtain a rectangle and use the important methods of this property:
    '     rectangle.Contains
    '     rectangle.IntersectsWith
    ' Function Description:
    '     This Function obtains a rectangle which represents the area described in the current
    '     ClipArea structure. It equals
    '     New Rectangle(Left, Top, Right - Left, Down - Top)
    Public Function ToRectange() As System.Drawing.Rectangle
        ' Rectangle.Contains excludes x = Right and y = Down, while PolyClip keeps points on those
        ' edges.
        Dim rectangle As New System.Drawing.Rectangle(Left, Top, Right - Left, Down - Top)
        Return rectangle
    End Function

    ' Short cut method to obtain a region and use the important methods of this property:
    '     region.Translate
    '     region.Intersect
    ' Function Description:
    '     This Function obtains a region which represents the area described in the current
    '     ClipArea structure. It equals
    '     Dim rectangle As New Rectangle(Left, Top, Right - Left, Down - Top)
    '     region = New Region(rectangle)
    Public Function ToRegion() As System.Drawing.Region
        ' Each call creates a new Region, which is disposable and belongs to the caller.
        Dim rectangle As New System.Drawing.Rectangle(Left, Top, Right - Left, Down - Top)
        Dim region As New System.Drawing.Region(rectangle)
        Return region
    End Function
End Structure
