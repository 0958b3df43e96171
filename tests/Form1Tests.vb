''' <summary>
''' Runs the program's two jobs under a display, in the output folder that holds back.bmp,
''' star.bmp and the native library.
''' </summary>
Public Class Form1Tests

    Public Sub New()
        Environment.CurrentDirectory = AppDomain.CurrentDomain.BaseDirectory
    End Sub

    ''' <summary>
    ''' My.MyApplication shows Form1 as its main window, and its Run returns once that window closes.
    ''' </summary>
    <Fact>
    Public Sub StartShowsForm1UntilItCloses()
        ' A failure inside the message loop then ends Run instead of waiting on a dialog.
        Application.SetUnhandledExceptionMode(UnhandledExceptionMode.ThrowException)
        Dim app = CType(Activator.CreateInstance(GetType(Form1).Assembly.GetType("_32dib32testvb.My.MyApplication")), ApplicationServices.WindowsFormsApplicationBase)
        Dim shown As Form = Nothing
        Dim closer As New Timer With {.Interval = 500, .Enabled = True}
        AddHandler closer.Tick, Sub()
                                    closer.Stop()
                                    shown = Application.OpenForms(0)
                                    Assert.True(shown.Visible)
                                    shown.Close()
                                End Sub
        app.Run(New String() {})
        Assert.IsType(Of Form1)(shown)
        Assert.True(shown.IsDisposed)
    End Sub

    ''' <summary>
    ''' Shows Form1, copies its client area off the screen and checks what Draw1 composed there.
    ''' </summary>
    <Fact>
    Public Sub PaintComposesThePicture()
        Dim back, star As Color
        Using b As New Bitmap("back.bmp"), s As New Bitmap("star.bmp")
            Assert.Equal(245, b.Height)
            back = b.GetPixel(0, 0)
            star = s.GetPixel(0, 0)
        End Using
        Using f As New Form1(), shot As New Bitmap(280, 245)
            f.Show()
            f.Refresh()
            Application.DoEvents()
            Using g = Graphics.FromImage(shot)
                g.CopyFromScreen(f.PointToScreen(Point.Empty), Point.Empty, shot.Size)
            End Using
            ' The bottom floor(245 / 10) + 1 rows are the green that Draw1 writes into the bits.
            For y = 220 To 244
                Assert.Equal(Color.Lime.ToArgb(), shot.GetPixel(10, y).ToArgb())
                Assert.Equal(Color.Lime.ToArgb(), shot.GetPixel(250, y).ToArgb())
            Next
            Assert.Equal(back.ToArgb(), shot.GetPixel(10, 219).ToArgb())
            Assert.Equal(back.ToArgb(), shot.GetPixel(20, 20).ToArgb())
            ' Below the hue rectangle the star lies half over the background itself.
            AssertNear(Blend(back, star), shot.GetPixel(150, 210))
            Assert.NotEqual(shot.GetPixel(150, 210), shot.GetPixel(150, 175))
            ' The white layer at alpha 128, away from the text and the hue rectangle.
            AssertNear(Blend(back, Color.White), shot.GetPixel(60, 145))
        End Using
    End Sub

    Private Shared Function Blend(a As Color, b As Color) As Color
        Return Color.FromArgb((CInt(a.R) + b.R) \ 2, (CInt(a.G) + b.G) \ 2, (CInt(a.B) + b.B) \ 2)
    End Function

    Private Shared Sub AssertNear(expected As Color, actual As Color)
        Assert.InRange(CInt(actual.R), expected.R - 2, expected.R + 2)
        Assert.InRange(CInt(actual.G), expected.G - 2, expected.G + 2)
        Assert.InRange(CInt(actual.B), expected.B - 2, expected.B + 2)
    End Sub

End Class
