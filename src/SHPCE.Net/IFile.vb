' Wraps a file-system item object and gives typed access to its name and text fields, timestamps,
' size, attribute flags, parent folder and property collections. Every property reads or writes
' the member of the same name on the held object through late binding, so a misspelled member only
' fails at run time. Getters that return related objects build a fresh IFolder or Collection on
' each read. Setters pass back the wrapper's _genuine, so a Nothing argument throws
' NullReferenceException.
Imports System.Runtime.Remoting

Public Class IFile
    ''' <summary>
    ''' Held object; every member below reaches it by name, and nothing here checks it for Nothing.
    ''' </summary>
    Private genuine As Object
    Public Sub New(ByVal __IFile As Object)
        Me.genuine = __IFile
    End Sub
    Public Overridable ReadOnly Property _genuine() As Object
        Get
            Return Me.genuine
        End Get
    End Property
    Public Overridable Property Name() As String
        Get
            ' CType leaves a Nothing name as Nothing and turns a number such as 42 into the text
            ' 42.
            Return CType(Me.genuine.Name, String)
        End Get
        Set(ByVal value As String)
            Me.genuine.Name = value
        End Set
    End Property
    Public Overridable Property IsFolder() As Boolean
        Get
            ' Boolean conversion treats any nonzero number as True and zero as False, so a
            ' returned -1 or 1 both read as True.
            Return CType(Me.genuine.IsFolder, Boolean)
        End Get
        Set(ByVal value As Boolean)
            Me.genuine.IsFolder = value
        End Set
    End Property
    Public Overridable Property Description() As String
        Get
            Return CType(Me.genuine.Description, String)
        End Get
        Set(ByVal value As String)
            Me.genuine.Description = value
        End Set
    End Property
    Public Overridable Property Owner() As String
        Get
            Return CType(Me.genuine.Owner, String)
        End Get
        Set(ByVal value As String)
            Me.genuine.Owner = value
        End Set
    End Property
    Public Overridable Property AlternateName() As String
        Get
            Return CType(Me.genuine.AlternateName, String)
        End Get
        Set(ByVal value As String)
            Me.genuine.AlternateName = value
        End Set
    End Property
    Public Overridable Property CreationTime() As Date
        Get
            ' A value that is not a date, such as a string the current culture cannot parse,
            ' throws InvalidCastException here.
            Return CType(Me.genuine.CreationTime, Date)
        End Get
        Set(ByVal value As Date)
            Me.genuine.CreationTime = value
        End Set
    End Property
    Public Overridable Property LastAccessTime() As Date
        Get
            Return CType(Me.genuine.LastAccessTime, Date)
        End Get
        Set(ByVal value As Date)
            Me.genuine.LastAccessTime = value
        End Set
    End Property
    Public Overridable Property Size() As Long
        Get
            ' Long keeps values above Integer.MaxValue, such as 3000000000, intact, and a Double
            ' result is rounded to a whole number.
            Return CType(Me.genuine.Size, Long)
        End Get
        Set(ByVal value As Long)
            Me.genuine.Size = value
        End Set
    End Property
    Public Overridable Property IsReadOnly() As Boolean
        Get
            Return CType(Me.genuine.IsReadOnly, Boolean)
        End Get
        Set(ByVal value As Boolean)
            Me.genuine.IsReadOnly = value
        End Set
    End Property
    Public Overridable Property IsHidden() As Boolean
        Get
            Return CType(Me.genuine.IsHidden, Boolean)
        End Get
        Set(ByVal value As Boolean)
            Me.genuine.IsHidden = value
        End Set
    End Property
    Public Overridable Property IsVolume() As Boolean
        Get
            Return CType(Me.genuine.IsVolume, Boolean)
        End Get
        Set(ByVal value As Boolean)
            Me.genuine.IsVolume = value
        End Set
    End Property
    Public Overridable Property IsSystem() As Boolean
        Get
            Return CType(Me.genuine.IsSystem, Boolean)
        End Get
        Set(ByVal value As Boolean)
            Me.genuine.IsSystem = value
        End Set
    End Property
    ''' <summary>
    ''' isDirectory and IsFolder are separate late-bound members, and this wrapper does not keep
    ''' them in step.
    ''' </summary>
    Public Overridable Property isDirectory() As Boolean
        Get
            Return CType(Me.genuine.isDirectory, Boolean)
        End Get
        Set(ByVal value As Boolean)
            Me.genuine.isDirectory = value
        End Set
    End Property
    Public Overridable Property IsArchive() As Boolean
        Get
            Return CType(Me.genuine.IsArchive, Boolean)
        End Get
        Set(ByVal value As Boolean)
            Me.genuine.IsArchive = value
        End Set
    End Property
    Public Overridable Property IsAlias() As Boolean
        Get
            Return CType(Me.genuine.IsAlias, Boolean)
        End Get
        Set(ByVal value As Boolean)
            Me.genuine.IsAlias = value
        End Set
    End Property
    Public Overridable Property IsCompressed() As Boolean
        Get
            Return CType(Me.genuine.IsCompressed, Boolean)
        End Get
        Set(ByVal value As Boolean)
            Me.genuine.IsCompressed = value
        End Set
    End Property
    Public Overridable Property IsEncrypted() As Boolean
        Get
            Return CType(Me.genuine.IsEncrypted, Boolean)
        End Get
        Set(ByVal value As Boolean)
            Me.genuine.IsEncrypted = value
        End Set
    End Property
    Public Overridable Property Parent() As IFolder
        Get
            ' A new IFolder is built on every read, so two reads of Parent give different wrapper
            ' instances, and a Nothing parent still yields a wrapper whose members then fail.
            Return New IFolder(Me.genuine.Parent)
        End Get
        Set(ByVal value As IFolder)
            ' Only the held object is passed on; a Nothing value throws before the call is made.
            Me.genuine.Parent = value._genuine
        End Set
    End Property
    Public Overridable Property Properties() As Collection
        Get
            ' Properties and CustomProperties each wrap the returned collection object in the
            ' general Collection wrapper, and their setters send that wrapper's _genuine back.
            Return New Collection(Me.genuine.Properties)
        End Get
        Set(ByVal value As Collection)
            Me.genuine.Properties = value._genuine
        End Set
    End Property
    Public Overridable Property CustomProperties() As Collection
        Get
            Return New Collection(Me.genuine.CustomProperties)
        End Get
        Set(ByVal value As Collection)
            Me.genuine.CustomProperties = value._genuine
        End Set
    End Property
End Class
