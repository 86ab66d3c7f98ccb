' Represents an element the library does not handle, marking its name and type as unsupported.
Option Strict On

Public Class SvgUnsupported
    Inherits SVGLib.SvgElement

    Public Sub New(ByVal doc As SvgDoc, ByVal sName As String)
        MyBase.New(doc)
        ' For example, sName "foo" becomes the element name "foo: unsupported!".
        Me.m_sElementName = sName & ": unsupported!"
        Me.m_ElementType = _SvgElementType.typeUnsupported
    End Sub

End Class
