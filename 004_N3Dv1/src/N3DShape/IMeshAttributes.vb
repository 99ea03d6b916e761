Namespace N3DShape
    ''' <summary>
    ''' Both counts are read-only, so only the implementing instance supplies them.
    ''' </summary>
    Public Interface IMeshAttributes
        ' Conteo de poligonos de la instancia 
        ReadOnly Property PoligonsCount() As Integer

        ' Conteo de vertices de la instancia 
        ReadOnly Property VerticesCount() As Integer

    End Interface

End Namespace
