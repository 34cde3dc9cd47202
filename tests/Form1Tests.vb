' The jobs of Form1, run as a user runs them: a bitmap or text on the X clipboard, then a click.
Public Class Form1Tests

    ' Puts a file on the X clipboard as the given target, as a user does with xclip.
    Private Shared Sub Copy(path As String, Optional target As String = "image/bmp")
        Process.Start("sh", "-c 'xclip -selection clipboard -t " & target & " -i " & path & " >/dev/null 2>&1'").WaitForExit()
    End Sub

    ' A BMP file of the given lines of OCR-A text, black on white.
    Private Shared Function Bmp(ParamArray lines As String()) As String
        Dim path = IO.Path.GetTempFileName()
        Using font As New Font("OCRA", 36), bitmap As New Bitmap(700, 60 + 90 * lines.Length), g = Graphics.FromImage(bitmap)
            g.Clear(Color.White)
            For i = 0 To lines.Length - 1
                g.DrawString(lines(i), font, Brushes.Black, 30, 30 + 90 * i)
            Next
            bitmap.Save(path, Imaging.ImageFormat.Bmp)
        End Using
        Return path
    End Function

    ' Clicks "Past and Recognize!" on the program's Form1 and gives back the text of each message box.
    Private Shared Function Click() As List(Of String)
        Dim texts As New List(Of String)
        Dim timer As New Timer With {.Interval = 200}
        AddHandler timer.Tick, Sub()
                                   For Each box In Application.OpenForms.Cast(Of Form).Where(Function(f) f.GetType().Name = "MessageBoxForm").ToList()
                                       texts.Add(box.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(box))
                                       box.Close()
                                   Next
                               End Sub
        Using form As New Form1
            form.Show()
            timer.Start()
            CType(form.Controls("Button1"), Button).PerformClick()
            timer.Stop()
        End Using
        Return texts
    End Function

    <Fact>
    Public Sub OpensWithItsButton()
        Using form As New Form1
            form.Show()
            Assert.Equal("OCRA Demo", form.Text)
            Assert.Equal("Past and Recognize!", form.Controls("Button1").Text)
        End Using
    End Sub

    <Fact>
    Public Sub TextOnTheClipboardIsNoBitmap()
        Dim path = IO.Path.GetTempFileName()
        IO.File.WriteAllText(path, "HELLO")
        Copy(path, "UTF8_STRING")
        Assert.Equal({"No BMP in clipboard !"}, Click())
    End Sub

    <Fact>
    Public Sub RecognizesEachLineWithItsLowestConfidence()
        Copy(Bmp("HELLO 123", "OCRA DEMO"))
        Dim texts = Click(), lines = {"HELLO123", "OCRADEMO"}
        Assert.Equal(2, texts.Count)
        For i = 0 To 1
            Dim parts = texts(i).Split(vbCr)
            Assert.Equal({"Codeline # " & i, "Recognized data: " & lines(i)}, parts.Take(2))
            Assert.InRange(CSng(parts(2).Replace("Min confidence: ", "").TrimEnd("%"c)), 0, 100)
        Next
    End Sub

    <Fact>
    Public Sub BlankBitmapHasNoCodelines()
        Copy(Bmp())
        Assert.Equal({"No codelines recognized !"}, Click())
    End Sub

    <Fact>
    Public Sub UnreadableBitmapGivesTheEngineError()
        ' A BMP of 100 by 100 pixels of 24 bits whose pixels are missing.
        Dim bmp(53) As Byte
        bmp(0) = AscW("B") : bmp(1) = AscW("M") : bmp(14) = 40 : bmp(18) = 100 : bmp(22) = 100 : bmp(26) = 1 : bmp(28) = 24
        Dim path = IO.Path.GetTempFileName()
        IO.File.WriteAllBytes(path, bmp)
        Copy(path)
        Assert.Equal({"Error -4", "No codelines recognized !"}, Click())
    End Sub
End Class
