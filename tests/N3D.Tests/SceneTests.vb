Imports N3Dv1
Imports Xunit

Public Class SceneTests

    <Fact>
    Public Sub NewSceneHoldsItsCamera()
        Dim objScene As New Scene()
        Assert.Equal(1, objScene.Cameras.Count)
        Assert.IsAssignableFrom(Of N3DInstance.Camera)(objScene.Cameras("Camera"))
    End Sub

End Class
