''' <summary>
''' Wraps an object passed in at construction and forwards every Integer property read and write to
''' the member of the same name on it. The field has no declared type, so each access is resolved at
''' run time. A missing member, or a value that can't convert to Integer, fails only when that
''' property is used. The wrapper keeps no state of its own: each write goes straight to the wrapped
''' object, and _genuine hands that object back so callers can pass it on unwrapped.
''' </summary>
Public Class IDateTime
    Private genuine
    Public Sub New(ByVal __IDateTime)
        Me.genuine = __IDateTime
    End Sub
    Public Overridable ReadOnly Property _genuine()
        Get
            Return genuine
        End Get
    End Property
    Public Overridable Property Year() As Integer
        Get
            Return genuine.Year
        End Get
        Set(ByVal Value As Integer)
            genuine.Year = Value
        End Set
    End Property
    Public Overridable Property Month() As Integer
        Get
            Return genuine.Month
        End Get
        Set(ByVal Value As Integer)
            genuine.Month = Value
        End Set
    End Property
    Public Overridable Property DayOfWeek() As Integer
        Get
            Return genuine.DayOfWeek
        End Get
        Set(ByVal Value As Integer)
            genuine.DayOfWeek = Value
        End Set
    End Property
    Public Overridable Property Day() As Integer
        Get
            Return genuine.Day
        End Get
        Set(ByVal Value As Integer)
            genuine.Day = Value
        End Set
    End Property
    Public Overridable Property Hour() As Integer
        Get
            Return genuine.Hour
        End Get
        Set(ByVal Value As Integer)
            genuine.Hour = Value
        End Set
    End Property
    Public Overridable Property Minute() As Integer
        Get
            Return genuine.Minute
        End Get
        Set(ByVal Value As Integer)
            genuine.Minute = Value
        End Set
    End Property
    Public Overridable Property Second() As Integer
        Get
            Return genuine.Second
        End Get
        Set(ByVal Value As Integer)
            genuine.Second = Value
        End Set
    End Property
    Public Overridable Property Milliseconds() As Integer
        Get
            Return genuine.Milliseconds
        End Get
        Set(ByVal Value As Integer)
            genuine.Milliseconds = Value
        End Set
    End Property
End Class
