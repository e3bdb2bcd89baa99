' Defines a time zone type that adds a numeric index and a display name to its base class, plus a
' comparer for sorting these zones. One constructor takes only the standard offset and names, and
' the other also passes daylight delta, names and start and end rules to the base. ToString
' returns the display name, so a list bound to these objects shows that text. The comparer places
' null first, then orders by Index and breaks ties by DisplayName.
Imports System.runtime.serialization
Imports System.runtime.serialization.Formatters.Binary
Imports System.Windows.Forms

Namespace Support
<Serializable()> _
Public Class Win32TimeZone
    Inherits SimpleTimeZone

    Private _displayName As String

    ''' <summary>
    ''' This form builds a zone with no daylight saving rules and only the standard offset and
    ''' names.
    ''' </summary>
    Public Sub New(ByVal index As Integer, _
                   ByVal displayName As String, _
                   ByVal standardOffset As TimeSpan, _
                   ByVal standardName As String, _
                   ByVal standardAbbreviation As String)

        MyBase.New(standardOffset, standardName, standardAbbreviation)

        Me._index = index
        Me._displayName = displayName
    End Sub

    ''' <summary>
    ''' This form passes the daylight delta and the two DaylightTimeChange rules through to the base
    ''' constructor unchanged.
    ''' </summary>
    Public Sub New(ByVal index As Integer, _
                   ByVal displayName As String, _
                   ByVal standardOffset As TimeSpan, _
                   ByVal standardName As String, _
                   ByVal standardAbbreviation As String, _
                   ByVal daylightDelta As TimeSpan, _
                   ByVal daylightName As String, _
                   ByVal daylightAbbreviation As String, _
                   ByVal daylightTimeChangeStart As DaylightTimeChange, _
                   ByVal daylightTimeChangeEnd As DaylightTimeChange)

        MyBase.New(standardOffset, standardName, standardAbbreviation, daylightDelta, daylightName, daylightAbbreviation, daylightTimeChangeStart, daylightTimeChangeEnd)

        Me._index = index
        Me._displayName = displayName
    End Sub

    Public ReadOnly Property Index() As Integer
        Get
            Return Me._index
        End Get
    End Property
    Private _index As Integer

    Public ReadOnly Property DisplayName() As String
        Get
            Return Me._displayName
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return Me._displayName
    End Function
End Class

Public Class Win32TimeZoneComparer
    Implements IComparer

    Public Sub New()
    End Sub
    ''' <summary>
    ''' x and y are typed Object, so Index and DisplayName are resolved through late binding at run
    ''' time, and an object without them throws. For example, two zones that share index 4 are
    ''' ordered by a culture-sensitive comparison of their display names.
    ''' </summary>
    Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
        If x Is Nothing Then
            If y Is Nothing Then
                Return 0
            Else
                Return -1
            End If
        ElseIf y Is Nothing Then
            Return 1
        Else
            Dim result As Integer = x.Index.CompareTo(y.Index)
            If result = 0 Then
                result = String.Compare(x.DisplayName, y.DisplayName)
            End If
            Return result
        End If
    End Function
End Class
End Namespace
