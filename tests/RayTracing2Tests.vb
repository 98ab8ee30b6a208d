''' <summary>
''' Checks RayTracing2 against RayTracing3 and steps its shown window through its stages. The theory
''' paints one scene in both windows and compares a single pixel within 3 per channel.
''' </summary>
Public Class RayTracing2Tests
    <Theory>
    <InlineData("SA.txt", 470, 250)>
    <InlineData("VB11.txt", 480, 260)>
    Public Sub AndGroupCutsMatchRayTracing3(file As String, x As Integer, y As Integer)
        ' SA's sphere with a box taken out, at the cut face; VB11's cone between its two planes.
        Dim third = Titled("RayTracing3")
        Pick(third, file)
        ' RayTracing3's pixel serves as the expected colour.
        Dim expected = Paint(third).GetPixel(x, y)
        Dim second = Titled("RayTracing2")
        Pick(second, file)
        AssertColour(expected.R, expected.G, expected.B, Paint(second).GetPixel(x, y))
    End Sub

    <Fact>
    Public Sub EachPaintOfTheShownWindowMovesOneStep()
        Dim window As New RayTracing2()
        window.Show()
        Dim shown = Date.Now
        ' Lets the shown window paint itself until its prompt stands.
        While Date.Now - shown < TimeSpan.FromSeconds(2)
            Application.DoEvents()
        End While
        Assert.Equal("タイトル画面実行ＯＫ？", Status(window))
        Dim start = CType(window.Controls("MenuStrip1"), MenuStrip).Items("JobStart")
        ' Each menu click advances the status exactly one stage.
        start.PerformClick()
        Assert.Equal("タイトル画面完了", Status(window))
        start.PerformClick()
        Assert.Equal("演算・表示完了", Status(window))
        window.Close()
    End Sub
End Class
