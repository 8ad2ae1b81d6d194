' Wraps a panel object and forwards its flags, view mode and type, and returns the top and current
' files, folder contents, selection, columns and order as wrapper objects. Each getter builds a
' new wrapper around what the held object returns, so two reads never share a wrapper instance.
' Each setter unwraps the given wrapper through _genuine, so a Nothing argument throws.
Imports System.Runtime.Remoting
Public Class IPanel
    Private genuine As Object
    Public Sub New(ByVal __IPanel As Object)
        Me.genuine = __IPanel
    End Sub
    Public Overridable ReadOnly Property _genuine() As Object
        Get
            Return Me.genuine
        End Get
    End Property
    Public Overridable Property IsPlugin() As Boolean
        Get
            Return CType(Me.genuine.IsPlugin, Boolean)
        End Get
        Set(ByVal value As Boolean)
            Me.genuine.IsPlugin = value
        End Set
    End Property
    Public Overridable Property IsVisible() As Boolean
        Get
            Return CType(Me.genuine.IsVisible, Boolean)
        End Get
        Set(ByVal value As Boolean)
            Me.genuine.IsVisible = value
        End Set
    End Property
    Public Overridable Property IsActive() As Boolean
        Get
            Return CType(Me.genuine.IsActive, Boolean)
        End Get
        Set(ByVal value As Boolean)
            Me.genuine.IsActive = value
        End Set
    End Property
    Public Overridable Property Top() As IFile
        Get
            ' Writes made through the returned IFile go straight to the held file object, so
            ' changing its fields does not require assigning it back through this setter.
            Return New IFile(Me.genuine.Top)
        End Get
        Set(ByVal value As IFile)
            Me.genuine.Top = value._genuine
        End Set
    End Property
    Public Overridable Property Current() As IFile
        Get
            Return New IFile(Me.genuine.Current)
        End Get
        Set(ByVal value As IFile)
            Me.genuine.Current = value._genuine
        End Set
    End Property
    Public Overridable Property ViewMode() As Integer
        Get
            ' ViewMode is converted from whatever the held object returns, so Nothing reads as 0
            ' and 2.5 reads as 2.
            Return CType(Me.genuine.ViewMode, Integer)
        End Get
        Set(ByVal value As Integer)
            Me.genuine.ViewMode = value
        End Set
    End Property
    Public Overridable Property Contents() As IFolder
        Get
            Return New IFolder(Me.genuine.Contents)
        End Get
        Set(ByVal value As IFolder)
            Me.genuine.Contents = value._genuine
        End Set
    End Property
    Public Overridable Property Selected() As IFiles
        Get
            Return New IFiles(Me.genuine.Selected)
        End Get
        Set(ByVal value As IFiles)
            Me.genuine.Selected = value._genuine
        End Set
    End Property
    Public Overridable Property Type() As IPanelType
        Get
            Return New IPanelType(Me.genuine.Type)
        End Get
        Set(ByVal value As IPanelType)
            Me.genuine.Type = value._genuine
        End Set
    End Property

    Public Overridable Property Columns() As Collection
        Get
            ' Columns is wrapped as a general Collection rather than as IColumns, so ByProperty
            ' cannot be reached through this property.
            Return New Collection(Me.genuine.Columns)
        End Get
        Set(ByVal value As Collection)
            Me.genuine.Columns = value._genuine
        End Set
    End Property
    Public Overridable Property Order() As IPropertyOrder
        Get
            ' Setting members on the returned IPropertyOrder forwards them to the object that
            ' Order returned.
            Return New IPropertyOrder(Me.genuine.Order)
        End Get
        Set(ByVal value As IPropertyOrder)
            Me.genuine.Order = value._genuine
        End Set
    End Property
End Class
