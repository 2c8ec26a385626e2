' Stand-in for the Redemption library: the typed items, each with the members that its callers use.

Public Class RDOAppointmentItem
    Inherits RDOMail
End Class

Public Class RDOContactItem
    Inherits RDOMail

    Private Const ContactSet As String = "{00062004-0000-0000-C000-000000000046}"

    Public Property FirstName As String
        Get
            Return Text(&H3A06001E)
        End Get
        Set(value As String)
            Fields(&H3A06001E) = value
        End Set
    End Property

    Public Property LastName As String
        Get
            Return Text(&H3A11001E)
        End Get
        Set(value As String)
            Fields(&H3A11001E) = value
        End Set
    End Property

    Public Property CompanyName As String
        Get
            Return Text(&H3A16001E)
        End Get
        Set(value As String)
            Fields(&H3A16001E) = value
        End Set
    End Property

    Public Property WebPage As String
        Get
            Return Text(&H3A51001E)
        End Get
        Set(value As String)
            Fields(&H3A51001E) = value
        End Set
    End Property

    Public Property Email1Address As String
        Get
            Return Text(Named(ContactSet, &H8083, &H1E))
        End Get
        Set(value As String)
            Fields(Named(ContactSet, &H8083, &H1E)) = value
        End Set
    End Property

    Public Property Email2Address As String
        Get
            Return Text(Named(ContactSet, &H8093, &H1E))
        End Get
        Set(value As String)
            Fields(Named(ContactSet, &H8093, &H1E)) = value
        End Set
    End Property

    Public Property Email3Address As String
        Get
            Return Text(Named(ContactSet, &H80A3, &H1E))
        End Get
        Set(value As String)
            Fields(Named(ContactSet, &H80A3, &H1E)) = value
        End Set
    End Property

    Public Property AssistantTelephoneNumber As String
        Get
            Return Text(&H3A2E001E)
        End Get
        Set(value As String)
            Fields(&H3A2E001E) = value
        End Set
    End Property

    Public Property BusinessTelephoneNumber As String
        Get
            Return Text(&H3A08001E)
        End Get
        Set(value As String)
            Fields(&H3A08001E) = value
        End Set
    End Property

    Public Property Business2TelephoneNumber As String
        Get
            Return Text(&H3A1B001E)
        End Get
        Set(value As String)
            Fields(&H3A1B001E) = value
        End Set
    End Property

    Public Property BusinessFaxNumber As String
        Get
            Return Text(&H3A24001E)
        End Get
        Set(value As String)
            Fields(&H3A24001E) = value
        End Set
    End Property

    Public Property CallbackTelephoneNumber As String
        Get
            Return Text(&H3A02001E)
        End Get
        Set(value As String)
            Fields(&H3A02001E) = value
        End Set
    End Property

    Public Property CarTelephoneNumber As String
        Get
            Return Text(&H3A1E001E)
        End Get
        Set(value As String)
            Fields(&H3A1E001E) = value
        End Set
    End Property

    Public Property CompanyMainTelephoneNumber As String
        Get
            Return Text(&H3A57001E)
        End Get
        Set(value As String)
            Fields(&H3A57001E) = value
        End Set
    End Property

    Public Property HomeTelephoneNumber As String
        Get
            Return Text(&H3A09001E)
        End Get
        Set(value As String)
            Fields(&H3A09001E) = value
        End Set
    End Property

    Public Property Home2TelephoneNumber As String
        Get
            Return Text(&H3A2F001E)
        End Get
        Set(value As String)
            Fields(&H3A2F001E) = value
        End Set
    End Property

    Public Property HomeFaxNumber As String
        Get
            Return Text(&H3A25001E)
        End Get
        Set(value As String)
            Fields(&H3A25001E) = value
        End Set
    End Property

    Public Property ISDNNumber As String
        Get
            Return Text(&H3A2D001E)
        End Get
        Set(value As String)
            Fields(&H3A2D001E) = value
        End Set
    End Property

    Public Property MobileTelephoneNumber As String
        Get
            Return Text(&H3A1C001E)
        End Get
        Set(value As String)
            Fields(&H3A1C001E) = value
        End Set
    End Property

    Public Property OtherTelephoneNumber As String
        Get
            Return Text(&H3A1F001E)
        End Get
        Set(value As String)
            Fields(&H3A1F001E) = value
        End Set
    End Property

    Public Property OtherFaxNumber As String
        Get
            Return Text(&H3A23001E)
        End Get
        Set(value As String)
            Fields(&H3A23001E) = value
        End Set
    End Property

    Public Property PagerNumber As String
        Get
            Return Text(&H3A21001E)
        End Get
        Set(value As String)
            Fields(&H3A21001E) = value
        End Set
    End Property

    Public Property PrimaryTelephoneNumber As String
        Get
            Return Text(&H3A1A001E)
        End Get
        Set(value As String)
            Fields(&H3A1A001E) = value
        End Set
    End Property

    Public Property RadioTelephoneNumber As String
        Get
            Return Text(&H3A1D001E)
        End Get
        Set(value As String)
            Fields(&H3A1D001E) = value
        End Set
    End Property

    Public Property TelexNumber As String
        Get
            Return Text(&H3A2C001E)
        End Get
        Set(value As String)
            Fields(&H3A2C001E) = value
        End Set
    End Property

    Public Property TTYTDDTelephoneNumber As String
        Get
            Return Text(&H3A4B001E)
        End Get
        Set(value As String)
            Fields(&H3A4B001E) = value
        End Set
    End Property

    ''' <summary>
    ''' Birthday through InternetFreeBusyAddress are plain members of the object in this stub. Save
    ''' keeps them through the clone, but Fields and restrictions on their tags do not see them. In
    ''' Redemption, each is read and written as a MAPI property of the message.
    ''' </summary>
    Public Property Birthday As Date = #1/1/4501#
    Public Property Anniversary As Date = #1/1/4501#
    Public Property JobTitle As String = ""
    Public Property IMAddress As String = ""
    Public Property BusinessAddress As String = ""
    Public Property HomeAddress As String = ""
    Public Property OtherAddress As String = ""
    Public Property Department As String = ""
    Public Property OfficeLocation As String = ""
    Public Property Profession As String = ""
    Public Property ManagerName As String = ""
    Public Property AssistantName As String = ""
    Public Property NickName As String = ""
    Public Property Title As String = ""
    Public Property Suffix As String = ""
    Public Property Spouse As String = ""
    Public Property InternetFreeBusyAddress As String = ""
End Class

Public Class RDOTaskItem
    Inherits RDOMail

    Public Property StartDate As Date
        Get
            Return LocalTime(Named(TaskSet, &H8104, &H40))
        End Get
        Set(value As Date)
            SetTime(Named(TaskSet, &H8104, &H40), value)
        End Set
    End Property
End Class

Public Class RDOJournalItem
    Inherits RDOMail

    Private Const JournalSet As String = "{0006200A-0000-0000-C000-000000000046}"

    Friend Overrides Function StartDurationTags() As Integer()
        Return {Named(JournalSet, &H8706, &H40), Named(JournalSet, &H8707, &H3)}
    End Function

    Public Property Type As String
        Get
            Return Text(Named(JournalSet, &H8700, &H1E))
        End Get
        Set(value As String)
            Fields(Named(JournalSet, &H8700, &H1E)) = value
        End Set
    End Property
End Class

Public Class RDOPostItem
    Inherits RDOMail
End Class

Public Class RDODistListItem
    Inherits RDOMail

    Private _members As New List(Of String)

    Friend Overrides Function Clone(folder As RDOFolder, itemID As String) As RDOMail
        Dim copy As RDODistListItem = CType(MyBase.Clone(folder, itemID), RDODistListItem)
        copy._members = New List(Of String)(_members)
        Return copy
    End Function

    ''' <summary>
    ''' Each read builds new entries that hold only the address, so changes to the returned list are
    ''' lost. Redemption returns an RDOAddressEntries collection instead.
    ''' </summary>
    Public ReadOnly Property Members As List(Of RDOAddressEntry)
        Get
            Return _members.Select(Function(a) New RDOAddressEntry With {.Address = a}).ToList()
        End Get
    End Property

    Public ReadOnly Property MemberCount As Integer
        Get
            Return _members.Count
        End Get
    End Property

    Public Sub AddMember(Address As String)
        _members.Add(Address)
    End Sub
End Class

Public Class RDOAddressEntry
    Public Property Address As String
End Class
