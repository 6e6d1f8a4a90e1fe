''' <summary>
''' Tests the module's helpers: number parsing, key filtering for numeric text boxes, file-size
''' text, IP address checks, and Wait4Window's return once its window hides.
''' </summary>
Public Class HelperTests
    <Fact>
    Sub NumberInputHelpers()
        ' rVal ignores the thousands separator and a trailing unit: "1,234.5" gives 1234.5 and
        ' "12V" gives 12.
        Assert.Equal(1234.5!, rVal("1,234.5"))
        Assert.Equal(12.0!, rVal("12V"))
        Assert.Equal(2.5!, MyCSng("2.5"))
        Assert.Equal(0!, MyCSng("abc"))
        Dim box As New TextBox With {.Text = "1.5"}
        ' True means the key is refused; a second "." in "1.5" is rejected. After SelectAll the
        ' key would replace the whole text, so "." is allowed.
        Assert.True(TestKey(box, "."c))
        box.SelectAll()
        Assert.False(TestKey(box, "."c))
        ' The minus sign is refused as a keystroke, but it negates the text itself.
        Assert.True(TestKey(box, "-"c))
        Assert.Equal("-1.5", box.Text)
        Assert.False(TestKey(box, "7"c))
        Assert.False(TestKey(box, ControlChars.Back))
        Assert.True(TestKey(box, "x"c))
    End Sub

    <Fact>
    Sub FileSizeAndIsValidIP()
        Assert.Equal("999 Bytes", FileSize(999))
        ' FileSize steps by 1024: 1500 / 1024 = 1.46, shown as "1.5 KB", and 2000000 / 1048576 =
        ' 1.9.
        Assert.Equal("1.5 KB", FileSize(1500))
        Assert.Equal("1.9 MB", FileSize(2000000))
        Assert.Equal("1.9 GB", FileSize(2000000000))
        Assert.False(IsValidIP(""))
        Assert.False(IsValidIP("0.0.0.0"))
        Assert.False(IsValidIP("instrument"))
        Assert.True(IsValidIP("127.0.0.1"))
    End Sub

    <Fact>
    Sub Wait4WindowReturnsWhenItsWindowHides()
        Dim window As New Form
        window.Show()
        Dim hide As New Windows.Forms.Timer With {.Interval = 300}
        AddHandler hide.Tick, Sub() window.Hide()
        hide.Start()
        Dim label As New ToolStripStatusLabel
        Dim started = Now
        Wait4Window(10, window, label)
        ' The window hides after about 300 ms, so the wait ends far short of its 10 s.
        Assert.InRange((Now - started).TotalSeconds, 0.2, 5)
        Assert.StartsWith("10 sec", label.Text)
        hide.Dispose()
        window.Dispose()
    End Sub
End Class
