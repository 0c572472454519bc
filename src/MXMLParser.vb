Imports System.Xml

''' <summary>
''' Reads an XML document from a web address and hands back its elements in document order.
''' </summary>
Public Class MXMLParser

    Public Class Xmlnode
        Private ReadOnly ELEMENTO As XmlElement

        Public Sub New(ByVal el As XmlElement)
            ELEMENTO = el
        End Sub

        Public Function GetName() As String
            Return ELEMENTO.Name
        End Function

        Public Function GetText() As String
            Return ELEMENTO.InnerText
        End Function
    End Class

    Public Function Readhttps(ByVal url As String) As List(Of Xmlnode)
        Dim DOC As New XmlDocument
        DOC.Load(url)
        Return DOC.SelectNodes("//*").Cast(Of XmlElement)().Select(Function(el) New Xmlnode(el)).ToList()
    End Function

End Class
