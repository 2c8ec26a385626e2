''' <summary>When twins are identical (FTLib4Dups.IsIdenticalItems), and what ProceedDuplicates does otherwise.</summary>
Public Class IdenticalTests
    Private Shared ReadOnly Time As Date = #3/2/2026 9:00:00 AM#

    ''' <summary>Per class: the existing item, a received twin that is identical, and one that differs in one field.</summary>
    Private Shared ReadOnly Cases As New Dictionary(Of String, Action(Of Object)()) From {
        {"IPM.Appointment", Variants(Props("Subject", "Review", "Start", Time, "Duration", 30, "Location", "Room 1", "Body", "Agenda"), Props("Location", "ROOM 1", "Body", "agenda " & vbCrLf), Props("Duration", 45))},
        {"IPM.Contact", Variants(Props("FirstName", "Ann", "LastName", "Lee", "BusinessTelephoneNumber", "(555) 123-4567", "Email1Address", "ann@example.com"), Props("BusinessTelephoneNumber", "555-1234567", "Email1Address", "ANN@example.com"), Props("JobTitle", "CEO"))},
        {"IPM.Activity", Variants(Props("Subject", "Call", "Type", "Phone call", "Start", Time, "Companies", "Acme"), Props("Companies", "ACME", "Body", "other notes"), Props("Sensitivity", 2))},
        {"IPM.Note", Variants(Props("Subject", "Hi", "SenderEmailAddress", "ann@example.com", "ReceivedTime", Time, "To", "bob@example.com", "Body", "Hello World"), Props("Body", "hello world" & vbCrLf, "To", "BOB@example.com"), Props("CC", "carl@example.com"))},
        {"IPM.Post", Variants(Props("Subject", "News", "SenderEmailAddress", "ann@example.com", "ReceivedTime", Time, "SentOn", Time, "ConversationTopic", "News"), Props("Body", "other body"), Props("Importance", 2))},
        {"IPM.Task", Variants(Props("Subject", "Report", "DueDate", Time, "Owner", "Ann", "Body", "Write it"), Props("Owner", "ANN"), Props("PercentComplete", 50))},
        {"IPM.DistList", {DistList("a@example.com", "b@example.com"), DistList("B@example.com", "a@example.com"), DistList("a@example.com", "c@example.com")}},
        {"IPM.StickyNote", Variants(Props("Subject", "Call Bob"), Props("Body", "other text"), Nothing)},
        {"IPM.Document.Word.Document.8", Variants(Props("Subject", "Spec.docx", "ReceivedTime", Time), Props("Body", "other text"), Nothing)}
    }

    ''' <summary>
    ''' Both variants run the existing fill first and then their own overrides, so each differs from
    ''' the existing item only in the properties it sets. A missing differing variant leaves Nothing
    ''' in the third slot, which the theory then skips.
    ''' </summary>
    Private Shared Function Variants(existing As Action(Of Object), identical As Action(Of Object), differing As Action(Of Object)) As Action(Of Object)()
        Return {existing, Both(existing, identical), If(differing Is Nothing, Nothing, Both(existing, differing))}
    End Function

    ''' <summary>
    ''' Members are added in the order given, so the identical list can name the same addresses
    ''' reversed and in other case.
    ''' </summary>
    Private Shared Function DistList(ParamArray addresses As String()) As Action(Of Object)
        Return Sub(list)
                   list.Subject = "Team"
                   For Each address As String In addresses
                       list.AddMember(address)
                   Next
               End Sub
    End Function

    <Theory>
    <InlineData("IPM.Appointment")>
    <InlineData("IPM.Contact")>
    <InlineData("IPM.Activity")>
    <InlineData("IPM.Note")>
    <InlineData("IPM.Post")>
    <InlineData("IPM.Task")>
    <InlineData("IPM.DistList")>
    <InlineData("IPM.StickyNote")>
    <InlineData("IPM.Document.Word.Document.8")>
    Public Sub IdenticalTwins_LeaveTheExistingItem_OneDifferingFieldDoesNot(messageClass As String)
        Dim twins As Action(Of Object)() = Cases(messageClass)
        ' With the default keep-both selection, an identical twin yields 1 and only the existing
        ' item stays. A differing twin yields 5 and both stay. For IPM.Note, a body of "hello
        ' world" plus CRLF and an upper-case To still count as identical, while an added CC does
        ' not.
        Assert.Equal("1:existing", Proceed(twins(1), twins(0), messageClass))
        If twins(2) IsNot Nothing Then Assert.Equal("5:received+existing", Proceed(twins(2), twins(0), messageClass))
    End Sub

    <Fact>
    Public Sub AppointmentsAndTasks_DifferingInRecurrenceRemindersOrAttachments_AreNotIdentical()
        For Each messageClass As String In {"IPM.Appointment", "IPM.Task"}
            Dim existing As Action(Of Object) = Cases(messageClass)(0)
            ' For both classes, an Interval of 0 set on the received item still counts as
            ' identical, whereas a weekly recurrence type or three occurrences make the items
            ' differ.
            Assert.Equal("1:existing", Proceed(Both(existing, Sub(i) i.GetRecurrencePattern().Interval = 0), existing, messageClass))
            Assert.Equal("5:received+existing", Proceed(Both(existing, Sub(i) i.GetRecurrencePattern().RecurrenceType = rdoRecurrenceType.olRecursWeekly), existing, messageClass))
            Assert.Equal("5:received+existing", Proceed(Both(existing, Sub(i) i.GetRecurrencePattern().Occurrences = 3), existing, messageClass))
            ' A reminder present only on the received item leaves the pair identical. Once both
            ' have reminders, times five minutes apart make them differ.
            Assert.Equal("1:existing", Proceed(Both(existing, Props("ReminderSet", True, "ReminderTime", Time)), existing, messageClass))
            Dim reminder As Action(Of Object) = Both(existing, Props("ReminderSet", True, "ReminderTime", Time))
            Assert.Equal("5:received+existing", Proceed(Both(existing, Props("ReminderSet", True, "ReminderTime", Time.AddMinutes(5))), reminder, messageClass))
            ' An attachment only on the received item makes the items differ, but attachments
            ' whose file names differ only in case do not.
            Assert.Equal("5:received+existing", Proceed(Both(existing, Sub(i) i.Attachments.Add("agenda.txt")), existing, messageClass))
            Dim attached As Action(Of Object) = Both(existing, Sub(i) i.Attachments.Add("agenda.txt"))
            Assert.Equal("1:existing", Proceed(Both(existing, Sub(i) i.Attachments.Add("AGENDA.TXT")), attached, messageClass))
        Next
    End Sub

    ''' <summary>
    ''' Each selection is applied to the Note pair that differs by CC. Leave-existing returns 3 and
    ''' removes the received item, and leave-received returns 4 and removes the existing one. Custom
    ''' rule and ignore return 0 and keep both. Older and newer resolve to the existing item (7) and
    ''' the received one (8), because NewPair saves the existing item first.
    ''' </summary>
    <Theory>
    <InlineData(FTDuplicatesManager.eUsrSelection.usrLeaveExistingItem, "3:existing")>
    <InlineData(FTDuplicatesManager.eUsrSelection.usrLeaveReceivedItem, "4:received")>
    <InlineData(FTDuplicatesManager.eUsrSelection.usrKeepBothItems, "5:received+existing")>
    <InlineData(FTDuplicatesManager.eUsrSelection.usrCustomRule, "0:received+existing")>
    <InlineData(FTDuplicatesManager.eUsrSelection.eIgnore, "0:received+existing")>
    <InlineData(FTDuplicatesManager.eUsrSelection.usrLeaveOlderItem, "7:existing")>
    <InlineData(FTDuplicatesManager.eUsrSelection.usrLeaveNewerItem, "8:received")>
    Public Sub ProceedDuplicates_AppliesTheStrategyToTwinsThatDiffer(selection As FTDuplicatesManager.eUsrSelection, expected As String)
        Dim existing As Action(Of Object) = Cases("IPM.Note")(0)
        Assert.Equal(expected, Proceed(Cases("IPM.Note")(2), existing, "IPM.Note", selection))
    End Sub

    ''' <summary>Finds the received item's twin, then proceeds with them.</summary>
    Private Shared Function Proceed(received As Action(Of Object), existing As Action(Of Object), messageClass As String, Optional selection As FTDuplicatesManager.eUsrSelection = FTDuplicatesManager.eUsrSelection.usrKeepBothItems) As String
        ' The pair is built fresh on every call, so each Proceed starts from a new folder holding
        ' just these two items.
        Dim pair As RDOMail() = NewPair(messageClass, received, existing)
        Using manager As FTDuplicatesManager = LoggedOn()
            Dim found As Array = Nothing
            ' The twin must be found first, so a failure here points at the find rules rather than
            ' at ProceedDuplicates.
            Assert.Equal(1S, Find(manager, pair(0), found))
            ' found comes back as an Array and is cast to Object() for ProceedDuplicates. The
            ' outcome is read while the manager is still logged on.
            Return Outcome(manager.ProceedDuplicates(pair(0), CType(found, Object()), selection, "proceed-" & messageClass), pair)
        End Using
    End Function
End Class
