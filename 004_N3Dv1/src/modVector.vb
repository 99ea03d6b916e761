''' <summary>
''' Puts ArcCos of N·V and N·L into theta_out and theta_in, then ArcCos of H·V and H·L into phi_out
''' and phi_in, where H is the normalized sum L + V.
''' </summary>
Module modVector
    Public Sub Get_ThetaPhi(ByRef N As Point3D _
                            , ByRef V As Point3D _
                            , ByRef L As Point3D _
                            , ByRef theta_in As Single _
                            , ByRef phi_in As Single _
                            , ByRef theta_out As Single _
                            , ByRef phi_out As Single)
        Dim NdV As Single = N.DOT(V)
        Dim NdL As Single = N.DOT(L)
        theta_out = CSng(ArcCos(NdV))
        theta_in = CSng(ArcCos(NdL))

        Dim H As Point3D = L + V
        H.Normalize()
        Dim HdV As Single = H.DOT(V)
        Dim HdL As Single = H.DOT(L)
        phi_out = CSng(ArcCos(HdV))
        phi_in = CSng(ArcCos(HdL))
    End Sub
End Module
