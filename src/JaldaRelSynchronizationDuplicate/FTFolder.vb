''' <summary>
''' Holds a folder's entry and store identifiers together with a name, an e-mail address, an integer
''' action, a merge count and a backed flag. Every property simply reads or writes its own private
''' field, with no validation or defaults beyond the language's.
''' </summary>
Friend Class FTFolder
    Private _entryID As String
    Private _storeID As String
    Private _action As Integer
    Private _name As String
    Private _email As String
    Private _mergeCount As String
    Private _backed As Boolean


    Public Property EntryID() As String
        Get
            Return _entryID
        End Get
        Set(ByVal value As String)
            _entryID = value
        End Set
    End Property

    Public Property StoreID() As String
        Get
            Return _storeID
        End Get
        Set(ByVal value As String)
            _storeID = value
        End Set
    End Property

    Public Property Action() As Integer
        Get
            Return _action
        End Get
        Set(ByVal value As Integer)
            _action = value
        End Set
    End Property

    Public Property Name() As String
        Get
            Return _name
        End Get
        Set(ByVal value As String)
            _name = value
        End Set
    End Property

    Public Property eMail() As String
        Get
            Return _email
        End Get
        Set(ByVal value As String)
            _email = value
        End Set
    End Property

    ''' <summary>
    ''' The merge count is kept as a String, so a caller must convert it before doing arithmetic on
    ''' it.
    ''' </summary>
    Public Property MergeCount() As String
        Get
            Return _mergeCount
        End Get
        Set(ByVal value As String)
            _mergeCount = value
        End Set
    End Property

    Public Property Backed() As Boolean
        Get
            Return _backed
        End Get
        Set(ByVal value As Boolean)
            _backed = value
        End Set
    End Property

End Class
