''' <summary>
''' Checks that TextAttribute.GetText gives a member's pattern, and Nothing for Custom or a value
''' outside the enum.
''' </summary>
Public Class TextAttributeTests

    <Fact>
    Public Sub GetTextGivesTheMemberPattern()
        Assert.Equal("[0-9]", Attributes.TextAttribute.GetText(InputModeType.HanNumeric))
        Assert.Null(Attributes.TextAttribute.GetText(InputModeType.Custom))
        Assert.Null(Attributes.TextAttribute.GetText(CType(99, InputModeType)))
    End Sub

End Class
