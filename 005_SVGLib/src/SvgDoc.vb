' The SVG document that elements belong to.
Public Class SvgDoc

End Class
