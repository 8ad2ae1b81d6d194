' Wraps a panel-type object whose File, Tree, QView and Info members are read and written by name
' at run time as Long values. The wrapper adds no checks or caching, so every access goes to the
' held object.
Imports System.Runtime.Remoting
Public Class IPanelType
    Private genuine As Object
    Public Sub New(ByVal __IPanelType As Object)
        Me.genuine = __IPanelType
    End Sub
    Public Overridable ReadOnly Property _genuine() As Object
        Get
            Return Me.genuine
        End Get
    End Property
    Public Overridable Property File() As Long
        Get
            ' CType to Long accepts any numeric or numeric-string result, so a returned "2" reads
            ' as 2 and Nothing reads as 0.
            Return CType(Me.genuine.File, Long)
        End Get
        Set(ByVal value As Long)
            Me.genuine.File = value
        End Set
    End Property
    Public Overridable Property Tree() As Long
        Get
            Return CType(Me.genuine.Tree, Long)
        End Get
        Set(ByVal value As Long)
            Me.genuine.Tree = value
        End Set
    End Property
    Public Overridable Property QView() As Long
        Get
            Return CType(Me.genuine.QView, Long)
        End Get
        Set(ByVal value As Long)
            Me.genuine.QView = value
        End Set
    End Property
    Public Overridable Property Info() As Long
        Get
            Return CType(Me.genuine.Info, Long)
        End Get
        Set(ByVal value As Long)
            Me.genuine.Info = value
        End Set
    End Property
End Class
