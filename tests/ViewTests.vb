Public Class ViewTests
    <Theory>
    <InlineData("RayTracing3")>
    <InlineData("RayTracing4")>
    <InlineData("RayTracing5")>
    Public Sub ButtonTurnsAndRaisesTheEye(name As String)
        Dim window = Titled(name)
        Pick(window, "VB01.txt")
        Paint(window)
        Dim image = View(window, "90", "30")
        Assert.EndsWith("VB01.txt演算・表示完了", Status(window))
        ' Turned 90 degrees about Z and raised by 30 % of the distance, the eye looks along
        ' (-0.3055, 0.7637, 0.5687) at the sphere's centre: (0, 128, 255) times 0.2 + 0.8 * 0.6514.
        AssertColour(0, 92, 184, image.GetPixel(319, 240))
        Pick(window, "VB01S.txt")
        Assert.Equal("0", window.Controls("TextBox3").Text)
        Assert.Equal("0", window.Controls("TextBox4").Text)
    End Sub

    <Theory>
    <InlineData("RayTracing3")>
    <InlineData("RayTracing4")>
    <InlineData("RayTracing5")>
    Public Sub TurnAndRaiseStopAt180DegreesAnd50Percent(name As String)
        Dim window = Titled(name)
        Pick(window, "VB11.txt")
        Paint(window)
        Dim limit = View(window, "-180", "50")
        Assert.Equal(0, Differences(limit, View(window, "-400", "90")))
    End Sub

    ' Fills the turn and raise boxes, presses 実行 and paints, as the button's own repaint does.
    Private Function View(window As Form, turn As String, raise As String) As Bitmap
        window.Controls("TextBox3").Text = turn
        window.Controls("TextBox4").Text = raise
        Click(window.Controls("Button1"))
        Return Paint(window)
    End Function
End Class
