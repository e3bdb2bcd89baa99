' Stand-in for com.TheSilentGroup.Fluorine's StringWriterWithEncoding (the remoting library is not
' served): a StringWriter that reports the encoding it was given.
Namespace com.TheSilentGroup.Fluorine
    Public Class StringWriterWithEncoding
        Inherits StringWriter

        Private moEncoding As Encoding

        Public Sub New(sb As StringBuilder, enc As Encoding)
            MyBase.New(sb)
            moEncoding = enc
        End Sub

        Public Overrides ReadOnly Property Encoding As Encoding
            Get
                Return moEncoding
            End Get
        End Property
    End Class
End Namespace
