''' <summary>
''' Wraps a host list of files, such as a panel's selection.
''' </summary>
Public Class IFiles
    Private genuine As Object
    Public Sub New(ByVal __IFiles As Object)
        Me.genuine = __IFiles
    End Sub
    Public Overridable ReadOnly Property _genuine() As Object
        Get
            Return Me.genuine
        End Get
    End Property
    Public Overridable ReadOnly Property Size() As Integer
        Get
            Return CType(Me.genuine.Size, Integer)
        End Get
    End Property
    ''' <summary>
    ''' Each read wraps the host item at Index in a new IFile.
    ''' </summary>
    Public Overridable ReadOnly Property Item(ByVal Index As Integer) As IFile
        Get
            Return New IFile(Me.genuine.Item(Index))
        End Get
    End Property
End Class
