' Merges a received Redemption item into one of several existing duplicates of the same message
' class, then deletes the received item so only the merged target remains. Merge walks the
' candidates in order and backs up each target through Backup before changing it. For each item
' type it copies fields into the target only where the target's value is blank or numerically
' lower, and it hands attachments, categories and phones to MergeAttachments, MergeCategories and
' MergePhones. The first candidate that is saved and whose received item is deleted ends the loop
' with usrMergeItems. If nothing merged but a conflict was recorded, control passes to Conflict
' with the whole list, and every change is reported through LogMerge with
' FTDuplicatesManager.DebugMode.
Imports Microsoft.VisualBasic.FileIO.FileSystem
Imports System.Runtime.InteropServices

Imports Redemption
Imports JaldaRel.Synchronization.Actions
Imports JaldaRel.Synchronization.Configuration

Partial Class FTLib4Dups

    ''' <summary>
    ''' Returns ERR_UNKNOWN for a null received item or an empty list, and usrMergeItems after the
    ''' first successful merge. It returns the Short from Conflict when nothing merged and a
    ''' conflict was recorded, and otherwise 0, the Short default. The default is also what an
    ''' exception caught at the end yields. sIdentificator is only passed on to Conflict.
    ''' </summary>
    Public Function Merge(ByVal ReceivedItem As Redemption.RDOMail, _
                               ByVal foundItemsList As List(Of Redemption.RDOMail), Optional sIdentificator As String = "") As Short
        ' Any exception, including a failed Save or Delete outside the contact branch, is logged
        ' below and ends the loop, so later candidates are not tried.
        Try

            ' foundItem and ReceivedObject are typed as Object, so member access on them in the
            ' mail branch is late bound.
            Dim foundItem = Nothing, ReceivedObject = Nothing, HasBeenMerged As Boolean
            ' sTargetCompany and sNewBusinessCompany are declared outside the loop and never
            ' reset, so whatever they hold after one candidate is still there when the next
            ' candidate is examined.
            Dim sTargetCompany As String, sAccount As String, sNewBusinessCompany As String
            ' MarkAsUnread is set True for every matching candidate below, so each branch that
            ' tests it marks the saved target unread.
            Dim MarkAsUnread As Boolean
            sTargetCompany = ""
            sAccount = ""
            sNewBusinessCompany = ""
            ' With Or both sides are evaluated, so foundItemsList must not be Nothing even when
            ' ReceivedItem is; a Nothing list raises an exception that the outer Catch logs.
            If ReceivedItem Is Nothing Or foundItemsList.Count = 0 Then Return ERR_UNKNOWN
            Dim HasAnyConflict As Boolean = False
            ' HasAnyConflict accumulates across all candidates. A conflict on an earlier
            ' candidate still leads to Conflict if no later candidate merges.
            For Each foundMail As Redemption.RDOMail In foundItemsList

                ' HasConflict is reset for each candidate and decides whether that candidate is
                ' saved, while HasAnyConflict survives to the end of the loop.
                Dim HasConflict As Boolean = False

                ' Candidates with a different MessageClass are skipped without setting
                ' HasAnyConflict, so they never cause a Conflict call on their own.
                If foundMail.MessageClass = ReceivedItem.MessageClass Then


                    ' foundItem is Object-typed: each typed branch below converts it to the RDO
                    ' interface of the matched class, while the mail branch uses it directly.
                    foundItem = foundMail
                    ' ReceivedObject is assigned the same reference as ReceivedItem, not a
                    ' copy. Deleting ReceivedObject or any typed alias of it deletes the
                    ' received item itself.
                    ReceivedObject = ReceivedItem
                    MarkAsUnread = True


                    ' Matches whole class strings, so a longer class that only starts with
                    ' IPM.Note or IPM.Contact matches no case and falls to Case Else.
                    Select Case ReceivedItem.MessageClass
                        Case "IPM.Appointment"
                            'Appointment merge
                            'CAUTION: Don't forget to re-select ReceivedObject and foundItem if you like to resave, since the IDs are changed 
                            Dim Appointment As Redemption.RDOAppointmentItem = ReceivedObject

                            ' VB's And evaluates both MergeAttachments and MergeCategories. When
                            ' either returns False, nothing is backed up or saved and neither
                            ' conflict flag is set, so such an appointment neither merges nor
                            ' leads to Conflict.
                            Dim target As Redemption.RDOAppointmentItem = foundItem

                            'Recheck the attachments
                            If MergeAttachments(Appointment, target, False) And MergeCategories(Appointment, target) Then
                                'Backup of the original destination item data
                                Backup(foundMail)

                                'Selects the item with the highest sensitivity
                                If Appointment.Sensitivity > target.Sensitivity Then
                                    ' Reached only when the received value is numerically higher,
                                    ' so the higher of the two values wins and equal values leave
                                    ' the target untouched.
                                    target.Sensitivity = Appointment.Sensitivity
                                    ' LogMerge always takes the target first and the received item
                                    ' second, with text naming the field that changed.
                                    LogMerge(target, Appointment, FTDuplicatesManager.DebugMode, "Merged Sensitivity")
                                End If
                                'Selects the item with the highest importance
                                If Appointment.Importance > target.Importance Then
                                    target.Importance = Appointment.Importance
                                    LogMerge(target, Appointment, FTDuplicatesManager.DebugMode, "Merged Importance")
                                End If

                                ' LF, CR and spaces are removed and the rest is measured. A body
                                ' of CR LF, two spaces, CR LF therefore counts as empty (length 0)
                                ' and is overwritten, while a body with a tab or any visible
                                ' character is kept. The received body is copied even when it is
                                ' empty too.
                                If Len(Replace(Replace(Replace(target.Body, vbLf, ""), vbCr, ""), " ", "")) = 0 Then
                                    target.Body = Appointment.Body
                                    ' BodyFormat is copied together with Body so the target's
                                    ' format matches the text it now holds.
                                    target.BodyFormat = Appointment.BodyFormat
                                    LogMerge(target, Appointment, FTDuplicatesManager.DebugMode, "Merged Notes")
                                End If

                                'If the target is unread it will remain the same
                                If MarkAsUnread Then
                                    target.UnRead = True
                                End If

                                ' The target is saved before the received appointment is deleted,
                                ' so the merged fields are stored before the other copy is
                                ' removed.
                                target.Save()

                                'Remove the original item 
                                Appointment.Delete()
                                ' HasBeenMerged makes the check after the Select return
                                ' usrMergeItems, ending the loop on this candidate.
                                HasBeenMerged = True
                            End If

                        Case "IPM.Contact"

                            'Contact merge
                            Dim Contact As Redemption.RDOContactItem = ReceivedObject
                            Dim target As Redemption.RDOContactItem = foundItem


                            ' CheckContactsForMerge gates the whole contact merge; when it returns
                            ' False this candidate is skipped without a backup and without setting
                            ' either conflict flag.
                            If CheckContactsForMerge(target, Contact, sTargetCompany, sNewBusinessCompany) Then
                                Backup(foundMail)


                                ' The company name is replaced only when sTargetCompany is
                                ' blank and sNewBusinessCompany is not, after the
                                ' CheckContactsForMerge call.
                                If Len(Replace(sTargetCompany, " ", "")) = 0 And Len(Replace(sNewBusinessCompany, " ", "")) <> 0 Then
                                    'target company will be replaced
                                    target.CompanyName = sNewBusinessCompany
                                    LogMerge(target, Contact, FTDuplicatesManager.DebugMode, "Merged Company Name")
                                End If

                                ' Each field block here follows one rule: the target value is
                                ' replaced only when it is blank after removing spaces and the
                                ' received value is not. For example, a target JobTitle of two
                                ' spaces with a received "Engineer" becomes "Engineer", while a
                                ' target "Lead" keeps "Lead".
                                If Len(Replace(target.JobTitle, " ", "")) = 0 And Len(Replace(Contact.JobTitle, " ", "")) <> 0 Then
                                    'target job title will be replaced
                                    target.JobTitle = Contact.JobTitle
                                    LogMerge(target, Contact, FTDuplicatesManager.DebugMode, "Merged Job Title")
                                End If


                                If Len(Replace(target.WebPage, " ", "")) = 0 And Len(Replace(Contact.WebPage, " ", "")) <> 0 Then
                                    'target webpage will be replaced
                                    target.WebPage = Contact.WebPage

                                    'Creation of a mapi32 item this time not for setting the body but to use the HrSetOneProp
                                    'in order to be able to set the Other web page
                                    'where RDO doesn't refer to
                                    Dim smOtherMapi32 As Redemption.MAPIUtils
                                    smOtherMapi32 = New Redemption.MAPIUtils

                                    'target other web page will be replaced
                                    smOtherMapi32.HrSetOneProp(target.MAPIOBJECT, 978386974, Contact.WebPage, True)
                                    ' Cleanup is called and the reference cleared right after the
                                    ' single write, so the utility object does not outlive this
                                    ' block.
                                    smOtherMapi32.Cleanup()
                                    smOtherMapi32 = Nothing
                                    LogMerge(target, Contact, FTDuplicatesManager.DebugMode, "Merged Web Page")
                                End If

                                If Len(Replace(target.IMAddress, " ", "")) = 0 And Len(Replace(Contact.IMAddress, " ", "")) <> 0 Then
                                    'target Internet messages address will be replaced
                                    target.IMAddress = Contact.IMAddress
                                    LogMerge(target, Contact, FTDuplicatesManager.DebugMode, "Merged IMAddress")
                                End If

                                If Len(Replace(target.Department, " ", "")) = 0 And Len(Replace(Contact.Department, " ", "")) <> 0 Then
                                    'target department will be replaced
                                    target.Department = Contact.Department
                                    LogMerge(target, Contact, FTDuplicatesManager.DebugMode, "Merged Department")
                                End If


                                If Len(Replace(target.OfficeLocation, " ", "")) = 0 And Len(Replace(Contact.OfficeLocation, " ", "")) <> 0 Then
                                    'target office will be replaced
                                    target.OfficeLocation = Contact.OfficeLocation
                                    LogMerge(target, Contact, FTDuplicatesManager.DebugMode, "Merged Office Loacation")
                                End If

                                If Len(Replace(target.Profession, " ", "")) = 0 And Len(Replace(Contact.Profession, " ", "")) <> 0 Then
                                    'target profession will be replaced
                                    target.Profession = Contact.Profession
                                    LogMerge(target, Contact, FTDuplicatesManager.DebugMode, "Merged Profession")
                                End If

                                If Len(Replace(target.ManagerName, " ", "")) = 0 And Len(Replace(Contact.ManagerName, " ", "")) <> 0 Then
                                    'target manager will be replaced
                                    target.ManagerName = Contact.ManagerName
                                    LogMerge(target, Contact, FTDuplicatesManager.DebugMode, "Merged Manager Name")
                                End If

                                If Len(Replace(target.AssistantName, " ", "")) = 0 And Len(Replace(Contact.AssistantName, " ", "")) <> 0 Then
                                    'target assistant will be replaced
                                    target.AssistantName = Contact.AssistantName
                                    LogMerge(target, Contact, FTDuplicatesManager.DebugMode, "Merged Assistant Name")
                                End If

                                If Len(Replace(target.NickName, " ", "")) = 0 And Len(Replace(Contact.NickName, " ", "")) <> 0 Then
                                    'target nickname will be replaced
                                    target.NickName = Contact.NickName
                                    LogMerge(target, Contact, FTDuplicatesManager.DebugMode, "Merged Nick Name")
                                End If

                                'target windows title will be replaced
                                If Len(Replace(target.Title, " ", "")) = 0 And Len(Replace(Contact.Title, " ", "")) <> 0 Then
                                    target.Title = Contact.Title
                                    LogMerge(target, Contact, FTDuplicatesManager.DebugMode, "Merged FTDuplicatesManager.Title")
                                End If

                                If Len(Replace(target.Suffix, " ", "")) = 0 And Len(Replace(Contact.Suffix, " ", "")) <> 0 Then
                                    'target suffix will be replaced
                                    target.Suffix = Contact.Suffix
                                    LogMerge(target, Contact, FTDuplicatesManager.DebugMode, "Merged Suffix")
                                End If

                                If Len(Replace(target.Spouse, " ", "")) = 0 And Len(Replace(Contact.Spouse, " ", "")) <> 0 Then
                                    'target spouse will be replaced
                                    target.Spouse = Contact.Spouse
                                    LogMerge(target, Contact, FTDuplicatesManager.DebugMode, "Merged Spouse")
                                End If


                                If Len(Replace(target.InternetFreeBusyAddress, " ", "")) = 0 And Len(Replace(Contact.InternetFreeBusyAddress, " ", "")) <> 0 Then
                                    'target Internet Free Busy Address will be replaced
                                    target.InternetFreeBusyAddress = Contact.InternetFreeBusyAddress
                                    LogMerge(target, Contact, FTDuplicatesManager.DebugMode, "Merged Internet Free Busy Address")
                                End If

                                ' Here, unlike the appointment, mail and journal branches, notes
                                ' are copied only when the received body is non-empty after
                                ' removing LF and CR. Spaces are not removed on the received side,
                                ' so a received body of only spaces still replaces a blank target.
                                If Len(Replace(Replace(Replace(target.Body, vbLf, ""), vbCr, ""), " ", "")) = 0 And Len(Replace(Replace(Contact.Body, vbLf, ""), vbCr, "")) <> 0 Then
                                    target.Body = Contact.Body
                                    target.BodyFormat = Contact.BodyFormat
                                    LogMerge(target, Contact, FTDuplicatesManager.DebugMode, "Merged Notes")
                                End If

                                ' 1 January 4501 is the date Outlook uses for "no date", so the
                                ' birthday is copied only when the target has none and the
                                ' received contact has one.
                                If target.Birthday = DateSerial(4501, 1, 1) And Contact.Birthday <> DateSerial(4501, 1, 1) Then
                                    target.Birthday = Contact.Birthday
                                    LogMerge(target, Contact, FTDuplicatesManager.DebugMode, "Merged Birthday")
                                End If

                                If target.Anniversary = DateSerial(4501, 1, 1) And Contact.Anniversary <> DateSerial(4501, 1, 1) Then
                                    target.Anniversary = Contact.Anniversary
                                    LogMerge(target, Contact, FTDuplicatesManager.DebugMode, "Merged Anniversary")
                                End If

                                For iCont = 1 To 3 Step 1
                                    Select Case iCont
                                        Case 1
                                            sAccount = Contact.Email1Address
                                        Case 2
                                            sAccount = Contact.Email2Address
                                        Case 3
                                            sAccount = Contact.Email3Address
                                    End Select
                                    ' Only a zero-length address is skipped here, so an address
                                    ' made of spaces goes on to the comparison; target slots, by
                                    ' contrast, count as blank after removing spaces.
                                    If Len(sAccount) <> 0 Then
                                        If StrComp(sAccount, target.Email1Address, vbTextCompare) <> 0 And StrComp(sAccount, target.Email2Address, vbTextCompare) <> 0 And StrComp(sAccount, target.Email3Address, vbTextCompare) <> 0 Then
                                            If Len(Replace(target.Email1Address, " ", "")) = 0 Then
                                                target.Email1Address = sAccount
                                                LogMerge(target, Contact, FTDuplicatesManager.DebugMode, "Merged Email " & CStr(iCont) & " -> Email 1")
                                            ElseIf Len(Replace(target.Email2Address, " ", "")) = 0 Then
                                                target.Email2Address = sAccount
                                                LogMerge(target, Contact, FTDuplicatesManager.DebugMode, "Merged Email " & CStr(iCont) & " -> Email 2")
                                            ElseIf Len(Replace(target.Email3Address, " ", "")) = 0 Then
                                                target.Email3Address = sAccount
                                                LogMerge(target, Contact, FTDuplicatesManager.DebugMode, "Merged Email " & CStr(iCont) & " -> Email 3")
                                            Else
                                                HasConflict = True
                                                LogMerge(target, Contact, FTDuplicatesManager.DebugMode, "Conflict on email " & CStr(iCont))
                                                HasAnyConflict = True
                                            End If
                                        End If
                                    End If
                                Next


                                ' A False from MergePhones marks a conflict without a log line
                                ' here.
                                If MergePhones(Contact, target) = False Then
                                    HasConflict = True
                                    HasAnyConflict = True
                                End If


                                ' The business address goes to BusinessAddress if that is empty,
                                ' otherwise to OtherAddress, and is skipped when either already
                                ' holds it case-insensitively. Emptiness here is plain length, so
                                ' a target address of only spaces counts as filled.
                                If Len(Contact.BusinessAddress) <> 0 Then
                                    If StrComp(target.BusinessAddress, Contact.BusinessAddress, vbTextCompare) <> 0 And StrComp(target.OtherAddress, Contact.BusinessAddress, vbTextCompare) <> 0 Then
                                        If Len(target.BusinessAddress) = 0 Then
                                            target.BusinessAddress = Contact.BusinessAddress
                                            LogMerge(target, Contact, FTDuplicatesManager.DebugMode, "Merged Business address")
                                        ElseIf Len(target.OtherAddress) = 0 Then
                                            target.OtherAddress = Contact.BusinessAddress
                                            LogMerge(target, Contact, FTDuplicatesManager.DebugMode, "Merged Business address -> Other address")
                                        Else
                                            HasConflict = True
                                            LogMerge(target, Contact, FTDuplicatesManager.DebugMode, "Conflict on Business address")
                                            HasAnyConflict = True
                                        End If
                                    End If
                                End If

                                ' Home is handled after business and sees any OtherAddress that
                                ' business just filled. For example, if the target's business and
                                ' home addresses hold other values and OtherAddress is empty,
                                ' received business B goes to OtherAddress. Received home H then
                                ' finds both slots filled and records a conflict.
                                If Len(Contact.HomeAddress) <> 0 Then
                                    If StrComp(target.HomeAddress, Contact.HomeAddress, vbTextCompare) <> 0 And StrComp(target.OtherAddress, Contact.HomeAddress, vbTextCompare) <> 0 Then
                                        If Len(target.HomeAddress) = 0 Then
                                            target.HomeAddress = Contact.HomeAddress
                                            LogMerge(target, Contact, FTDuplicatesManager.DebugMode, "Merged Home address")
                                        ElseIf Len(target.OtherAddress) = 0 Then
                                            target.OtherAddress = Contact.HomeAddress
                                            LogMerge(target, Contact, FTDuplicatesManager.DebugMode, "Merged Home address -> Other address")
                                        Else
                                            HasConflict = True
                                            LogMerge(target, Contact, FTDuplicatesManager.DebugMode, "Conflict on Home address")
                                            HasAnyConflict = True
                                        End If
                                    End If
                                End If

                                'NB: contact oher address dones not correspond to the activity one!!!
                                'It is only a string property that can contain the "normalized" other address
                                If Len(Replace(target.OtherAddress, " ", "")) = 0 And Len(Replace(Contact.OtherAddress, " ", "")) <> 0 Then
                                    ' This runs after the business and home blocks, so the
                                    ' received OtherAddress is copied only if neither block
                                    ' already put a value into the target's OtherAddress.
                                    target.OtherAddress = Contact.OtherAddress
                                    LogMerge(target, Contact, FTDuplicatesManager.DebugMode, "Merged Other address")
                                End If

                                ' The same numeric rule as in the other branches: the higher
                                ' sensitivity of the two is kept.
                                If Contact.Sensitivity > target.Sensitivity Then
                                    target.Sensitivity = Contact.Sensitivity
                                    LogMerge(target, Contact, FTDuplicatesManager.DebugMode, "Merged Sensitivity")
                                End If


                                ' Categories and attachments are checked last. A conflict in
                                ' either blocks the save and delete below, leaving the field
                                ' changes above only on the in-memory target object.
                                If MergeCategories(Contact, target) = False Then
                                    HasConflict = True
                                    LogMerge(target, Contact, FTDuplicatesManager.DebugMode, "Conflict on Categories")
                                    HasAnyConflict = True
                                End If


                                'Recheck the attachments
                                If MergeAttachments(Contact, target, False) = False Then
                                    HasConflict = True
                                    LogMerge(target, Contact, FTDuplicatesManager.DebugMode, "Conflict on Attachments")
                                    HasAnyConflict = True
                                End If

                                ' The contact is saved only when no email, phone, address,
                                ' category or attachment conflict was found for this candidate.
                                If Not HasConflict Then
                                    'If the target is unread it will remain the same
                                    If MarkAsUnread Then
                                        target.UnRead = True
                                    End If

                                    ' Saving before the delete keeps the merged data stored even
                                    ' if the delete below fails.
                                    target.Save()

                                    ' A failed delete of the received contact is logged, and
                                    ' the call does not count as merged even though the target
                                    ' has been saved.
                                    Try
                                        Contact.Delete()
                                        HasBeenMerged = True
                                    Catch ex As Exception
                                        FTErrorLogger.Log(ex)
                                    End Try

                                End If
                            End If

                        Case "IPM.Mail", "IPM.Note"
                            ' Backup runs before any check, so the target is backed up even when a
                            ' conflict then prevents the merge. Member access on these
                            ' Object-typed variables is resolved at run time, which is why the
                            ' lowercase body still reaches the Body property.
                            Backup(foundMail)
                            'Check attachments 
                            If Not MergeAttachments(ReceivedObject, foundItem, False) Then HasConflict = True

                            'Check High sensitivity
                            If ReceivedObject.Sensitivity > foundItem.Sensitivity Then
                                foundItem.Sensitivity = ReceivedObject.Sensitivity
                                LogMerge(foundItem, ReceivedObject, FTDuplicatesManager.DebugMode, "Merged Sensitivity")
                            End If

                            ' Merging Category
                            If Not MergeCategories(ReceivedObject, foundItem) Then
                                ' In the mail, journal, post and task branches a conflict sets
                                ' only HasConflict. It stops this candidate's save but does not by
                                ' itself make the method call Conflict at the end.
                                HasConflict = True
                            End If

                            'Check High importance
                            If ReceivedObject.Importance > foundItem.Importance Then
                                foundItem.Importance = ReceivedObject.Importance
                                LogMerge(foundItem, ReceivedObject, FTDuplicatesManager.DebugMode, "Merged Importance")
                            End If

                            ' The received body is copied whenever the target's body is blank,
                            ' even if the received body is empty as well.
                            If Len(Replace(Replace(Replace(foundItem.body, vbLf, ""), vbCr, ""), " ", "")) = 0 Then
                                foundItem.body = ReceivedObject.body
                                foundItem.BodyFormat = ReceivedObject.BodyFormat
                                LogMerge(foundItem, ReceivedObject, FTDuplicatesManager.DebugMode, "Merged Notes")
                            End If


                            If Not HasConflict Then
                                'If the target is unread it is going to remain the same
                                If MarkAsUnread Then
                                    foundItem.UnRead = True
                                End If
                                ' Save precedes the delete of the received item, in the same order
                                ' as the other branches.
                                foundItem.Save()

                                'Elimino l'elemento originale
                                ReceivedObject.Delete()
                                HasBeenMerged = True
                            End If

                        Case "IPM.Activity" 'This is the message class for the journal
                            ' Journal items follow the mail pattern: backup first, then
                            ' attachments, sensitivity, categories and notes; importance is not
                            ' merged here.
                            Dim Journal As Redemption.RDOJournalItem = ReceivedObject
                            Dim target As Redemption.RDOJournalItem = foundItem
                            ' Merging of attachments
                            Backup(foundMail)
                            If Not MergeAttachments(Journal, target, False) Then
                                HasConflict = True
                            End If

                            'Merging of the sensitivity (the highest is kept)
                            If Journal.Sensitivity > target.Sensitivity Then
                                target.Sensitivity = Journal.Sensitivity
                                LogMerge(target, Journal, FTDuplicatesManager.DebugMode, "Merged Sensitivity")
                            End If

                            ' Merging Category
                            If Not MergeCategories(Journal, target) Then
                                HasConflict = True
                            End If

                            'Merging notes
                            If Len(Replace(Replace(Replace(target.Body, vbLf, ""), vbCr, ""), " ", "")) = 0 Then
                                target.Body = Journal.Body
                                target.BodyFormat = Journal.BodyFormat
                                LogMerge(target, Journal, FTDuplicatesManager.DebugMode, "Merged Notes")
                            End If

                            If Not HasConflict Then
                                'If the target is unread it is going to remain the same
                                If MarkAsUnread Then
                                    target.UnRead = True
                                End If

                                target.Save()

                                'Elimino l'elemento originale
                                Journal.Delete()
                                HasBeenMerged = True
                            End If

                        Case "IPM.Post"
                            ' Posts merge only attachments, importance and categories. No notes or
                            ' sensitivity are copied, and the target's UnRead flag is left as it
                            ' is.
                            Dim Post As Redemption.RDOPostItem = ReceivedObject
                            Dim target As Redemption.RDOPostItem = foundItem

                            Backup(foundMail)

                            ' Merging of attachments
                            If Not MergeAttachments(Post, target, False) Then
                                HasConflict = True
                            End If

                            'Merging of the importance (the highest is kept)
                            If Post.Importance > target.Importance Then
                                target.Importance = Post.Importance
                                LogMerge(target, Post, FTDuplicatesManager.DebugMode, "Merged Importance")
                            End If

                            ' Merging Category
                            If Not MergeCategories(Post, target) Then
                                HasConflict = True
                            End If

                            If Not HasConflict Then
                                target.Save()

                                'Elimino l'elemento originale
                                Post.Delete()
                                HasBeenMerged = True
                            End If

                        Case "IPM.Task"
                            Dim Task As Redemption.RDOTaskItem = ReceivedObject
                            Dim target As Redemption.RDOTaskItem = foundItem

                            ' The backup happens before the conflict checks, so it is taken even
                            ' when this task does not merge.
                            Backup(foundMail)

                            'Merging of the importance (the highest is kept)
                            If Task.Importance > target.Importance Then
                                target.Importance = Task.Importance
                                LogMerge(target, Task, FTDuplicatesManager.DebugMode, "Merged Importance")
                            End If

                            'Merging of sensitivity (the highest is kept)
                            If Task.Sensitivity > target.Sensitivity Then
                                target.Sensitivity = Task.Sensitivity
                                LogMerge(target, Task, FTDuplicatesManager.DebugMode, "Merged Sensitivity")
                            End If

                            ' Merging Category
                            If Not MergeCategories(Task, target) Then
                                HasConflict = True
                            End If

                            ' Merging of attachments
                            If Not MergeAttachments(Task, target, False) Then
                                HasConflict = True
                            End If

                            ' Notes are copied only when the target body is blank and the received
                            ' body has visible content once LF, CR and spaces are removed.
                            If Len(Replace(Replace(Replace(target.Body, vbLf, ""), vbCr, ""), " ", "")) = 0 And Len(Replace(Replace(Replace(Task.Body, vbLf, ""), vbCr, ""), " ", "")) <> 0 Then
                                target.Body = Task.Body
                                target.BodyFormat = Task.BodyFormat
                                LogMerge(target, Task, FTDuplicatesManager.DebugMode, "Merged Notes")
                            End If

                            If Not HasConflict Then

                                'If the target is unread it is going to remain the same
                                If MarkAsUnread Then
                                    target.UnRead = True
                                End If
                                target.Save()

                                'CAUTION: eliminate the original item
                                Task.Delete()
                                HasBeenMerged = True
                            End If


                        Case Else
                            LogMerge(foundItem, ReceivedObject, FTDuplicatesManager.DebugMode, "Can't merge, called conflict, MessageClass = " & ReceivedItem.MessageClass)
                            ' Any other class is logged and not merged. HasAnyConflict is set, so
                            ' unless a later candidate merges, the method ends in Conflict.
                            HasAnyConflict = True
                    End Select
                End If
                ' Checked for every candidate, including ones skipped for a different class.
                ' HasBeenMerged is only set inside a branch, so the first merge returns at once
                ' and the remaining candidates are not touched.
                If HasBeenMerged Then
                    Return FTDuplicatesManager.eUsrSelection.usrMergeItems
                End If
            Next

            ' Reached only when no candidate merged. Conflict receives the received item and the
            ' whole list, and its Short result is returned; without any conflict the function
            ' falls through and returns 0.
            If HasAnyConflict Then Return Conflict(ReceivedItem, foundItemsList, sIdentificator)

        Catch ex As Exception
            ' The exception is logged and swallowed, so the function returns 0, the same as when
            ' nothing merged and no conflict arose.
            FTErrorLogger.Log(ex)

        End Try
    End Function


End Class
