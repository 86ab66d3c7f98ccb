' Makes an SvgDoc and an SvgUnsupported element and prints its name and type.
Module Program

    Sub Main()
        Dim element As New SVGLib.SvgUnsupported(New SVGLib.SvgDoc(), "foreignObject")
        Console.WriteLine(element.ElementName)
        Console.WriteLine(element.ElementType.ToString())
    End Sub

End Module
