Public Class SvgUnsupportedTests

    <Fact>
    Public Sub UnsupportedElementIsMarkedInNameAndType()
        Dim element As New SVGLib.SvgUnsupported(New SVGLib.SvgDoc(), "foreignObject")

        Assert.Equal("foreignObject: unsupported!", element.ElementName)
        Assert.Equal(SVGLib._SvgElementType.typeUnsupported, element.ElementType)
    End Sub

End Class
