' Supplies property-grid file-name editors, each overriding InitializeDialog so the open-file
' dialog it shows lists only one group of file types.
Imports System.Drawing.Design
Imports System.Windows.Forms.Design

Namespace AttributeEditors
    Public Class FileNameEditorBMP
        Inherits FileNameEditor

        Protected Overrides Sub InitializeDialog(ByVal openFileDialog As OpenFileDialog)
            ' Filter alternates display text and semicolon-separated patterns, split by bars; the
            ' first pair, combining every listed image type, is the one the dialog selects first.
            openFileDialog.Filter = "Image Files(*.BMP;*.JPG;*.GIF;*.HDR)|*.BMP;*.JPG;*.JPEG;*.GIF;*.HDR|Bitmap (*.BMP)|*.BMP|jpeg (*.JPG;*.JPEG)|*.JPG;*.JPEG|GIF (*.GIF)|*.GIF|High Dinamic Range (*.HDR)|*.HDR"
        End Sub
    End Class

    Public Class FileNameEditorPLY
        Inherits FileNameEditor

        Protected Overrides Sub InitializeDialog(ByVal openFileDialog As OpenFileDialog)
            openFileDialog.Filter = "PLY (*.PLY)|*.PLY"
        End Sub
    End Class

    Public Class FileNameEditorPTS
        Inherits FileNameEditor

        Protected Overrides Sub InitializeDialog(ByVal openFileDialog As OpenFileDialog)
            openFileDialog.Filter = "Nurbs (*.PTS)|*.PTS"
        End Sub
    End Class

    Public Class FileNameEditorNO2
        Inherits FileNameEditor

        Protected Overrides Sub InitializeDialog(ByVal openFileDialog As OpenFileDialog)
            ' Both extensions share one entry, so either kind of file can be picked without
            ' switching filters.
            openFileDialog.Filter = "Now3D (*.NO2;*.NS2)|*.NO2;*.NS2"
        End Sub
    End Class

End Namespace
