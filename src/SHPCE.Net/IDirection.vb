' Wraps a direction object and exposes ascending and descending as two separate Long properties,
' each read and written by name on the held object at run time.
Imports System.Runtime.Remoting
Public Class IDirection
    Private genuine As Object
    Public Sub New(ByVal __IDirection As Object)
        Me.genuine = __IDirection
    End Sub
    Public Overridable ReadOnly Property _genuine() As Object
        Get
            Return Me.genuine
        End Get
    End Property
    Public Overridable Property ascending() As Long
        Get
            ' Each read converts the late-bound result to Long: an Integer widens unchanged, while
            ' a Double such as 1.5 rounds to 2.
            Return CType(Me.genuine.ascending, Long)
        End Get
        Set(ByVal value As Long)
            Me.genuine.ascending = value
        End Set
    End Property
    Public Overridable Property descending() As Long
        Get
            Return CType(Me.genuine.descending, Long)
        End Get
        Set(ByVal value As Long)
            Me.genuine.descending = value
        End Set
    End Property
End Class
