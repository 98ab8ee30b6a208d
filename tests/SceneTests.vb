Public Class SceneTests
    Const Done As String = "演算・表示完了"

    <Theory>
    <InlineData("RayTracing")>
    <InlineData("RayTracing2")>
    <InlineData("RayTracing3")>
    <InlineData("RayTracing4")>
    <InlineData("RayTracing5")>
    Public Sub EveryListedSceneRenders(name As String)
        Dim window = Titled(name)
        For i = 0 To List(window).Items.Count - 1
            List(window).SelectedIndex = i
            Dim image = Paint(window)
            Assert.Equal(List(window).Text & Done, Status(window))
            Assert.True(Drawn(window, image) > 0, List(window).Text)
        Next
    End Sub

    <Theory>
    <InlineData("RayTracing")>
    <InlineData("RayTracing2")>
    <InlineData("RayTracing3")>
    <InlineData("RayTracing4")>
    <InlineData("RayTracing5")>
    Public Sub PickedSceneIsDrawn(name As String)
        Dim window = Titled(name)
        Pick(window, "VB01.txt")
        Dim image = Paint(window)
        Assert.EndsWith("VB01.txt" & Done, Status(window))
        ' The centre ray meets the sphere where its normal is the view vector (1, 0.4, 0.4), lit by
        ' (1, 1, 2): (0, 128, 255) times 0.2 + 0.8 * 0.7817.
        AssertColour(0, 106, 210, image.GetPixel(319, 240))
    End Sub

    <Theory>
    <InlineData("RayTracing")>
    <InlineData("RayTracing2")>
    <InlineData("RayTracing3")>
    <InlineData("RayTracing4")>
    <InlineData("RayTracing5")>
    Public Sub SameSceneIsNotDrawnAgain(name As String)
        Dim window = Titled(name)
        Pick(window, "RBLS01.txt")
        Paint(window)
        Dim again = Paint(window)
        Assert.Equal("違う入力を選択(反転)して下さい→", Status(window))
        Assert.Equal(0, Drawn(window, again))
    End Sub

    <Fact>
    Public Sub RayTracing5StartsFromItsFirstScene()
        Dim unpicked = Paint(Titled("RayTracing5"))
        Dim window = Titled("RayTracing5")
        Pick(window, "PLANTER.txt")
        Assert.Equal(0, Differences(unpicked, Paint(window)))
    End Sub
End Class
