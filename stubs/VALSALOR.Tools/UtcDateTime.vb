' Stand-in for the maker's VALSALOR.Tools library (not available here): only the members the
' JobServer library calls, written from its callers.

''' <summary>
''' One point in time, always held in UTC. A Date widens to it: a local time is converted, any
''' other is taken as UTC.
''' </summary>
<Serializable()>
Public Structure UtcDateTime
    Private _Value As DateTime

    ''' <summary>
    ''' The UTC time; XmlSerializer writes and reads it as the Value element.
    ''' </summary>
    Public Property Value() As DateTime
        Get
            Return _Value
        End Get
        Set(ByVal value As DateTime)
            _Value = If(value.Kind = DateTimeKind.Local, value.ToUniversalTime(), DateTime.SpecifyKind(value, DateTimeKind.Utc))
        End Set
    End Property

    Public Shared Widening Operator CType(ByVal dateTime_p As DateTime) As UtcDateTime
        Return New UtcDateTime With {.Value = dateTime_p}
    End Operator
End Structure
