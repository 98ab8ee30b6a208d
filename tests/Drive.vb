Imports System.Reflection

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Drives a window the way the program joins it: its Load event, its own Paint handler over a
''' 640 x 480 bitmap, its list, its viewpoint boxes and its 実行 button.
''' </summary>
Friend Module Drive
    Const Hidden As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Instance

    Function Open(name As String) As Form
        Dim window = CType(Activator.CreateInstance(GetType(RayTracing).Assembly.GetType("Sience." & name)), Form)
        GetType(Form).GetMethod("OnLoad", Hidden).Invoke(window, {EventArgs.Empty})
        Return window
    End Function

    ' Opens the window and paints until its title stands: RayTracing and RayTracing2 show their
    ' prompt first.
    Function Titled(name As String) As Form
        Dim window = Open(name)
        If name = "RayTracing" Or name = "RayTracing2" Then Paint(window)
        Paint(window)
        Return window
    End Function

    Function Paint(window As Form) As Bitmap
        Dim image As New Bitmap(640, 480)
        Using surface = Graphics.FromImage(image)
            surface.Clear(window.Controls("PictureBox1").BackColor)
            CObj(window).PictureBox1_Paint(Nothing, New PaintEventArgs(surface, New Rectangle(0, 0, 640, 480)))
        End Using
        Return image
    End Function

    Function Status(window As Form) As String
        Return window.Controls("TextBox1").Text
    End Function

    Function List(window As Form) As ListBox
        Return CType(window.Controls("ListBox1"), ListBox)
    End Function

    Sub Pick(window As Form, file As String)
        Dim items = List(window).Items
        For i = 0 To items.Count - 1
            If items(i).ToString().EndsWith(", " & file) Then List(window).SelectedIndex = i
        Next
    End Sub

    ' Writes a scene file beside the program, adds it to the list as "NN, FILE" and picks it.
    Sub Pick(window As Form, item As String, scene As String)
        IO.File.WriteAllText(item.Substring(4), scene)
        List(window).Items.Add(item)
        Pick(window, item.Substring(4))
    End Sub

    Sub Click(button As Control)
        GetType(Control).GetMethod("OnClick", Hidden).Invoke(button, {EventArgs.Empty})
    End Sub

    ' Counts the pixels that differ from the picture box's own background.
    Function Drawn(window As Form, image As Bitmap) As Integer
        Dim blank As New Bitmap(640, 480)
        Using surface = Graphics.FromImage(blank)
            surface.Clear(window.Controls("PictureBox1").BackColor)
        End Using
        Return Differences(image, blank)
    End Function

    Function Differences(first As Bitmap, second As Bitmap) As Integer
        Dim count = 0
        For x = 0 To 639
            For y = 0 To 479
                If first.GetPixel(x, y) <> second.GetPixel(x, y) Then count += 1
            Next
        Next
        Return count
    End Function

    Sub AssertColour(red As Integer, green As Integer, blue As Integer, actual As Color)
        Assert.True(Math.Abs(actual.R - red) <= 3 And Math.Abs(actual.G - green) <= 3 And Math.Abs(actual.B - blue) <= 3,
                    $"expected about ({red}, {green}, {blue}), got {actual}")
    End Sub
End Module
