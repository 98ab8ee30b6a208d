Public Class ViewTests
    <Theory>
    <InlineData("RayTracing3")>
    <InlineData("RayTracing4")>
    <InlineData("RayTracing5")>
    Public Sub ButtonTurnsAndRaisesTheEye(name As String)
        Dim window = Titled(name)
        Pick(window, "VB01.txt")
        Paint(window)
        window.Controls("TextBox3").Text = "90"
        window.Controls("TextBox4").Text = "30"
        Click(window.Controls("Button1"))
        Dim image = Paint(window)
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
        window.Controls("TextBox3").Text = "-180"
        window.Controls("TextBox4").Text = "50"
        Click(window.Controls("Button1"))
        Dim limit = Paint(window)
        window.Controls("TextBox3").Text = "-400"
        window.Controls("TextBox4").Text = "90"
        Click(window.Controls("Button1"))
        Assert.Equal(0, Differences(limit, Paint(window)))
    End Sub
End Class
