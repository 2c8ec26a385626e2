' Stand-in for the Redemption library: an item of the in-memory mailbox. An object keeps its own
' changes until Save writes them to the store; objects opened afterwards see only what was saved.

Public Class RDOMail
    ''' <summary>Properties that callers name by tag (or named-property tag), keyed by that tag.</summary>
    Private _props As New Dictionary(Of Integer, Object)
    Private _attachments As New List(Of RDOAttachment)
    Private _recurrence As RDORecurrencePattern

    Public ReadOnly Property EntryID As String
    Public ReadOnly Property Parent As RDOFolder

    ''' <summary>A new, unsaved item of the type that fits the message class.</summary>
    Friend Shared Function Create(messageClass As String, folder As RDOFolder) As RDOMail
        Dim item As RDOMail
        Select Case messageClass
            Case "IPM.Appointment" : item = New RDOAppointmentItem()
            Case "IPM.Contact" : item = New RDOContactItem()
            Case "IPM.Task" : item = New RDOTaskItem()
            Case "IPM.Activity" : item = New RDOJournalItem()
            Case "IPM.Post" : item = New RDOPostItem()
            Case "IPM.DistList" : item = New RDODistListItem()
            Case Else : item = New RDOMail()
        End Select
        item.MessageClass = messageClass
        item._Parent = folder
        Return item
    End Function

    ''' <summary>A copy of this item in folder, under itemID, or under the same EntryID when itemID is Nothing.</summary>
    Friend Overridable Function Clone(folder As RDOFolder, itemID As String) As RDOMail
        Dim copy As RDOMail = CType(MemberwiseClone(), RDOMail)
        copy._props = New Dictionary(Of Integer, Object)(_props)
        copy._attachments = _attachments.Select(Function(a) a.Clone()).ToList()
        If _recurrence IsNot Nothing Then copy._recurrence = _recurrence.Clone()
        copy._Parent = folder
        If itemID IsNot Nothing Then copy._EntryID = itemID
        Return copy
    End Function

    Public Property Fields(PropTag As Integer) As Object
        Get
            Dim value As Object = Nothing
            _props.TryGetValue(PropTag, value)
            Return value
        End Get
        Set(value As Object)
            If value Is Nothing Then _props.Remove(PropTag) Else _props(PropTag) = value
        End Set
    End Property

    Public Function GetIDsFromNames(GUID As String, ID As Object) As Integer
        Return Parent.Store.NamedTag(GUID, ID)
    End Function

    ''' <summary>
    ''' Gives this RDOMail itself, unlike Redemption, where MAPIOBJECT is the item's underlying MAPI
    ''' IMessage.
    ''' </summary>
    Public ReadOnly Property MAPIOBJECT As Object
        Get
            Return Me
        End Get
    End Property

    Public ReadOnly Property Attachments As RDOAttachments
        Get
            Return New RDOAttachments(_attachments)
        End Get
    End Property

    ''' <summary>Writes this object's changes to the store; a new item enters its folder here.</summary>
    Public Sub Save()
        LastModificationTime = Now
        If _EntryID Is Nothing Then _EntryID = RDOStore.NewEntryID()
        Dim index As Integer = Parent.IndexOf(_EntryID)
        If index < 0 Then Parent.Messages.Add(Clone(Parent, Nothing)) Else Parent.Messages(index) = Clone(Parent, Nothing)
    End Sub

    Public Sub Delete()
        Dim index As Integer = Parent.IndexOf(_EntryID)
        If index < 0 Then Throw New Runtime.InteropServices.COMException("The item does not exist in the store")
        Parent.Messages.RemoveAt(index)
    End Sub

    ''' <summary>Copies the saved item into Folder under a new EntryID and returns the copy.</summary>
    Public Function CopyTo(Folder As RDOFolder) As RDOMail
        Dim index As Integer = Parent.IndexOf(_EntryID)
        Dim copy As RDOMail = If(index < 0, Me, Parent.Messages(index)).Clone(Folder, RDOStore.NewEntryID())
        Folder.Messages.Add(copy)
        Return copy.Clone(Folder, Nothing)
    End Function

    ''' <summary>Returns the item in its new folder, under a new EntryID.</summary>
    Public Function Move(DestFolder As RDOFolder) As RDOMail
        Dim moved As RDOMail = CopyTo(DestFolder)
        Delete()
        Return moved
    End Function

    Friend Function Text(tag As Integer) As String
        Return If(CStr(Fields(tag)), "")
    End Function

    ''' <summary>Times are kept in UTC; 1/1/4501 stands for no date, as in Outlook.</summary>
    Friend Function LocalTime(tag As Integer) As Date
        Dim value As Object = Fields(tag)
        Return If(value Is Nothing, #1/1/4501#, CDate(value).ToLocalTime())
    End Function

    Friend Sub SetTime(tag As Integer, value As Date)
        Fields(tag) = If(value = #1/1/4501#, Nothing, CObj(value.ToUniversalTime()))
    End Sub

    Friend Const AppointmentSet As String = "{00062002-0000-0000-C000-000000000046}"
    Friend Const TaskSet As String = "{00062003-0000-0000-C000-000000000046}"

    ''' <summary>The tags of Start and Duration: an appointment's unless the item type has its own.</summary>
    Friend Overridable Function StartDurationTags() As Integer()
        Return {Named(AppointmentSet, &H820D, &H40), Named(AppointmentSet, &H8213, &H3)}
    End Function

    Public Function GetRecurrencePattern() As RDORecurrencePattern
        If _recurrence Is Nothing Then _recurrence = New RDORecurrencePattern()
        Return _recurrence
    End Function

    Friend Function Named(PropSet As String, ID As Integer, PropType As Integer) As Integer
        Return GetIDsFromNames(PropSet, ID) + PropType
    End Function

    Public Property Subject As String
        Get
            Return Text(&H37001E)
        End Get
        Set(value As String)
            Fields(&H37001E) = value
        End Set
    End Property

    Public Property MessageClass As String
        Get
            Return Text(&H1A001E)
        End Get
        Set(value As String)
            Fields(&H1A001E) = value
        End Set
    End Property

    Public Property Body As String
        Get
            Return Text(&H1000001E)
        End Get
        Set(value As String)
            Fields(&H1000001E) = value
        End Set
    End Property

    Public Property [To] As String
        Get
            Return Text(&HE04001E)
        End Get
        Set(value As String)
            Fields(&HE04001E) = value
        End Set
    End Property

    Public Property CC As String
        Get
            Return Text(&HE03001E)
        End Get
        Set(value As String)
            Fields(&HE03001E) = value
        End Set
    End Property

    Public Property SenderEmailAddress As String
        Get
            Return Text(&HC1F001E)
        End Get
        Set(value As String)
            Fields(&HC1F001E) = value
        End Set
    End Property

    Public Property ReceivedTime As Date
        Get
            Return LocalTime(&HE060040)
        End Get
        Set(value As Date)
            SetTime(&HE060040, value)
        End Set
    End Property

    Public Property SentOn As Date
        Get
            Return LocalTime(&H390040)
        End Get
        Set(value As Date)
            SetTime(&H390040, value)
        End Set
    End Property

    Public Property Start As Date
        Get
            Return LocalTime(StartDurationTags()(0))
        End Get
        Set(value As Date)
            SetTime(StartDurationTags()(0), value)
        End Set
    End Property

    Public Property Duration As Integer
        Get
            Return Fields(StartDurationTags()(1))
        End Get
        Set(value As Integer)
            Fields(StartDurationTags()(1)) = value
        End Set
    End Property

    Public Property DueDate As Date
        Get
            Return LocalTime(Named(TaskSet, &H8105, &H40))
        End Get
        Set(value As Date)
            SetTime(Named(TaskSet, &H8105, &H40), value)
        End Set
    End Property

    ''' <summary>
    ''' From here down the properties are plain members of the object. Save keeps them through the
    ''' clone, but Fields and restrictions do not see them, unlike Redemption, where each is a MAPI
    ''' property of the message.
    ''' </summary>
    Public Property LastModificationTime As Date
    Public Property UnRead As Boolean
    Public Property Sent As Boolean
    Public Property BodyFormat As Integer
    Public Property Categories As String = ""
    Public Property Companies As String = ""
    Public Property ConversationTopic As String = ""
    Public Property Sensitivity As Integer
    Public Property Importance As Integer = 1
    Public Property FlagStatus As Integer
    Public Property Location As String = ""
    Public Property RequiredAttendees As String = ""
    Public Property OptionalAttendees As String = ""
    Public Property ReminderSet As Boolean
    Public Property ReminderTime As Date = #1/1/4501#
    Public Property Status As Integer
    Public Property PercentComplete As Integer
    Public Property Owner As String = ""
    Public Property DateCompleted As Date = #1/1/4501#
    Public Property TotalWork As Integer
    Public Property ActualWork As Integer
    Public Property Mileage As String = ""
    Public Property BillingInformation As String = ""
End Class
