''' <summary>
''' Tests Tool's helpers for byte limits, regex filtering, narrow and wide detection and conversion,
''' and walking a control tree, each on small literal inputs.
''' </summary>
Public Class ToolTests

    <Fact>
    Public Sub ShiftJisByteLimit()
        ' Each full-width katakana counts two bytes, so "アイ" is 4: within a limit of 4, over a
        ' limit of 3.
        Assert.True(Tool.IsBelowMaxByteLength("アイ", 4))
        Assert.False(Tool.IsBelowMaxByteLength("アイ", 3))
        ' Trimming keeps characters in order while they fit: ア (2) plus A (1) reaches 3, so イ is
        ' skipped.
        Assert.Equal("アA", Tool.GetMaxByteString("アイA", 3))
        Assert.Equal("アイ", Tool.GetMaxByteString("アイ", 4))
        ' A paste with no bytes left gets nothing.
        Assert.Equal("", Tool.GetMaxByteString("アイ", -2))
    End Sub

    <Fact>
    Public Sub RegexCharacterFilter()
        Assert.True(Tool.IsMatchRegexPattern("5"c, "[0-9]"))
        Assert.False(Tool.IsMatchRegexPattern("a"c, "[0-9]"))
        ' An empty pattern accepts every character, so filtering with it returns the input
        ' unchanged.
        Assert.True(Tool.IsMatchRegexPattern("a"c, ""))
        Assert.Equal("12", Tool.GetMatchRegexString("a1b2", "[0-9]"))
        Assert.Equal("a1b2", Tool.GetMatchRegexString("a1b2", ""))
    End Sub

    <Fact>
    Public Sub NarrowAndWide()
        Assert.True(Tool.IsNarrow("aｱ1"))
        Assert.False(Tool.IsNarrow("aア"))
        Assert.True(Tool.IsWide("アあ１"))
        Assert.False(Tool.IsWide("aア"))
        ' ア and あ count as wide and ｱ as narrow, and each result keeps the original order.
        Assert.Equal("aｱ1", Tool.GetNarrowString("aアｱあ1"))
        Assert.Equal("アあ", Tool.GetWideString("aアｱあ1"))
    End Sub

    <Fact>
    Public Sub Conversion()
        Assert.Equal("ａｂｃ１２３アイウ", Tool.ToWide("abc123ｱｲｳ"))
        Assert.Equal("abc123ｱｲｳ", Tool.ToNarrow("ａｂｃ１２３アイウ"))
    End Sub

    <Fact>
    Public Sub GetAllControlsIsDepthFirstWithoutTop()
        Dim top As New Panel()
        Dim group As New GroupBox()
        Dim inner As New TextBox()
        Dim label As New Label()
        group.Controls.Add(inner)
        top.Controls.Add(group)
        top.Controls.Add(label)

        ' The expected order shows a depth-first walk: group, then its child inner, then the
        ' sibling label, with top itself left out.
        Assert.Equal(New Control() {group, inner, label}, Tool.GetAllControls(top))
    End Sub

End Class
