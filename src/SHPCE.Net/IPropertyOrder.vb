' Wraps an order object that pairs a property description with a direction. Both members are read
' as fresh wrappers and written by unwrapping the given wrapper, so IPanel.Order can be edited one
' member at a time.
Imports System.Runtime.Remoting
Public Class IPropertyOrder
    Private genuine As Object
    Public Sub New(ByVal __IPropertyOrder As Object)
        Me.genuine = __IPropertyOrder
    End Sub
    Public Overridable ReadOnly Property _genuine() As Object
        Get
            Return Me.genuine
        End Get
    End Property
    Public Overridable Property [Property]() As IPropertyDescription
        Get
            Return New IPropertyDescription(Me.genuine.[Property])
        End Get
        Set(ByVal value As IPropertyDescription)
            ' Assigning Nothing throws here, because _genuine is read before the held object is
            ' touched.
            Me.genuine.[Property] = value._genuine
        End Set
    End Property
    Public Overridable Property Direction() As IDirection
        Get
            Return New IDirection(Me.genuine.Direction)
        End Get
        Set(ByVal value As IDirection)
            Me.genuine.Direction = value._genuine
        End Set
    End Property
End Class
