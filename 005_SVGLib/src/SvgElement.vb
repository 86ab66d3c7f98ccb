' 0 is left to an element whose type is not set.
Public Enum _SvgElementType
    typeUnsupported = 1
End Enum

' Base of every element of an SvgDoc: keeps its document, name and type.
Public Class SvgElement

    Protected m_doc As SvgDoc
    Protected m_sElementName As String
    Protected m_ElementType As _SvgElementType

    Public Sub New(ByVal doc As SvgDoc)
        m_doc = doc
    End Sub

    Public ReadOnly Property ElementName() As String
        Get
            Return m_sElementName
        End Get
    End Property

    Public ReadOnly Property ElementType() As _SvgElementType
        Get
            Return m_ElementType
        End Get
    End Property

End Class
