Imports System.IO

Public Class ScreenTests
    ''' <summary>
    ''' Polls with Pump until the screen box holds an image object other than the one it had on
    ''' entry, so every call returns a newly delivered frame rather than the current one.
    ''' </summary>
    Private Shared Function NextFrame(rat As frmRAT) As Bitmap
        Dim last = rat.pbUnitScreen.BackgroundImage
        Assert.True(Pump(Function() rat.pbUnitScreen.BackgroundImage IsNot Nothing AndAlso rat.pbUnitScreen.BackgroundImage IsNot last))
        Return rat.pbUnitScreen.BackgroundImage
    End Function

    <Fact>
    Sub AFrameShowsAsTheInstrumentDrewIt()
        Reset()
        Dim rat = OpenRat()
        Dim frame = NextFrame(rat)
        Dim drawn = Instrument.DrawScreen()
        ' Compares every seventh pixel of rows 100 to 599 and columns 0 to 799 against a frame the
        ' instrument draws directly.
        For y = 100 To 599 Step 7
            For x = 0 To 799 Step 7
                Assert.Equal(drawn.GetPixel(x, y).ToArgb, frame.GetPixel(x, y).ToArgb)
            Next
        Next
        Assert.EndsWith(" s", rat.lblTimer.Text)
        Assert.EndsWith("%", rat.lblCompression.Text)
        ' The frame that a new one replaces is released, and an empty reply does not stop refreshing.
        Instrument.EmptyScreens = 1
        NextFrame(rat)
        Assert.Equal(0, Instrument.EmptyScreens)
        ' Reading Width on a disposed Bitmap throws ArgumentException, which is how the release of
        ' the replaced frame is detected.
        Assert.Throws(Of ArgumentException)(Function() frame.Width)
        CloseRat(rat)
    End Sub

    <Fact>
    Sub CtrlPageUpShowsGreyAndCtrlPageDownColour()
        Reset()
        Dim rat = OpenRat()
        Raise(rat, "OnKeyDown", New KeyEventArgs(Keys.PageUp Or Keys.Control))
        Dim frame = NextFrame(rat)
        Assert.Equal(Color.FromArgb(127, 127, 127).ToArgb, frame.GetPixel(10, 300).ToArgb)
        Assert.Equal(Color.FromArgb(255, 255, 255).ToArgb, frame.GetPixel(80, 585).ToArgb)
        Raise(rat, "OnKeyDown", New KeyEventArgs(Keys.PageDown Or Keys.Control))
        frame = NextFrame(rat)
        Assert.Equal(Color.FromArgb(0, 0, 127).ToArgb, frame.GetPixel(10, 300).ToArgb)
        CloseRat(rat)
    End Sub

    <Fact>
    Sub CaptureRemoteScreenWritesTheFileAndTheClipboard()
        Reset()
        Assert.True(Connect2Device())
        Dim folder = Path.Combine(Path.GetTempPath, Guid.NewGuid.ToString)
        Dim file = Path.Combine(folder, "screen.png")
        Clipboard.Clear()
        ' The target folder is a fresh GUID path that does not exist yet, so the capture must
        ' create it before writing the PNG; the folder is removed recursively afterwards.
        CaptureRemoteScreen(file, False, True)
        Using shot As New Bitmap(file)
            Assert.Equal(New Size(799, 599), shot.Size)
        End Using
        Assert.True(Clipboard.ContainsImage)
        Directory.Delete(folder, True)
    End Sub

    <Fact>
    Sub FindColorBordersCropsToTheBoxOrKeepsTheWholeImage()
        Dim source As New Bitmap(200, 150)
        Using g = Graphics.FromImage(source)
            g.Clear(Color.White)
            ' While the image is all white and has no teal pixel, the whole image bounds come
            ' back.
            Assert.Equal(New Rectangle(0, 0, 200, 150), FindColorBorders(source, Color.FromArgb(192, 192, 192), Color.FromArgb(0, 128, 128)))
            g.DrawRectangle(New Pen(Color.FromArgb(0, 128, 128), 2), 41, 31, 100, 80)
        End Using
        ' The 2-pixel pen centred on the outline at 41,31 reaches back to column 40 and row 30,
        ' where the expected box begins.
        Assert.Equal(New Rectangle(40, 30, 101, 81), FindColorBorders(source, Color.FromArgb(192, 192, 192), Color.FromArgb(0, 128, 128)))
    End Sub
End Class
