''' <summary>
''' Module-wide viewer handle for run-time use, starting at -1.
''' </summary>
Module modControls
    Public g_N3DViewerHandleForRunTime As Integer = -1
End Module
