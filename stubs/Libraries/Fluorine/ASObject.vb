' Stand-in for com.TheSilentGroup.Fluorine's ASObject (the remoting library is not served).
' A plain Hashtable: keys are case-sensitive, a missing key gives Nothing, and Newtonsoft.Json
' writes it as a JSON object because it is a dictionary.
Namespace com.TheSilentGroup.Fluorine
    Public Class ASObject
        Inherits Hashtable
    End Class
End Namespace
