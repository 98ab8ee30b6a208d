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

    ' A floor, and two spheres in one bounding sphere under a light straight overhead: the upper
    ' one, a mirror, shades the lower one and shows it, so the rays between them start inside the
    ' bound. The bounding sets follow.
    Const Spheres As String = "0, 0, 2
1, 0, 0.3
12, 6
320, 240
1
0, 0, 1, 1
5
1, 1, 0.3, 0.7, 0, 0, 0, 1, 0, 0, 0, 1, 0, 0, 1, 0, 0, 0, 60, 200, 60
3, 1, 0.2, 0.6, 0, 0, 0, 1, 0, 0, 0, 1, 1, 1, 1, 0, 0, 1, 255, 60, 60
3, 2, 0.1, 0.3, 0.7, 0, 0, 1, 0, 0, 0, 1, 0.5, 0.5, 0.5, 0, 0, 2.6, 200, 200, 255
3, 1, 0, 0, 0, 0, 0, 1, 0, 0, 0, 1, 1.6, 1.6, 1.6, 0, 0, 1.6, 0, 0, 0
-1
1, -1
2, -1
3, -1
-1
"

    <Theory>
    <InlineData("RayTracing")>
    <InlineData("RayTracing2")>
    <InlineData("RayTracing3")>
    <InlineData("RayTracing4")>
    <InlineData("RayTracing5")>
    Public Sub BoundChangesNoPixel(name As String)
        Dim window = Titled(name)
        Pick(window, "90, BOUND.txt", Spheres & "99, 1, -1" & vbLf & "4, 2, 3, -1" & vbLf & "-1")
        Dim bound = Paint(window)
        Pick(window, "91, UNBOUND.txt", Spheres & "99, 1, 2, 3, -1" & vbLf & "-1")
        Assert.Equal(0, Differences(bound, Paint(window)))
    End Sub

    <Theory>
    <InlineData("RayTracing")>
    <InlineData("RayTracing2")>
    <InlineData("RayTracing3")>
    <InlineData("RayTracing4")>
    <InlineData("RayTracing5")>
    Public Sub LightAlongACylinderPassesIt(name As String)
        Dim window = Titled(name)
        ' A floor and an upright cylinder beside the centre, under a light straight overhead.
        Pick(window, "92, POST.txt", "0, 0, 0
-1, 0, 1
10, 8
320, 240
1
0, 0, 1, 1
5
1, 1, 0.2, 0.6, 0, 0, 0, 1, 0, 0, 0, 1, 0, 0, 1, 0, 0, 0, 255, 255, 0
3, 1, 0.2, 0.6, 0, 0, 0, 1, 0, 0, 0, 1, 0.5, 0.5, 0, 0, 2, 0, 0, 128, 255
-1
1, -1
2, -1
-1
99, 1, 2, -1
-1")
        ' The floor at the centre is fully lit: (255, 255, 0) times 0.2 + 0.6.
        AssertColour(204, 204, 0, Paint(window).GetPixel(319, 240))
    End Sub

    <Fact>
    Public Sub RayTracing5StartsFromItsFirstScene()
        Dim unpicked = Paint(Titled("RayTracing5"))
        Dim window = Titled("RayTracing5")
        Pick(window, "PLANTER.txt")
        Assert.Equal(0, Differences(unpicked, Paint(window)))
    End Sub
End Class
