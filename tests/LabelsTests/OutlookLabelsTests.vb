''' <summary>
''' Checks that three label fields, read directly, hold their expected display texts.
''' </summary>
Public Class OutlookLabelsTests
    <Fact>
    Public Sub FirstReadGivesTheLabelTexts()
        Assert.Equal("Mobile", MobileTelephoneNumber)
        Assert.Equal("E-mail 2", Email2Address)
        Assert.Equal("Business", Business)
    End Sub
End Class
