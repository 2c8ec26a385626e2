Imports Redemption

Partial Friend Class FTLib4Dups

    ''' <summary>
    ''' Copies each non-empty phone and fax field of oOldItem onto oBaseItem, one field at a time in
    ''' a fixed order. A value is skipped when its GetNumber result equals that of one of the base
    ''' fields checked for it. Otherwise it goes into the first empty slot in its chain. Returns
    ''' True only if every field was already present or found a slot. The block order decides which
    ''' field wins a shared fallback slot, so reordering the blocks changes the merge result.
    ''' </summary>
    Private Function MergePhones(ByVal oOldItem As RDOContactItem, ByVal oBaseItem As RDOContactItem) As Boolean
        ' Any exception while reading or writing contact properties is caught below, logged, and
        ' returned as False, the same as a conflict. Fields written before the exception stay set
        ' on oBaseItem, and nothing here undoes them.
        Try
            ' Len returns 0 for Nothing as well as for "", so an unset field on the old contact
            ' skips the whole block. Any nonzero length counts as True here.
            If Len(oOldItem.AssistantTelephoneNumber) Then
                ' Values are compared by their GetNumber results, not their raw text. The check
                ' covers the fallback slot as well as the matching field, so a number already
                ' parked in OtherTelephoneNumber is not copied a second time. This is plain And,
                ' not AndAlso, so every GetNumber call runs even after one pair already matches.
                If GetNumber(oBaseItem.AssistantTelephoneNumber, 0) <> GetNumber(oOldItem.AssistantTelephoneNumber, 0) And _
                   GetNumber(oBaseItem.OtherTelephoneNumber, 0) <> GetNumber(oOldItem.AssistantTelephoneNumber, 0) Then
                    ' This test also uses Len, so a base field holding Nothing counts as free.
                    If Len(oBaseItem.AssistantTelephoneNumber) = 0 Then
                        oBaseItem.AssistantTelephoneNumber = oOldItem.AssistantTelephoneNumber
                        LogMerge(oBaseItem, oOldItem, FTDuplicatesManager.DebugMode, "Merged AssistantTelephoneNumber")
                    ElseIf Len(oBaseItem.OtherTelephoneNumber) = 0 Then
                        ' OtherTelephoneNumber is the shared fallback for most phone blocks below,
                        ' and the first block that needs it takes it. For example, if the base has
                        ' Assistant filled and Other empty, the old Assistant number lands in
                        ' Other. A later old Car number then conflicts if the base Car field is
                        ' filled.
                        oBaseItem.OtherTelephoneNumber = oOldItem.AssistantTelephoneNumber
                        LogMerge(oBaseItem, oOldItem, FTDuplicatesManager.DebugMode, "Merged AssistantTelephoneNumber -> OtherTelephoneNumber")
                    Else
                        ' The conflict is logged before returning, and no block below runs. Later
                        ' fields of the old contact are not merged at all, while fields written by
                        ' earlier blocks stay on oBaseItem.
                        LogMerge(oBaseItem, oOldItem, FTDuplicatesManager.DebugMode, "Conflict on Assistant phone")
                        Return False
                    End If
                End If
            End If
            If Len(oOldItem.BusinessTelephoneNumber) Then
                ' Business and Business2 form a pair. Each block checks both of them plus Other,
                ' and falls back to the other member of the pair before Other.
                If GetNumber(oBaseItem.BusinessTelephoneNumber, 0) <> GetNumber(oOldItem.BusinessTelephoneNumber, 0) And _
                   GetNumber(oBaseItem.Business2TelephoneNumber, 0) <> GetNumber(oOldItem.BusinessTelephoneNumber, 0) And _
                   GetNumber(oBaseItem.OtherTelephoneNumber, 0) <> GetNumber(oOldItem.BusinessTelephoneNumber, 0) Then
                    If Len(oBaseItem.BusinessTelephoneNumber) = 0 Then
                        oBaseItem.BusinessTelephoneNumber = oOldItem.BusinessTelephoneNumber
                        LogMerge(oBaseItem, oOldItem, FTDuplicatesManager.DebugMode, "Merged BusinessTelephoneNumber")
                    ElseIf Len(oBaseItem.Business2TelephoneNumber) = 0 Then
                        oBaseItem.Business2TelephoneNumber = oOldItem.BusinessTelephoneNumber
                        LogMerge(oBaseItem, oOldItem, FTDuplicatesManager.DebugMode, "Merged BusinessTelephoneNumber -> Business2TelephoneNumber")
                    ElseIf Len(oBaseItem.OtherTelephoneNumber) = 0 Then
                        oBaseItem.OtherTelephoneNumber = oOldItem.BusinessTelephoneNumber
                        LogMerge(oBaseItem, oOldItem, FTDuplicatesManager.DebugMode, "Merged BusinessTelephoneNumber -> OtherTelephoneNumber")
                    Else
                        LogMerge(oBaseItem, oOldItem, FTDuplicatesManager.DebugMode, "Conflict on Business phone")
                        Return False
                    End If
                End If
            End If
            ' This mirrors the Business block. If that block has just filled Business2 from the
            ' old Business number, this one finds Business2 taken and moves on to Business and
            ' then Other.
            If Len(oOldItem.Business2TelephoneNumber) Then
                If GetNumber(oBaseItem.Business2TelephoneNumber, 0) <> GetNumber(oOldItem.Business2TelephoneNumber, 0) And _
                   GetNumber(oBaseItem.BusinessTelephoneNumber, 0) <> GetNumber(oOldItem.Business2TelephoneNumber, 0) And _
                   GetNumber(oBaseItem.OtherTelephoneNumber, 0) <> GetNumber(oOldItem.Business2TelephoneNumber, 0) Then
                    If Len(oBaseItem.Business2TelephoneNumber) = 0 Then
                        oBaseItem.Business2TelephoneNumber = oOldItem.Business2TelephoneNumber
                        LogMerge(oBaseItem, oOldItem, FTDuplicatesManager.DebugMode, "Merged Business2TelephoneNumber")
                    ElseIf Len(oBaseItem.BusinessTelephoneNumber) = 0 Then
                        oBaseItem.BusinessTelephoneNumber = oOldItem.Business2TelephoneNumber
                        LogMerge(oBaseItem, oOldItem, FTDuplicatesManager.DebugMode, "Merged Business2TelephoneNumber -> BusinessTelephoneNumber")
                    ElseIf Len(oBaseItem.OtherTelephoneNumber) = 0 Then
                        oBaseItem.OtherTelephoneNumber = oOldItem.Business2TelephoneNumber
                        LogMerge(oBaseItem, oOldItem, FTDuplicatesManager.DebugMode, "Merged Business2TelephoneNumber -> OtherTelephoneNumber")
                    Else
                        LogMerge(oBaseItem, oOldItem, FTDuplicatesManager.DebugMode, "Conflict on Business2 phone")
                        Return False
                    End If
                End If
            End If
            ' The fallback here is the fax slot OtherFaxNumber, not OtherTelephoneNumber.
            If Len(oOldItem.BusinessFaxNumber) Then
                If GetNumber(oBaseItem.BusinessFaxNumber, 0) <> GetNumber(oOldItem.BusinessFaxNumber, 0) And _
                   GetNumber(oBaseItem.OtherFaxNumber, 0) <> GetNumber(oOldItem.BusinessFaxNumber, 0) Then
                    If Len(oBaseItem.BusinessFaxNumber) = 0 Then
                        oBaseItem.BusinessFaxNumber = oOldItem.BusinessFaxNumber
                        LogMerge(oBaseItem, oOldItem, FTDuplicatesManager.DebugMode, "Merged BusinessFaxNumber")
                    ElseIf Len(oBaseItem.OtherFaxNumber) = 0 Then
                        oBaseItem.OtherFaxNumber = oOldItem.BusinessFaxNumber
                        LogMerge(oBaseItem, oOldItem, FTDuplicatesManager.DebugMode, "Merged BusinessFaxNumber -> OtherFaxNumber")
                    Else
                        LogMerge(oBaseItem, oOldItem, FTDuplicatesManager.DebugMode, "Conflict on Business fax phone")
                        Return False
                    End If
                End If
            End If
            If Len(oOldItem.CallbackTelephoneNumber) Then
                If GetNumber(oBaseItem.CallbackTelephoneNumber, 0) <> GetNumber(oOldItem.CallbackTelephoneNumber, 0) And _
                   GetNumber(oBaseItem.OtherTelephoneNumber, 0) <> GetNumber(oOldItem.CallbackTelephoneNumber, 0) Then
                    If Len(oBaseItem.CallbackTelephoneNumber) = 0 Then
                        oBaseItem.CallbackTelephoneNumber = oOldItem.CallbackTelephoneNumber
                        LogMerge(oBaseItem, oOldItem, FTDuplicatesManager.DebugMode, "Merged CallbackTelephoneNumber")
                    ElseIf Len(oBaseItem.OtherTelephoneNumber) = 0 Then
                        oBaseItem.OtherTelephoneNumber = oOldItem.CallbackTelephoneNumber
                        LogMerge(oBaseItem, oOldItem, FTDuplicatesManager.DebugMode, "Merged CallbackTelephoneNumber -> OtherTelephoneNumber")
                    Else
                        LogMerge(oBaseItem, oOldItem, FTDuplicatesManager.DebugMode, "Conflict on Callback phone")
                        Return False
                    End If
                End If
            End If
            If Len(oOldItem.CarTelephoneNumber) Then
                If GetNumber(oBaseItem.CarTelephoneNumber, 0) <> GetNumber(oOldItem.CarTelephoneNumber, 0) And _
                   GetNumber(oBaseItem.OtherTelephoneNumber, 0) <> GetNumber(oOldItem.CarTelephoneNumber, 0) Then
                    If Len(oBaseItem.CarTelephoneNumber) = 0 Then
                        oBaseItem.CarTelephoneNumber = oOldItem.CarTelephoneNumber
                        LogMerge(oBaseItem, oOldItem, FTDuplicatesManager.DebugMode, "Merged CarTelephoneNumber")
                    ElseIf Len(oBaseItem.OtherTelephoneNumber) = 0 Then
                        oBaseItem.OtherTelephoneNumber = oOldItem.CarTelephoneNumber
                        LogMerge(oBaseItem, oOldItem, FTDuplicatesManager.DebugMode, "Merged CarTelephoneNumber -> OtherTelephoneNumber")
                    Else
                        LogMerge(oBaseItem, oOldItem, FTDuplicatesManager.DebugMode, "Conflict on Car phone")
                        Return False
                    End If
                End If
            End If
            If Len(oOldItem.CompanyMainTelephoneNumber) Then
                If GetNumber(oBaseItem.CompanyMainTelephoneNumber, 0) <> GetNumber(oOldItem.CompanyMainTelephoneNumber, 0) And _
                   GetNumber(oBaseItem.OtherTelephoneNumber, 0) <> GetNumber(oOldItem.CompanyMainTelephoneNumber, 0) Then
                    If Len(oBaseItem.CompanyMainTelephoneNumber) = 0 Then
                        oBaseItem.CompanyMainTelephoneNumber = oOldItem.CompanyMainTelephoneNumber
                        LogMerge(oBaseItem, oOldItem, FTDuplicatesManager.DebugMode, "Merged CompanyMainTelephoneNumber")
                    ElseIf Len(oBaseItem.OtherTelephoneNumber) = 0 Then
                        oBaseItem.OtherTelephoneNumber = oOldItem.CompanyMainTelephoneNumber
                        LogMerge(oBaseItem, oOldItem, FTDuplicatesManager.DebugMode, "Merged CompanyMainTelephoneNumber -> OtherTelephoneNumber")
                    Else
                        LogMerge(oBaseItem, oOldItem, FTDuplicatesManager.DebugMode, "Conflict on Company phone")
                        Return False
                    End If
                End If
            End If
            ' Home and Home2 form a pair like Business and Business2. Each checks both plus Other,
            ' and falls back to its partner first.
            If Len(oOldItem.HomeTelephoneNumber) Then
                If GetNumber(oBaseItem.HomeTelephoneNumber, 0) <> GetNumber(oOldItem.HomeTelephoneNumber, 0) And _
                    GetNumber(oBaseItem.Home2TelephoneNumber, 0) <> GetNumber(oOldItem.HomeTelephoneNumber, 0) And _
                    GetNumber(oBaseItem.OtherTelephoneNumber, 0) <> GetNumber(oOldItem.HomeTelephoneNumber, 0) Then
                    If Len(oBaseItem.HomeTelephoneNumber) = 0 Then
                        oBaseItem.HomeTelephoneNumber = oOldItem.HomeTelephoneNumber
                        LogMerge(oBaseItem, oOldItem, FTDuplicatesManager.DebugMode, "Merged HomeTelephoneNumber")
                    ElseIf Len(oBaseItem.Home2TelephoneNumber) = 0 Then
                        oBaseItem.Home2TelephoneNumber = oOldItem.HomeTelephoneNumber
                        LogMerge(oBaseItem, oOldItem, FTDuplicatesManager.DebugMode, "Merged HomeTelephoneNumber -> Home2TelephoneNumber")
                    ElseIf Len(oBaseItem.OtherTelephoneNumber) = 0 Then
                        oBaseItem.OtherTelephoneNumber = oOldItem.HomeTelephoneNumber
                        LogMerge(oBaseItem, oOldItem, FTDuplicatesManager.DebugMode, "Merged HomeTelephoneNumber -> OtherTelephoneNumber")
                    Else
                        LogMerge(oBaseItem, oOldItem, FTDuplicatesManager.DebugMode, "Conflict on Home phone")
                        Return False
                    End If
                End If
            End If
            If Len(oOldItem.Home2TelephoneNumber) Then
                If GetNumber(oBaseItem.Home2TelephoneNumber, 0) <> GetNumber(oOldItem.Home2TelephoneNumber, 0) And _
                    GetNumber(oBaseItem.HomeTelephoneNumber, 0) <> GetNumber(oOldItem.Home2TelephoneNumber, 0) And _
                    GetNumber(oBaseItem.OtherTelephoneNumber, 0) <> GetNumber(oOldItem.Home2TelephoneNumber, 0) Then
                    If Len(oBaseItem.Home2TelephoneNumber) = 0 Then
                        oBaseItem.Home2TelephoneNumber = oOldItem.Home2TelephoneNumber
                        LogMerge(oBaseItem, oOldItem, FTDuplicatesManager.DebugMode, "Merged Home2TelephoneNumber")
                    ElseIf Len(oBaseItem.HomeTelephoneNumber) = 0 Then
                        oBaseItem.HomeTelephoneNumber = oOldItem.Home2TelephoneNumber
                        LogMerge(oBaseItem, oOldItem, FTDuplicatesManager.DebugMode, "Merged Home2TelephoneNumber -> HomeTelephoneNumber")
                    ElseIf Len(oBaseItem.OtherTelephoneNumber) = 0 Then
                        oBaseItem.OtherTelephoneNumber = oOldItem.Home2TelephoneNumber
                        LogMerge(oBaseItem, oOldItem, FTDuplicatesManager.DebugMode, "Merged Home2TelephoneNumber -> OtherTelephoneNumber")
                    Else
                        LogMerge(oBaseItem, oOldItem, FTDuplicatesManager.DebugMode, "Conflict on Home2 phone")
                        Return False
                    End If
                End If
            End If
            ' Home fax uses OtherFaxNumber both in its duplicate check and as its fallback.
            If Len(oOldItem.HomeFaxNumber) Then
                If GetNumber(oBaseItem.HomeFaxNumber, 0) <> GetNumber(oOldItem.HomeFaxNumber, 0) And _
                   GetNumber(oBaseItem.OtherFaxNumber, 0) <> GetNumber(oOldItem.HomeFaxNumber, 0) Then
                    If Len(oBaseItem.HomeFaxNumber) = 0 Then
                        oBaseItem.HomeFaxNumber = oOldItem.HomeFaxNumber
                        LogMerge(oBaseItem, oOldItem, FTDuplicatesManager.DebugMode, "Merged HomeFaxNumber")
                    ElseIf Len(oBaseItem.OtherFaxNumber) = 0 Then
                        oBaseItem.OtherFaxNumber = oOldItem.HomeFaxNumber
                        LogMerge(oBaseItem, oOldItem, FTDuplicatesManager.DebugMode, "Merged HomeFaxNumber -> OtherFaxNumber")
                    Else
                        LogMerge(oBaseItem, oOldItem, FTDuplicatesManager.DebugMode, "Conflict on Home fax phone")
                        Return False
                    End If
                End If
            End If
            If Len(oOldItem.ISDNNumber) Then
                If GetNumber(oBaseItem.ISDNNumber, 0) <> GetNumber(oOldItem.ISDNNumber, 0) And _
                   GetNumber(oBaseItem.OtherTelephoneNumber, 0) <> GetNumber(oOldItem.ISDNNumber, 0) Then
                    If Len(oBaseItem.ISDNNumber) = 0 Then
                        oBaseItem.ISDNNumber = oOldItem.ISDNNumber
                        LogMerge(oBaseItem, oOldItem, FTDuplicatesManager.DebugMode, "Merged ISDNNumber")
                    ElseIf Len(oBaseItem.OtherTelephoneNumber) = 0 Then
                        oBaseItem.OtherTelephoneNumber = oOldItem.ISDNNumber
                        LogMerge(oBaseItem, oOldItem, FTDuplicatesManager.DebugMode, "Merged ISDNNumber -> OtherTelephoneNumber")
                    Else
                        LogMerge(oBaseItem, oOldItem, FTDuplicatesManager.DebugMode, "Conflict on ISDN phone")
                        Return False
                    End If
                End If
            End If
            ' Mobile falls back to Primary before Other. Because the Primary block runs later, its
            ' old value can then be pushed further down its own chain. For example, if the base
            ' has Mobile filled and Primary empty, and the old contact has Mobile M and a
            ' different Primary P, then M goes into Primary and P goes into Business if Business
            ' is empty.
            If Len(oOldItem.MobileTelephoneNumber) Then
                If GetNumber(oBaseItem.MobileTelephoneNumber, 0) <> GetNumber(oOldItem.MobileTelephoneNumber, 0) And _
                   GetNumber(oBaseItem.PrimaryTelephoneNumber, 0) <> GetNumber(oOldItem.MobileTelephoneNumber, 0) And _
                   GetNumber(oBaseItem.OtherTelephoneNumber, 0) <> GetNumber(oOldItem.MobileTelephoneNumber, 0) Then
                    If Len(oBaseItem.MobileTelephoneNumber) = 0 Then
                        oBaseItem.MobileTelephoneNumber = oOldItem.MobileTelephoneNumber
                        LogMerge(oBaseItem, oOldItem, FTDuplicatesManager.DebugMode, "Merged MobileTelephoneNumber")
                    ElseIf Len(oBaseItem.PrimaryTelephoneNumber) = 0 Then
                        oBaseItem.PrimaryTelephoneNumber = oOldItem.MobileTelephoneNumber
                        LogMerge(oBaseItem, oOldItem, FTDuplicatesManager.DebugMode, "Merged MobileTelephoneNumber -> PrimaryTelephoneNumber")
                    ElseIf Len(oBaseItem.OtherTelephoneNumber) = 0 Then
                        oBaseItem.OtherTelephoneNumber = oOldItem.MobileTelephoneNumber
                        LogMerge(oBaseItem, oOldItem, FTDuplicatesManager.DebugMode, "Merged MobileTelephoneNumber -> OtherTelephoneNumber")
                    Else
                        LogMerge(oBaseItem, oOldItem, FTDuplicatesManager.DebugMode, "Conflict on Mobile phone")
                        Return False
                    End If
                End If
            End If
            ' Other fax is checked against all three base fax slots and falls back to Business
            ' fax, then Home fax. It runs after the Business fax and Home fax blocks, so
            ' OtherFaxNumber may already have been filled during this call.
            If Len(oOldItem.OtherFaxNumber) Then
                If GetNumber(oBaseItem.OtherFaxNumber, 0) <> GetNumber(oOldItem.OtherFaxNumber, 0) And _
                   GetNumber(oBaseItem.BusinessFaxNumber, 0) <> GetNumber(oOldItem.OtherFaxNumber, 0) And _
                   GetNumber(oBaseItem.HomeFaxNumber, 0) <> GetNumber(oOldItem.OtherFaxNumber, 0) Then
                    If Len(oBaseItem.OtherFaxNumber) = 0 Then
                        oBaseItem.OtherFaxNumber = oOldItem.OtherFaxNumber
                        LogMerge(oBaseItem, oOldItem, FTDuplicatesManager.DebugMode, "Merged OtherFaxNumber")
                    ElseIf Len(oBaseItem.BusinessFaxNumber) = 0 Then
                        oBaseItem.BusinessFaxNumber = oOldItem.OtherFaxNumber
                        LogMerge(oBaseItem, oOldItem, FTDuplicatesManager.DebugMode, "Merged OtherFaxNumber -> BusinessFaxNumber")
                    ElseIf Len(oBaseItem.HomeFaxNumber) = 0 Then
                        oBaseItem.HomeFaxNumber = oOldItem.OtherFaxNumber
                        LogMerge(oBaseItem, oOldItem, FTDuplicatesManager.DebugMode, "Merged OtherFaxNumber -> HomeFaxNumber")
                    Else
                        LogMerge(oBaseItem, oOldItem, FTDuplicatesManager.DebugMode, "Conflict on Other fax phone")
                        Return False
                    End If
                End If
            End If
            ' Other phone has no fallback. Once the base Other holds a different number, including
            ' one moved there earlier in this call, the merge fails here.
            If Len(oOldItem.OtherTelephoneNumber) Then
                If GetNumber(oBaseItem.OtherTelephoneNumber, 0) <> GetNumber(oOldItem.OtherTelephoneNumber, 0) Then
                    If Len(oBaseItem.OtherTelephoneNumber) = 0 Then
                        oBaseItem.OtherTelephoneNumber = oOldItem.OtherTelephoneNumber
                        LogMerge(oBaseItem, oOldItem, FTDuplicatesManager.DebugMode, "Merged OtherTelephoneNumber")
                    Else
                        LogMerge(oBaseItem, oOldItem, FTDuplicatesManager.DebugMode, "Conflict on Other phone")
                        Return False
                    End If
                End If
            End If
            If Len(oOldItem.PagerNumber) Then
                If GetNumber(oBaseItem.PagerNumber, 0) <> GetNumber(oOldItem.PagerNumber, 0) And _
                   GetNumber(oBaseItem.OtherTelephoneNumber, 0) <> GetNumber(oOldItem.PagerNumber, 0) Then
                    If Len(oBaseItem.PagerNumber) = 0 Then
                        oBaseItem.PagerNumber = oOldItem.PagerNumber
                        LogMerge(oBaseItem, oOldItem, FTDuplicatesManager.DebugMode, "Merged PagerNumber")
                    ElseIf Len(oBaseItem.OtherTelephoneNumber) = 0 Then
                        oBaseItem.OtherTelephoneNumber = oOldItem.PagerNumber
                        LogMerge(oBaseItem, oOldItem, FTDuplicatesManager.DebugMode, "Merged PagerNumber -> OtherTelephoneNumber")
                    Else
                        LogMerge(oBaseItem, oOldItem, FTDuplicatesManager.DebugMode, "Conflict on Pager phone")
                        Return False
                    End If
                End If
            End If
            ' Primary has the longest chain: Primary, Business, Business2, Home, Home2, Other. Its
            ' duplicate check covers all six, so a Primary number already sitting in any of them
            ' is not copied. Mobile is not in this check.
            If Len(oOldItem.PrimaryTelephoneNumber) Then
                If GetNumber(oBaseItem.PrimaryTelephoneNumber, 0) <> GetNumber(oOldItem.PrimaryTelephoneNumber, 0) And _
                   GetNumber(oBaseItem.BusinessTelephoneNumber, 0) <> GetNumber(oOldItem.PrimaryTelephoneNumber, 0) And _
                   GetNumber(oBaseItem.Business2TelephoneNumber, 0) <> GetNumber(oOldItem.PrimaryTelephoneNumber, 0) And _
                   GetNumber(oBaseItem.HomeTelephoneNumber, 0) <> GetNumber(oOldItem.PrimaryTelephoneNumber, 0) And _
                   GetNumber(oBaseItem.Home2TelephoneNumber, 0) <> GetNumber(oOldItem.PrimaryTelephoneNumber, 0) And _
                   GetNumber(oBaseItem.OtherTelephoneNumber, 0) <> GetNumber(oOldItem.PrimaryTelephoneNumber, 0) Then
                    If Len(oBaseItem.PrimaryTelephoneNumber) = 0 Then
                        oBaseItem.PrimaryTelephoneNumber = oOldItem.PrimaryTelephoneNumber
                        LogMerge(oBaseItem, oOldItem, FTDuplicatesManager.DebugMode, "Merged PrimaryTelephoneNumber")
                    ElseIf Len(oBaseItem.BusinessTelephoneNumber) = 0 Then
                        oBaseItem.BusinessTelephoneNumber = oOldItem.PrimaryTelephoneNumber
                        LogMerge(oBaseItem, oOldItem, FTDuplicatesManager.DebugMode, "Merged PrimaryTelephoneNumber -> BusinessTelephoneNumber")
                    ElseIf Len(oBaseItem.Business2TelephoneNumber) = 0 Then
                        oBaseItem.Business2TelephoneNumber = oOldItem.PrimaryTelephoneNumber
                        LogMerge(oBaseItem, oOldItem, FTDuplicatesManager.DebugMode, "Merged PrimaryTelephoneNumber -> Business2TelephoneNumber")
                    ElseIf Len(oBaseItem.HomeTelephoneNumber) = 0 Then
                        oBaseItem.HomeTelephoneNumber = oOldItem.PrimaryTelephoneNumber
                        LogMerge(oBaseItem, oOldItem, FTDuplicatesManager.DebugMode, "Merged PrimaryTelephoneNumber -> HomeTelephoneNumber")
                    ElseIf Len(oBaseItem.Home2TelephoneNumber) = 0 Then
                        oBaseItem.Home2TelephoneNumber = oOldItem.PrimaryTelephoneNumber
                        LogMerge(oBaseItem, oOldItem, FTDuplicatesManager.DebugMode, "Merged PrimaryTelephoneNumber -> Home2TelephoneNumber")
                    ElseIf Len(oBaseItem.OtherTelephoneNumber) = 0 Then
                        oBaseItem.OtherTelephoneNumber = oOldItem.PrimaryTelephoneNumber
                        LogMerge(oBaseItem, oOldItem, FTDuplicatesManager.DebugMode, "Merged PrimaryTelephoneNumber -> OtherTelephoneNumber")
                    Else
                        LogMerge(oBaseItem, oOldItem, FTDuplicatesManager.DebugMode, "Conflict on Primary phone")
                        Return False
                    End If
                End If
            End If
            If Len(oOldItem.RadioTelephoneNumber) Then
                If GetNumber(oBaseItem.RadioTelephoneNumber, 0) <> GetNumber(oOldItem.RadioTelephoneNumber, 0) And _
                   GetNumber(oBaseItem.OtherTelephoneNumber, 0) <> GetNumber(oOldItem.RadioTelephoneNumber, 0) Then
                    If Len(oBaseItem.RadioTelephoneNumber) = 0 Then
                        oBaseItem.RadioTelephoneNumber = oOldItem.RadioTelephoneNumber
                        LogMerge(oBaseItem, oOldItem, FTDuplicatesManager.DebugMode, "Merged RadioTelephoneNumber")
                    ElseIf Len(oBaseItem.OtherTelephoneNumber) = 0 Then
                        oBaseItem.OtherTelephoneNumber = oOldItem.RadioTelephoneNumber
                        LogMerge(oBaseItem, oOldItem, FTDuplicatesManager.DebugMode, "Merged RadioTelephoneNumber -> OtherTelephoneNumber")
                    Else
                        LogMerge(oBaseItem, oOldItem, FTDuplicatesManager.DebugMode, "Conflict on Radio phone")
                        Return False
                    End If
                End If
            End If
            If Len(oOldItem.TelexNumber) Then
                If GetNumber(oBaseItem.TelexNumber, 0) <> GetNumber(oOldItem.TelexNumber, 0) And _
                   GetNumber(oBaseItem.OtherTelephoneNumber, 0) <> GetNumber(oOldItem.TelexNumber, 0) Then
                    If Len(oBaseItem.TelexNumber) = 0 Then
                        oBaseItem.TelexNumber = oOldItem.TelexNumber
                        LogMerge(oBaseItem, oOldItem, FTDuplicatesManager.DebugMode, "Merged TelexNumber")
                    ElseIf Len(oBaseItem.OtherTelephoneNumber) = 0 Then
                        oBaseItem.OtherTelephoneNumber = oOldItem.TelexNumber
                        LogMerge(oBaseItem, oOldItem, FTDuplicatesManager.DebugMode, "Merged TelexNumber -> OtherTelephoneNumber")
                    Else
                        LogMerge(oBaseItem, oOldItem, FTDuplicatesManager.DebugMode, "Conflict on Telex phone")
                        Return False
                    End If
                End If
            End If
            If Len(oOldItem.TTYTDDTelephoneNumber) Then
                If GetNumber(oBaseItem.TTYTDDTelephoneNumber, 0) <> GetNumber(oOldItem.TTYTDDTelephoneNumber, 0) And _
                   GetNumber(oBaseItem.OtherTelephoneNumber, 0) <> GetNumber(oOldItem.TTYTDDTelephoneNumber, 0) Then
                    If Len(oBaseItem.TTYTDDTelephoneNumber) = 0 Then
                        oBaseItem.TTYTDDTelephoneNumber = oOldItem.TTYTDDTelephoneNumber
                        LogMerge(oBaseItem, oOldItem, FTDuplicatesManager.DebugMode, "Merged TTYTDDTelephoneNumber")
                    ElseIf Len(oBaseItem.OtherTelephoneNumber) = 0 Then
                        oBaseItem.OtherTelephoneNumber = oOldItem.TTYTDDTelephoneNumber
                        LogMerge(oBaseItem, oOldItem, FTDuplicatesManager.DebugMode, "Merged TTYTDDTelephoneNumber -> OtherTelephoneNumber")
                    Else
                        LogMerge(oBaseItem, oOldItem, FTDuplicatesManager.DebugMode, "Conflict on TTY/TDD phone")
                        Return False
                    End If
                End If
            End If
            ' This is reached only when every non-empty old field either matched a base field or
            ' was placed.
            Return True
        Catch ex As Exception
            ' The caller cannot tell this False from a conflict. Only the error log separates the
            ' two cases.
            FTErrorLogger.Log(ex)
            Return False
        End Try
    End Function

End Class
