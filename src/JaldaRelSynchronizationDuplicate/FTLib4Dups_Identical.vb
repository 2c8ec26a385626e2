' Decides whether a received Redemption item duplicates any item in a list of candidates taken
' from a folder. IsIdenticalItems walks the candidates in order and skips any whose message class
' differs. It then applies a field comparison chosen by message class. Most text is compared
' ignoring case, and bodies are compared after line breaks and spaces are removed. Attachment,
' recurrence and phone checks are handed to CheckAttachments, CheckRecurrence and GetNumber. The
' first candidate that passes gives True, some branches stop early with False, and exceptions are
' logged and also give False.
Imports System.Runtime.InteropServices.Marshal
Imports System.Runtime.InteropServices
Imports JaldaRel.Synchronization.ReplicaIDs
Imports System.Collections.Generic

Imports Redemption

Partial Friend Class FTLib4Dups

#Region "Business logic"

    ''' <summary>
    ''' Check identity of two items
    ''' </summary>
    ''' <param name="ReceivedItem">Recieved item</param>
    ''' <param name="foundItemsList">List of possiple duplicates from the folder</param>
    ''' <returns>True if items are identical</returns>
    ''' <remarks>Identity is defined using particular fields depending on item type</remarks>
    Private Function IsIdenticalItems(ByVal ReceivedItem As RDOMail, ByVal foundItemsList As List(Of RDOMail)) As Boolean
        ' The whole search sits inside one Try, so a failed cast or property read is logged rather
        ' than raised, and the caller simply sees False.
        Try
            ' An empty candidate list answers False at once, without reading any property of
            ' ReceivedItem.
            If foundItemsList.Count = 0 Then Return False

            ' Candidates are tried in list order and the first one that settles the question wins,
            ' so list order matters when several candidates could match.
            For Each FoundItem As RDOMail In foundItemsList
                ' Only candidates with exactly the same MessageClass reach the Select, so the Case
                ' picked from the received class also describes the found item.
                If FoundItem.MessageClass <> ReceivedItem.MessageClass Then Continue For
                ' Case labels match whole class strings, so a class such as "IPM.Note.SMIME" does
                ' not enter the mail branch; it goes to Case Else and matches nothing there.
                Select Case ReceivedItem.MessageClass
                    Case "IPM.Appointment"
                        Dim FoundAppointment As RDOAppointmentItem = FoundItem
                        ' Every listed field must agree, or this candidate is skipped. Because And
                        ' does not short-circuit, all properties are read even after a mismatch.
                        ' Bodies are compared with LF, CR and spaces removed, ignoring case: "Meet
                        ' at\r\n Noon" and "meetatnoon" count as equal.
                        If Not (FoundAppointment.Duration = ReceivedItem.Duration And _
                            StrComp(FoundAppointment.Location, ReceivedItem.Location, CompareMethod.Text) = 0 And _
                            FoundAppointment.Sensitivity = ReceivedItem.Sensitivity And _
                            FoundAppointment.Categories = ReceivedItem.Categories And _
                               StrComp(FoundAppointment.RequiredAttendees, ReceivedItem.RequiredAttendees, CompareMethod.Text) = 0 And _
                               StrComp(FoundAppointment.OptionalAttendees, ReceivedItem.OptionalAttendees, CompareMethod.Text) = 0 And _
                               StrComp(Replace(Replace(Replace(FoundAppointment.Body, Chr(10), ""), Chr(13), ""), " ", ""), Replace(Replace(Replace(ReceivedItem.Body, Chr(10), ""), Chr(13), ""), " ", ""), CompareMethod.Text) = 0) Then Continue For

                        ' Reminder times are compared only when both items have a reminder set.
                        ' For example, reminders at 9:00 and 9:15 fail this test, but if one item
                        ' has no reminder the times are not checked.
                        If FoundAppointment.ReminderSet = ReceivedItem.ReminderSet AndAlso FoundAppointment.ReminderSet AndAlso Date.Compare(FoundAppointment.ReminderTime, ReceivedItem.ReminderTime) <> 0 Then
                            ' This ends the whole search with False; the remaining candidates are
                            ' not examined.
                            Return False
                        End If
                        ' Or does not short-circuit, so CheckAttachments and CheckRecurrence are
                        ' both called. If either returns False, the result is False.
                        If (Not CheckAttachments(ReceivedItem, FoundAppointment) Or Not CheckRecurrence(ReceivedItem, FoundAppointment)) Then
                            Return False
                        End If
                        Return True

                    ' A contact is identical only when its names, company and job fields,
                    ' addresses, e-mail addresses, dates, notes, attachments and all phone fields
                    ' agree.
                    Case "IPM.Contact"
                        Dim FoundContact As RDOContactItem = CType(FoundItem, RDOContactItem)
                        Dim ReceivedContact As RDOContactItem = CType(ReceivedItem, RDOContactItem)

                        ' Birthday and Anniversary must be exactly equal per Date.Compare. Notes
                        ' use the same whitespace-stripped, case-insensitive body comparison as
                        ' the other branches.
                        If StrComp(FoundContact.FirstName, ReceivedContact.FirstName, CompareMethod.Text) = 0 And _
                            StrComp(FoundContact.LastName, ReceivedContact.LastName, CompareMethod.Text) = 0 And _
                            StrComp(FoundContact.CompanyName, ReceivedContact.CompanyName, CompareMethod.Text) = 0 And _
                            StrComp(FoundContact.JobTitle, ReceivedContact.JobTitle, CompareMethod.Text) = 0 And _
                            StrComp(FoundContact.WebPage, ReceivedContact.WebPage, CompareMethod.Text) = 0 And _
                            StrComp(FoundContact.IMAddress, ReceivedContact.IMAddress, CompareMethod.Text) = 0 And _
                            FoundContact.Sensitivity = ReceivedContact.Sensitivity And _
                            FoundContact.Categories = ReceivedContact.Categories And _
                            StrComp(FoundContact.BusinessAddress, ReceivedContact.BusinessAddress, CompareMethod.Text) = 0 And _
                            StrComp(FoundContact.HomeAddress, ReceivedContact.HomeAddress, CompareMethod.Text) = 0 And _
                            StrComp(FoundContact.OtherAddress, ReceivedContact.OtherAddress, CompareMethod.Text) = 0 And _
                            StrComp(FoundContact.Department, ReceivedContact.Department, CompareMethod.Text) = 0 And _
                            StrComp(FoundContact.OfficeLocation, ReceivedContact.OfficeLocation, CompareMethod.Text) = 0 And _
                            StrComp(FoundContact.Profession, ReceivedContact.Profession, CompareMethod.Text) = 0 And _
                            StrComp(FoundContact.ManagerName, ReceivedContact.ManagerName, CompareMethod.Text) = 0 And _
                            StrComp(FoundContact.AssistantName, ReceivedContact.AssistantName, CompareMethod.Text) = 0 And _
                            StrComp(FoundContact.NickName, ReceivedContact.NickName, CompareMethod.Text) = 0 And _
                            StrComp(FoundContact.Title, ReceivedContact.Title, CompareMethod.Text) = 0 And _
                            StrComp(FoundContact.Suffix, ReceivedContact.Suffix, CompareMethod.Text) = 0 And _
                            StrComp(FoundContact.Spouse, ReceivedContact.Spouse, CompareMethod.Text) = 0 And _
                            StrComp(FoundContact.Email1Address, ReceivedContact.Email1Address, CompareMethod.Text) = 0 And _
                            StrComp(FoundContact.Email2Address, ReceivedContact.Email2Address, CompareMethod.Text) = 0 And _
                            StrComp(FoundContact.Email3Address, ReceivedContact.Email3Address, CompareMethod.Text) = 0 And _
                            Date.Compare(FoundContact.Birthday, ReceivedContact.Birthday) = 0 And _
                            Date.Compare(FoundContact.Anniversary, ReceivedContact.Anniversary) = 0 And _
                            StrComp(FoundContact.InternetFreeBusyAddress, ReceivedContact.InternetFreeBusyAddress, CompareMethod.Text) = 0 And _
                            StrComp(Replace(Replace(Replace(FoundContact.Body, Chr(10), ""), Chr(13), ""), " ", ""), Replace(Replace(Replace(ReceivedContact.Body, Chr(10), ""), Chr(13), ""), " ", ""), CompareMethod.Text) = 0 Then
                            ' AndAlso means the phone fields are compared only after
                            ' CheckAttachments returns True. Each number is passed through
                            ' GetNumber with 0 on both sides before the two results are compared.
                            If CheckAttachments(ReceivedContact, FoundContact) AndAlso _
                                (GetNumber(FoundContact.AssistantTelephoneNumber, 0) = GetNumber(ReceivedContact.AssistantTelephoneNumber, 0) And _
                                GetNumber(FoundContact.BusinessTelephoneNumber, 0) = GetNumber(ReceivedContact.BusinessTelephoneNumber, 0) And _
                                GetNumber(FoundContact.Business2TelephoneNumber, 0) = GetNumber(ReceivedContact.Business2TelephoneNumber, 0) And _
                                GetNumber(FoundContact.BusinessFaxNumber, 0) = GetNumber(ReceivedContact.BusinessFaxNumber, 0) And _
                                GetNumber(FoundContact.CallbackTelephoneNumber, 0) = GetNumber(ReceivedContact.CallbackTelephoneNumber, 0) And _
                                GetNumber(FoundContact.CarTelephoneNumber, 0) = GetNumber(ReceivedContact.CarTelephoneNumber, 0) And _
                                GetNumber(FoundContact.CompanyMainTelephoneNumber, 0) = GetNumber(ReceivedContact.CompanyMainTelephoneNumber, 0) And _
                                GetNumber(FoundContact.HomeTelephoneNumber, 0) = GetNumber(ReceivedContact.HomeTelephoneNumber, 0) And _
                                GetNumber(FoundContact.Home2TelephoneNumber, 0) = GetNumber(ReceivedContact.Home2TelephoneNumber, 0) And _
                                GetNumber(FoundContact.HomeFaxNumber, 0) = GetNumber(ReceivedContact.HomeFaxNumber, 0) And _
                                GetNumber(FoundContact.ISDNNumber, 0) = GetNumber(ReceivedContact.ISDNNumber, 0) And _
                                GetNumber(FoundContact.MobileTelephoneNumber, 0) = GetNumber(ReceivedContact.MobileTelephoneNumber, 0) And _
                                GetNumber(FoundContact.OtherTelephoneNumber, 0) = GetNumber(ReceivedContact.OtherTelephoneNumber, 0) And _
                                GetNumber(FoundContact.OtherFaxNumber, 0) = GetNumber(ReceivedContact.OtherFaxNumber, 0) And _
                                GetNumber(FoundContact.PagerNumber, 0) = GetNumber(ReceivedContact.PagerNumber, 0) And _
                                GetNumber(FoundContact.PrimaryTelephoneNumber, 0) = GetNumber(ReceivedContact.PrimaryTelephoneNumber, 0) And _
                                GetNumber(FoundContact.RadioTelephoneNumber, 0) = GetNumber(ReceivedContact.RadioTelephoneNumber, 0) And _
                                GetNumber(FoundContact.TelexNumber, 0) = GetNumber(ReceivedContact.TelexNumber, 0) And _
                                GetNumber(FoundContact.TTYTDDTelephoneNumber, 0) = GetNumber(ReceivedContact.TTYTDDTelephoneNumber, 0)) Then
                                Return True
                            Else
                                ' Unlike most other branches, a failure after the main fields
                                ' match moves on to the next candidate instead of ending the
                                ' search. If the main fields differ, control also falls out of the
                                ' Select to the next candidate.
                                Continue For
                            End If
                        End If

                    Case "IPM.Activity"
                        Dim FoundJournal As RDOJournalItem = CType(FoundItem, RDOJournalItem)
                        ' Journal entries are matched only on categories, companies and
                        ' sensitivity, plus the attachment check below; the body is not compared
                        ' here.
                        If Not (FoundJournal.Categories = ReceivedItem.Categories And _
                          StrComp(FoundJournal.Companies, ReceivedItem.Companies, CompareMethod.Text) = 0 _
                           And FoundJournal.Sensitivity = ReceivedItem.Sensitivity) Then Continue For
                        ' Once the fields match, the attachment result alone decides the outcome,
                        ' and later candidates are not tried.
                        If Not CheckAttachments(ReceivedItem, FoundJournal) Then
                            Return False
                        Else
                            Return True
                        End If

                    ' Mail and note classes share one branch, and their fields are read straight
                    ' from RDOMail without a cast.
                    Case "IPM.Mail", "IPM.Note"

                        ' To, CC and sender address are compared ignoring case, along with flag,
                        ' importance, categories, sensitivity and the whitespace-stripped body.
                        If Not (FoundItem.Sensitivity = ReceivedItem.Sensitivity And _
                                FoundItem.FlagStatus = ReceivedItem.FlagStatus And _
                                FoundItem.Importance = ReceivedItem.Importance And _
                                FoundItem.Categories = ReceivedItem.Categories And _
                                StrComp(FoundItem.To, ReceivedItem.To, CompareMethod.Text) = 0 And _
                                StrComp(FoundItem.SenderEmailAddress, ReceivedItem.SenderEmailAddress, CompareMethod.Text) = 0 And _
                                StrComp(Replace(Replace(Replace(FoundItem.Body, Chr(10), ""), Chr(13), ""), " ", ""), Replace(Replace(Replace(ReceivedItem.Body, Chr(10), ""), Chr(13), ""), " ", ""), CompareMethod.Text) = 0 And _
                                StrComp(FoundItem.CC, ReceivedItem.CC, CompareMethod.Text) = 0) Then Continue For
                        If Not CheckAttachments(ReceivedItem, FoundItem) Then
                            Return False
                        Else
                            Return True
                        End If

                    Case "IPM.Post"
                        Dim FoundPost As RDOPostItem
                        FoundPost = CType(FoundItem, RDOPostItem)
                        ' Posts are matched on importance, sensitivity, categories, To,
                        ' conversation topic and flag status, not on the body.
                        If Not (FoundPost.Importance = ReceivedItem.Importance And _
                           FoundPost.Sensitivity = ReceivedItem.Sensitivity And _
                           FoundPost.Categories = ReceivedItem.Categories And _
                           StrComp(FoundPost.To, ReceivedItem.To, CompareMethod.Text) = 0 And _
                               StrComp(FoundPost.ConversationTopic, ReceivedItem.ConversationTopic, CompareMethod.Text) = 0 And _
                               FoundPost.FlagStatus = ReceivedItem.FlagStatus) Then Continue For
                        ' As in the journal and mail branches, a failed attachment check after a
                        ' field match returns False for the whole search.
                        If Not CheckAttachments(ReceivedItem, FoundPost) Then
                            Return False
                        Else
                            Return True
                        End If

                    Case "IPM.Task"
                        Dim FoundTask As RDOTaskItem = CType(FoundItem, RDOTaskItem)
                        ' Dates and work values must be exactly equal, while owner, companies,
                        ' mileage, billing text and the stripped body are compared ignoring case.
                        If Not (FoundTask.DueDate = ReceivedItem.DueDate And _
                            FoundTask.Sensitivity = ReceivedItem.Sensitivity And _
                            FoundTask.Status = ReceivedItem.Status And _
                               FoundTask.PercentComplete = ReceivedItem.PercentComplete And _
                            StrComp(FoundTask.Owner, ReceivedItem.Owner, CompareMethod.Text) = 0 And _
                            FoundTask.Importance = ReceivedItem.Importance And _
                            FoundTask.Categories = ReceivedItem.Categories And _
                            FoundTask.DateCompleted = ReceivedItem.DateCompleted And _
                               FoundTask.TotalWork = ReceivedItem.TotalWork And _
                               FoundTask.ActualWork = ReceivedItem.ActualWork And _
                               StrComp(FoundTask.Companies, ReceivedItem.Companies, CompareMethod.Text) = 0 And _
                               StrComp(FoundTask.Mileage, ReceivedItem.Mileage, CompareMethod.Text) = 0 And _
                               StrComp(FoundTask.BillingInformation, ReceivedItem.BillingInformation, CompareMethod.Text) = 0 And _
                               FoundTask.FlagStatus = ReceivedItem.FlagStatus And _
                               StrComp(Replace(Replace(Replace(FoundTask.Body, Chr(10), ""), Chr(13), ""), " ", ""), Replace(Replace(Replace(ReceivedItem.Body, Chr(10), ""), Chr(13), ""), " ", ""), CompareMethod.Text) = 0) Then Continue For
                        ' This uses the same reminder rule as appointments: the times are checked
                        ' only when both tasks have reminders set.
                        If FoundTask.ReminderSet = ReceivedItem.ReminderSet AndAlso FoundTask.ReminderSet AndAlso Date.Compare(FoundTask.ReminderTime, ReceivedItem.ReminderTime) <> 0 Then
                            Return False
                        End If
                        ' Both helpers run, and the task is identical only if attachments and
                        ' recurrence both pass.
                        If (Not CheckAttachments(ReceivedItem, FoundTask) Or Not CheckRecurrence(ReceivedItem, FoundTask)) Then
                            Return False
                        End If
                        Return True

                    Case "IPM.StickyNote"
                        ' Sticky notes are compared on class alone, so the first candidate of this
                        ' class is reported as identical.
                        Return True

                    Case "IPM.DistList"
                        Dim MemberFound As Boolean = False
                        Dim FoundList As RDODistListItem = CType(FoundItem, RDODistListItem)
                        Dim ReceivedList As RDODistListItem = CType(ReceivedItem, RDODistListItem)
                        ' Member counts must agree before any addresses are compared; a count
                        ' mismatch falls through to the next candidate.
                        If FoundList.MemberCount = ReceivedList.MemberCount Then
                            ' Each received member needs some found member with the same Address,
                            ' ignoring case. Found members are not used up, so received {a, a} and
                            ' found {a, b} both have two members, every lookup succeeds, and the
                            ' lists match.
                            For Each ReceivedMember As RDOAddressEntry In ReceivedList.Members
                                ' The flag is reset for each received member, so after the loop it
                                ' describes only the last member checked.
                                MemberFound = False
                                For Each FoundMember As RDOAddressEntry In FoundList.Members
                                    If StrComp(ReceivedMember.Address, FoundMember.Address, CompareMethod.Text) = 0 Then
                                        MemberFound = True
                                        Exit For
                                    End If
                                Next
                                ' The first received member with no counterpart stops the scan,
                                ' and MemberFound stays False.
                                If MemberFound = False Then Exit For
                            Next
                            ' With zero members the loop never runs and MemberFound stays False.
                            ' Two empty lists therefore do not return True here, and the search
                            ' moves on.
                            If MemberFound Then Return True
                        End If

                    Case Else

                        ' InStr matches a substring anywhere, so any class containing
                        ' "IPM.Document" counts as identical once the classes agree. Other
                        ' unlisted classes never match and fall through to the next candidate.
                        If InStr(ReceivedItem.MessageClass, "IPM.Document") <> 0 Then
                            Return True
                        End If

                End Select

            Next

            ' Reached when every candidate was skipped or fell through without a match.
            Return False

        Catch ex As Exception
            ' After logging, the function ends without a Return, so Visual Basic returns the
            ' Boolean default, False.
            FTErrorLogger.Log(ex)
        End Try
    End Function

#End Region

End Class
