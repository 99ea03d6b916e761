Namespace N3DDrawing
Partial Public Class HDR

    ''' <summary>
    ''' Reads a Radiance RGBE picture: the "#?" signature, header lines up to an empty one, the
    ''' resolution line, then one run-length scanline per row through ScanLine_Reader. A "-Y"
    ''' resolution stores the top row first and a "-X" one stores each row right to left; both
    ''' become the flips that GetValue applies.
    ''' </summary>
    Private Sub LoadPicturePriv(ByVal strFileName As String)
        Dim v_File As N3DFile.N3DFileBinaryReader = Nothing
        Try
            Me.m_HDRLoading = True
            Me.g_bEnd = False
            v_File = N3DFile.FileManager.OpenBinaryFile(strFileName, N3DFile.BinaryType.bin_little)

            If Not Me.ReadHeaderLine(v_File).StartsWith("#?") Then Throw New Exception("The file is not a Radiance picture.")
            Dim strLine As String
            Do
                strLine = Me.ReadHeaderLine(v_File)
                If strLine.StartsWith("FORMAT=") AndAlso strLine <> "FORMAT=32-bit_rle_rgbe" Then Throw New Exception("Format " & strLine.Substring(7) & " not supported.")
            Loop Until strLine = ""

            Dim arResolution() As String = Split(Me.ReadHeaderLine(v_File), " ")
            If arResolution.Length <> 4 OrElse Array.IndexOf(Me.m_arTest, arResolution(0)) > 1 OrElse Array.IndexOf(Me.m_arTest, arResolution(2)) < 2 Then
                Throw New Exception("Resolution line not supported.")
            End If
            Me.m_Flip = New Flip3D(arResolution(2) = "-X", arResolution(0) = "-Y", False)
            Me.m_PicSize = New Size(CInt(arResolution(3)), CInt(arResolution(1)))
            RaiseEvent OnHeaderLoaded(Me.m_PicSize)

            ReDim Me.m_arHDR(Me.m_PicSize.Width - 1, Me.m_PicSize.Height - 1, 3)
            For Y As Integer = 0 To Me.m_PicSize.Height - 1
                If Not Me.ScanLine_Reader(v_File, Y) Then Throw New Exception("Scanline " & Y & " not valid.")
                If Me.g_bEnd Or Me.m_HDRReLoading Then Exit For
            Next

            Me.m_strFileLoaded = strFileName
        Finally
            If v_File IsNot Nothing Then v_File.Dispose()
            Me.m_HDRLoading = False
            Me.g_bEnd = True
        End Try
    End Sub

    ''' <summary>
    ''' One header line without its line feed. A header longer than m_cstMaxHeaderLenght bytes is
    ''' refused.
    ''' </summary>
    Private Function ReadHeaderLine(ByVal v_File As N3DFile.N3DFileBinaryReader) As String
        Dim sbLine As New System.Text.StringBuilder
        Dim bChar As Byte = v_File.getBinaryChar()
        Do While bChar <> 10
            If v_File.ByteIndex > m_cstMaxHeaderLenght Then Throw New Exception("Header too long.")
            sbLine.Append(Chr(bChar))
            bChar = v_File.getBinaryChar()
        Loop
        Return sbLine.ToString
    End Function

End Class
End Namespace
