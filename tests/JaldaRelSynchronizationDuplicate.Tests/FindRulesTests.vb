''' <summary>What makes a twin, per message class (FTLib4Dups.GetFilter through FindDuplicates).</summary>
Public Class FindRulesTests
    ''' <summary>
    ''' Fixed instant that every start, send and delivery time below is offset from. This makes each
    ''' gap between twins exact: one second, one minute, one hour or one day.
    ''' </summary>
    Private Shared ReadOnly Time As Date = #3/2/2026 9:00:00 AM#

    <Fact>
    Public Sub Appointments_MatchBySubjectOrElseDurationAndByStartWithinASecond()
        ' Reused as the received item in the next three checks, each of which changes the existing
        ' item's subject, start or duration.
        Dim appointment As Action(Of Object) = Props("Subject", "Review", "Start", Time, "Duration", 30)
        ' Counts as a twin although the subjects differ in case, the start is one second later and
        ' the durations differ. A matching subject is enough, and a one-second start gap is
        ' tolerated.
        Assert.True(FindsTwin("IPM.Appointment", appointment, Props("Subject", "REVIEW", "Start", Time.AddSeconds(1), "Duration", 60)))
        ' Starts two seconds apart are already too far, so the start tolerance lies between one
        ' and two seconds.
        Assert.False(FindsTwin("IPM.Appointment", appointment, Props("Subject", "Review", "Start", Time.AddSeconds(2))))
        Assert.False(FindsTwin("IPM.Appointment", appointment, Props("Subject", "Review 2", "Start", Time)))
        ' With no subject on the received item, the duration decides instead: 30 equals 30. The
        ' subject the existing item has does not get in the way.
        Assert.True(FindsTwin("IPM.Appointment", Props("Start", Time, "Duration", 30), Props("Subject", "Review", "Start", Time, "Duration", 30)))
        Assert.False(FindsTwin("IPM.Appointment", Props("Start", Time, "Duration", 30), Props("Start", Time, "Duration", 45)))
    End Sub

    <Fact>
    Public Sub JournalEntries_MatchBySubjectOrElseDurationAndByTypeAndStart()
        ' Journal entries must agree on Type and Start, plus Subject, or Duration when the
        ' received entry has no subject.
        Dim entry As Action(Of Object) = Props("Subject", "Call", "Type", "Phone call", "Start", Time, "Duration", 5)
        Assert.True(FindsTwin("IPM.Activity", entry, entry))
        Assert.False(FindsTwin("IPM.Activity", entry, Props("Subject", "Call", "Type", "Meeting", "Start", Time)))
        ' A start one minute later rules the entry out, even though subject and type agree.
        Assert.False(FindsTwin("IPM.Activity", entry, Props("Subject", "Call", "Type", "Phone call", "Start", Time.AddMinutes(1))))
        Assert.True(FindsTwin("IPM.Activity", Props("Type", "Phone call", "Start", Time, "Duration", 5), entry))
        ' For a received entry without a subject, a duration of 6 against 5 breaks the match
        ' although Type and Start agree.
        Assert.False(FindsTwin("IPM.Activity", Props("Type", "Phone call", "Start", Time, "Duration", 6), entry))
    End Sub

    <Fact>
    Public Sub Contacts_MatchByNamesElseCompanyElseAnyAddressElseAnyPhone()
        ' Names compare without regard to case, and a company set only on the existing contact
        ' does not prevent the match.
        Assert.True(FindsTwin("IPM.Contact", Props("FirstName", "john", "LastName", "SMITH"), Props("FirstName", "John", "LastName", "Smith", "CompanyName", "Acme")))
        ' A received contact with only a last name still finds an existing one that also has a
        ' first name.
        Assert.True(FindsTwin("IPM.Contact", Props("LastName", "Smith"), Props("FirstName", "John", "LastName", "Smith")))
        Assert.False(FindsTwin("IPM.Contact", Props("FirstName", "John", "LastName", "Smith"), Props("FirstName", "John", "LastName", "Smyth")))
        ' Without names the company decides, again ignoring case.
        Assert.True(FindsTwin("IPM.Contact", Props("CompanyName", "acme"), Props("CompanyName", "Acme")))
        Assert.False(FindsTwin("IPM.Contact", Props("CompanyName", "Acme"), Props("CompanyName", "Initech")))
        ' Addresses match across slots, Email1 against Email3, and ignore case.
        Assert.True(FindsTwin("IPM.Contact", Props("Email1Address", "ann@example.com"), Props("Email3Address", "ANN@example.com")))
        Assert.False(FindsTwin("IPM.Contact", Props("Email2Address", "ann@example.com"), Props("Email1Address", "bob@example.com")))
        ' Phones match across different properties by their digits alone: both sides reduce to
        ' 5551234567.
        Assert.True(FindsTwin("IPM.Contact", Props("BusinessTelephoneNumber", "(555) 123-4567"), Props("MobileTelephoneNumber", "555-1234567")))
        ' Letters are dropped too, so "call 555 123 4567" reduces to the same digits as "555 123
        ' 4567".
        Assert.True(FindsTwin("IPM.Contact", Props("HomeTelephoneNumber", "555 123 4567"), Props("PagerNumber", "call 555 123 4567")))
        ' Same area code but different remaining digits, so no twin.
        Assert.False(FindsTwin("IPM.Contact", Props("BusinessTelephoneNumber", "(555) 123-4567"), Props("MobileTelephoneNumber", "555-7654321")))
    End Sub

    <Fact>
    Public Sub Mails_MatchBySenderAndTimeOrInSentItemsByRecipientsAndDeliveryTime()
        Dim sent As Action(Of Object) = Props("Subject", "Hi", "SenderEmailAddress", "ann@example.com", "Sent", True, "SentOn", Time, "ReceivedTime", Time)
        ' Counts as a twin despite the subject and sender differing in case. A delivery time one
        ' hour later does not prevent the match while sender and SentOn agree.
        Assert.True(FindsTwin("IPM.Note", sent, Props("Subject", "hi", "SenderEmailAddress", "ANN@example.com", "Sent", True, "SentOn", Time, "ReceivedTime", Time.AddHours(1))))
        Assert.False(FindsTwin("IPM.Note", sent, Props("Subject", "Hi", "SenderEmailAddress", "bob@example.com", "Sent", True, "SentOn", Time)))
        ' Without a sender on the received mail, the delivery times are compared instead, and the
        ' existing mail's sender is not considered.
        Assert.True(FindsTwin("IPM.Note", Props("Subject", "Hi", "ReceivedTime", Time), Props("Subject", "Hi", "SenderEmailAddress", "bob@example.com", "ReceivedTime", Time)))
        ' Here the delivery times are five minutes apart. The existing SentOn equalling the
        ' received ReceivedTime does not make up for it.
        Assert.False(FindsTwin("IPM.Note", Props("Subject", "Hi", "ReceivedTime", Time), Props("Subject", "Hi", "ReceivedTime", Time.AddMinutes(5), "SentOn", Time)))

        ' Pairs created in Sent Items are matched by recipients and delivery time instead of by
        ' sender.
        Dim sentItems As RDOFolder = Session.GetDefaultFolder(rdoDefaultFolders.olFolderSentMail)
        ' Sent Items is the session's real default folder, so items from earlier runs stay there.
        ' A fresh GUID subject keeps them from being found as twins.
        Dim subject As String = Guid.NewGuid().ToString()
        Dim outgoing As Action(Of Object) = Props("Subject", subject, "To", "bob@example.com", "CC", "carl@example.com", "ReceivedTime", Time)
        ' To is compared ignoring case, together with CC and delivery time. The existing item's
        ' sender plays no part here.
        Assert.True(FindsTwin("IPM.Note", outgoing, Props("Subject", subject, "To", "BOB@example.com", "CC", "carl@example.com", "SenderEmailAddress", "x@example.com", "ReceivedTime", Time), sentItems))
        Assert.False(FindsTwin("IPM.Note", outgoing, Props("Subject", subject, "To", "dan@example.com", "CC", "carl@example.com", "ReceivedTime", Time), sentItems))
        ' Same recipients but delivery one minute later, so not a twin.
        Assert.False(FindsTwin("IPM.Note", outgoing, Props("Subject", subject, "To", "bob@example.com", "CC", "carl@example.com", "ReceivedTime", Time.AddMinutes(1)), sentItems))
    End Sub

    <Fact>
    Public Sub Posts_MatchBySubjectSenderAndTime()
        ' Used as both the received and the existing item in the first check; the next two checks
        ' vary the sender and then SentOn.
        Dim post As Action(Of Object) = Props("Subject", "News", "SenderEmailAddress", "ann@example.com", "ReceivedTime", Time, "SentOn", Time)
        Assert.True(FindsTwin("IPM.Post", post, post))
        Assert.False(FindsTwin("IPM.Post", post, Props("Subject", "News", "SenderEmailAddress", "bob@example.com", "ReceivedTime", Time, "SentOn", Time)))
        ' A SentOn one hour later rules a post out, though subject, sender and delivery time
        ' agree.
        Assert.False(FindsTwin("IPM.Post", post, Props("Subject", "News", "SenderEmailAddress", "ann@example.com", "ReceivedTime", Time, "SentOn", Time.AddHours(1))))
    End Sub

    <Fact>
    Public Sub Tasks_MatchBySubjectAndStartAndDueDatesPresentOrAbsentAlike()
        Dim dated As Action(Of Object) = Props("Subject", "Report", "StartDate", Time, "DueDate", Time.AddDays(1))
        Assert.True(FindsTwin("IPM.Task", dated, dated))
        ' Due dates one day apart, so no twin.
        Assert.False(FindsTwin("IPM.Task", dated, Props("Subject", "Report", "StartDate", Time, "DueDate", Time.AddDays(2))))
        ' A due date on only one side rules the pair out, whichever side has it, as this line and
        ' the next show.
        Assert.False(FindsTwin("IPM.Task", dated, Props("Subject", "Report", "StartDate", Time)))
        Assert.False(FindsTwin("IPM.Task", Props("Subject", "Report", "StartDate", Time), dated))
        ' With no dates on either side, the subjects alone decide, ignoring case.
        Assert.True(FindsTwin("IPM.Task", Props("Subject", "Report"), Props("Subject", "report")))
        Assert.False(FindsTwin("IPM.Task", Props("Subject", "Report"), Props("Subject", "Report", "DueDate", Time)))
    End Sub

    <Fact>
    Public Sub Documents_MatchBySubjectAuthorAndDeliveryTime()
        ' Builds one fill action per author. Author is written as a named property in that
        ' namespace, and passing Nothing leaves it unset altogether.
        Dim document As Func(Of String, Action(Of Object)) =
            Function(author) Sub(d)
                                 d.Subject = "Spec.docx"
                                 d.ReceivedTime = Time
                                 If author IsNot Nothing Then d.Fields(d.GetIDsFromNames("{00020329-0000-0000-C000-000000000046}", "Author") + &H1E) = author
                             End Sub
        Const DocumentClass As String = "IPM.Document.Word.Document.8"
        ' Authors compare ignoring case.
        Assert.True(FindsTwin(DocumentClass, document("Ann"), document("ann")))
        Assert.False(FindsTwin(DocumentClass, document("Ann"), document("Bob")))
        ' An author missing on both sides still matches, but missing on one side only does not.
        Assert.True(FindsTwin(DocumentClass, document(Nothing), document(Nothing)))
        Assert.False(FindsTwin(DocumentClass, document(Nothing), document("Ann")))
    End Sub

    <Fact>
    Public Sub ItemsWithNothingToCompareOn_HaveNoTwins()
        ' With only a Body set, FindDuplicates returns 0 and leaves found Nothing for every class
        ' listed. This includes the contact, which has no name, company, address or phone to match
        ' on.
        For Each messageClass As String In {"IPM.StickyNote", "IPM.DistList", "IPM.Schedule.Meeting.Request", "IPM.Contact"}
            Dim pair As RDOMail() = NewPair(messageClass, Props("Body", "received"), Props("Body", "existing"))
            Dim found As Array = Nothing
            Using manager As FTDuplicatesManager = LoggedOn()
                ' 0S keeps the expected value a Short, the type Find returns, so Assert.Equal
                ' compares like with like.
                Assert.Equal(0S, Find(manager, pair(0), found))
            End Using
            Assert.Null(found)
        Next
        ' The same classes do find twins once a Subject is set, and for sticky notes the subject's
        ' case is ignored.
        Assert.True(FindsTwin("IPM.StickyNote", Props("Subject", "Call Bob"), Props("Subject", "call bob")))
        Assert.True(FindsTwin("IPM.DistList", Props("Subject", "Team"), Props("Subject", "Team")))
        Assert.True(FindsTwin("IPM.Schedule.Meeting.Request", Props("Subject", "Review"), Props("Subject", "Review")))
    End Sub
End Class
