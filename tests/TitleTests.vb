Public Class TitleTests
    <Theory>
    <InlineData("RayTracing", True)>
    <InlineData("RayTracing2", True)>
    <InlineData("RayTracing3", False)>
    <InlineData("RayTracing4", False)>
    <InlineData("RayTracing5", False)>
    Public Sub FirstPaintsDrawTheTitle(name As String, prompts As Boolean)
        Dim window = Open(name)
        If prompts Then
            Dim prompt = Paint(window)
            Assert.Equal("タイトル画面実行ＯＫ？", Status(window))
            AssertColour(255, 0, 0, prompt.GetPixel(320, 40))
        End If
        Dim title = Paint(window)
        Assert.Equal("タイトル画面完了", Status(window))
        ' The gradient's colour there is (5, 230, 70) at alpha 214, laid twice over the black box by
        ' the two one-pixel segments that meet at it.
        AssertColour(5, 224, 67, title.GetPixel(600, 470))
    End Sub
End Class
