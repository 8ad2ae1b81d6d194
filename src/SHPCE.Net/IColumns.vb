' Extends List with a column lookup: ByProperty unwraps a property description, asks the held
' collection for the matching column, and wraps the result as an IColumn.
Imports System.Runtime.Remoting
Public Class IColumns
    Inherits List
    Private genuine As Object
    Public Sub New(ByVal __IColumns As Object)
        MyBase.New(__IColumns)
        Me.genuine = __IColumns
    End Sub
    Public Overrides ReadOnly Property _genuine() As Object
        Get
            Return Me.genuine
        End Get
    End Property
    Public Overridable Function ByProperty(ByVal [Property] As IPropertyDescription) As IColumn

        ' Whatever comes back is wrapped, Nothing included.
        Return New IColumn(Me.genuine.ByProperty([Property]._genuine))
    End Function
End Class
