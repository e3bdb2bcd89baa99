' Stand-in replacing the Chilkat library (not served): Xml, with only the members the program calls.
' The work is handed to System.Xml's XmlDocument; the object stands for the document's root element.
Imports System.Xml

Namespace Chilkat

    Public Class Xml
        Inherits LastErrorBase

        Private moDoc As New XmlDocument()

        Public Function LoadXml(ByVal xmlData As String) As Boolean
            Return Attempt(Sub()
                               Dim oDoc As New XmlDocument()
                               oDoc.LoadXml(xmlData)
                               moDoc = oDoc
                           End Sub)
        End Function

        Public Function AddAttribute(ByVal name As String, ByVal value As String) As Boolean
            If moDoc.DocumentElement Is Nothing Then Return False
            moDoc.DocumentElement.SetAttribute(name, value)
            Return True
        End Function

        ''' <summary>Appends a child element named tagPath holding the text content.</summary>
        Public Sub NewChild2(ByVal tagPath As String, ByVal content As String)
            If moDoc.DocumentElement Is Nothing Then Return
            Dim oChild As XmlElement = moDoc.CreateElement(tagPath)
            oChild.InnerText = content
            moDoc.DocumentElement.AppendChild(oChild)
        End Sub

        Public Function GetXml() As String
            Return moDoc.OuterXml
        End Function

        ''' <summary>Number of child elements of the root.</summary>
        Public ReadOnly Property NumChildren As Integer
            Get
                If moDoc.DocumentElement Is Nothing Then Return 0
                Return moDoc.DocumentElement.ChildNodes.OfType(Of XmlElement)().Count()
            End Get
        End Property
    End Class

End Namespace
