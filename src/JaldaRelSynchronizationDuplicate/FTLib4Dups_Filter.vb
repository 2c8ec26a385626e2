' Builds a Redemption table restriction that selects the items that could be duplicates of a given
' Outlook item, with key fields chosen by the item's message class. The caller's filter gets a
' top-level AND, and each class adds its own nested group of tests. Content tests compare strings
' without regard to case, and property tests compare numbers or times, with each time matched
' inside a window of one second either side. A contact with no name, company or email falls back
' to its phone numbers, which are expanded into many formatted variants and OR'ed across every
' phone tag. When an item has nothing to match on, the procedure sets the ByRef Filter to Nothing
' so the caller can tell there is nothing to search for; any other error is logged, and the filter
' is left as far as it was built.
Imports JaldaRel.Synchronization.DuplicateManagement.FTDuplicatesManager

Partial Friend Class FTLib4Dups

    ''' <summary>
    ''' Fills the Filter passed in rather than returning a new one; Filter is ByRef only so that it
    ''' can be set to Nothing when the item offers no usable key. Every member of oItem is reached
    ''' through late binding, so a missing property shows up as a runtime exception that the outer
    ''' Catch logs.
    ''' </summary>
    Private Sub GetFilter(ByVal oItem As Object, ByRef Filter As Redemption.TableFilter)

        Try
            Dim flt As Object = Nothing, rst As Object = Nothing
            Dim upperflt As Object = Nothing, upperrst As Object = Nothing
            ' Becomes True only after at least one phone-number variant has been added in the
            ' contact fallback; if it stays False there, the filter is discarded.
            Dim IsAnyPhoneNumber As Boolean
            Dim oDate As Date
            Dim sEmailAddress, sComparingValue, sNumberVariant, sFormattedNumber As String
            ' nSeparators is filled by GetNumber through its second argument and bounds the group
            ' loop. iField, iFormat, iGroup and iPos are loop counters declared as Short, so
            ' iLength and iPos are limited to Short range.
            Dim nSeparators, iLength, iField, iFormat, iGroup, iPos As Short
            sEmailAddress = ""
            sComparingValue = ""
            sFormattedNumber = ""
            sNumberVariant = ""

            ' Guard clause: with no item or no filter object there is nothing to build, and the
            ' caller's Filter is left exactly as it was passed in.
            If oItem Is Nothing Or Filter Is Nothing Then Exit Sub

            ' Makes the root restriction an AND. Each branch below hangs its own group under this
            ' root, so every test added is required unless it sits inside an OR group.
            flt = Filter.SetKind(Redemption.RestrictionKind.RES_AND)
            Dim sAuthorName As String = ""
            ' Branches on the exact message class string; derived classes such as
            ' "IPM.Note.Something" do not match these cases and fall through to Case Else.
            Select Case oItem.MessageClass

                Case "IPM.Appointment"
                    ' Len used as a condition is True for any non-zero length. A named appointment
                    ' is matched on its subject; without a subject, its duration is used instead.
                    If Len(oItem.Subject) Then
                        upperflt = flt.add(Redemption.RestrictionKind.RES_AND)
                        rst = upperflt.add(Redemption.RestrictionKind.RES_CONTENT)
                        ' Without a substring or prefix flag, a MAPI content restriction compares
                        ' the whole string, so only case differences are tolerated here.
                        rst.ulFuzzyLevel = Redemption.ContentFuzzyLevel.FL_IGNORECASE
                        rst.ulPropTag = &H37001E
                        rst.lpProp = oItem.Subject
                    Else
                        upperflt = flt.add(Redemption.RestrictionKind.RES_AND)
                        rst = upperflt.add(Redemption.RestrictionKind.RES_PROPERTY)
                        rst.relop = Redemption.PropsRelop.RELOP_EQ
                        ' GetIDsFromNames returns the tag of a named property in the given
                        ' property set. Adding &H3 puts the MAPI long-integer type in the low
                        ' word, so the comparison is against an integer duration.
                        rst.ulPropTag = (oItem.GetIDsFromNames("{00062002-0000-0000-C000-000000000046}", &H8213S) + &H3S)
                        rst.lpProp = oItem.Duration
                    End If
                    ' The LE and GE pair on the same time tag forms an inclusive window around the
                    ' item's start. For example, a start that converts to 09:00:00 UTC matches
                    ' stored values from 08:59:59 to 09:00:01. The &H40 suffix is the MAPI time
                    ' type.
                    rst = upperflt.add(Redemption.RestrictionKind.RES_PROPERTY)
                    rst.relop = Redemption.PropsRelop.RELOP_LE
                    rst.ulPropTag = (oItem.GetIDsFromNames("{00062002-0000-0000-C000-000000000046}", &H820DS) + &H40S)
                    oDate = oItem.Start
                    ' MAPI stores times in UTC, so the local Start value is converted before the
                    ' one-second margin is added.
                    rst.lpProp = DateAdd(DateInterval.Second, 1, oDate.ToUniversalTime)
                    rst = upperflt.add(Redemption.RestrictionKind.RES_PROPERTY)
                    rst.relop = Redemption.PropsRelop.RELOP_GE
                    rst.ulPropTag = (oItem.GetIDsFromNames("{00062002-0000-0000-C000-000000000046}", &H820DS) + &H40S)
                    rst.lpProp = DateAdd(DateInterval.Second, -1, oDate.ToUniversalTime)
                ' Contacts are keyed by the first available of three identities: name, then
                ' company, then email addresses, then phone numbers. Each later one is used only
                ' when all the earlier ones are empty.
                Case "IPM.Contact"
                    ' VB's Or evaluates both sides. Either name being non-empty selects name
                    ' matching, and the Else path is reached only when both are empty.
                    If Len(oItem.FirstName) <> 0 Or Len(oItem.LastName) <> 0 Then
                        upperflt = flt.add(Redemption.RestrictionKind.RES_AND)
                        ' Each name sits in its own single-member OR under the AND group, so when
                        ' both names are present, both must match as whole strings without regard
                        ' to case. If only one name is present, only that one is tested.
                        If Len(oItem.FirstName) Then
                            rst = upperflt.add(Redemption.RestrictionKind.RES_OR)
                            upperrst = rst.add(Redemption.RestrictionKind.RES_CONTENT)
                            upperrst.ulFuzzyLevel = Redemption.ContentFuzzyLevel.FL_IGNORECASE
                            upperrst.ulPropTag = &H3A06001E
                            upperrst.lpProp = oItem.FirstName
                        End If
                        ' Same pattern for the last name. A contact with only a last name is
                        ' matched on that alone, so it could match a contact that also has a first
                        ' name.
                        If Len(oItem.LastName) Then
                            rst = upperflt.add(Redemption.RestrictionKind.RES_OR)
                            upperrst = rst.add(Redemption.RestrictionKind.RES_CONTENT)
                            upperrst.ulFuzzyLevel = Redemption.ContentFuzzyLevel.FL_IGNORECASE
                            upperrst.ulPropTag = &H3A11001E
                            upperrst.lpProp = oItem.LastName
                        End If
                    Else
                        ' Spaces are stripped before the length test, so a company name made only
                        ' of blanks counts as empty and moves on to the email check.
                        If Len(Replace(oItem.CompanyName, " ", "")) Then
                            upperflt = flt.add(Redemption.RestrictionKind.RES_OR)
                            rst = upperflt.add(Redemption.RestrictionKind.RES_CONTENT)
                            rst.ulFuzzyLevel = Redemption.ContentFuzzyLevel.FL_IGNORECASE
                            rst.ulPropTag = &H3A16001E
                            rst.lpProp = oItem.CompanyName
                        Else
                            ' The OR group is created before the email and phone checks so that
                            ' both fallbacks can add alternatives to it. An item then matches if
                            ' any one of those alternatives matches.
                            upperflt = flt.add(Redemption.RestrictionKind.RES_OR)
                            ' Any non-empty email address selects email matching. Phone numbers
                            ' are only used when all three addresses are empty.
                            If Len(oItem.Email1Address) Or Len(oItem.Email2Address) Or Len(oItem.Email3Address) Then
                                ' Each non-blank address is tested against all three stored email
                                ' properties of the other contact, so an address saved in a
                                ' different slot still matches. At most nine content tests are
                                ' added, three per address.
                                For iField = 1 To 3
                                    Select Case iField
                                        Case 1 : sEmailAddress = oItem.Email1Address
                                        Case 2 : sEmailAddress = oItem.Email2Address
                                        Case 3 : sEmailAddress = oItem.Email3Address
                                    End Select
                                    If Len(Replace(sEmailAddress, " ", "")) Then
                                        rst = upperflt.add(Redemption.RestrictionKind.RES_CONTENT)
                                        rst.ulFuzzyLevel = Redemption.ContentFuzzyLevel.FL_IGNORECASE
                                        ' The same named property set is looked up for three
                                        ' different property IDs, and &H1E adds the 8-bit string
                                        ' type. The tag is fetched again on every use rather than
                                        ' cached.
                                        rst.ulPropTag = (oItem.GetIDsFromNames("{00062004-0000-0000-C000-000000000046}", &H8083S) + &H1ES)
                                        rst.lpProp = sEmailAddress
                                        rst = upperflt.add(Redemption.RestrictionKind.RES_CONTENT)
                                        rst.ulFuzzyLevel = Redemption.ContentFuzzyLevel.FL_IGNORECASE
                                        rst.ulPropTag = (oItem.GetIDsFromNames("{00062004-0000-0000-C000-000000000046}", &H8093S) + &H1ES)
                                        rst.lpProp = sEmailAddress
                                        rst = upperflt.add(Redemption.RestrictionKind.RES_CONTENT)
                                        rst.ulFuzzyLevel = Redemption.ContentFuzzyLevel.FL_IGNORECASE
                                        rst.ulPropTag = (oItem.GetIDsFromNames("{00062004-0000-0000-C000-000000000046}", &H80A3S) + &H1ES)
                                        rst.lpProp = sEmailAddress
                                    End If
                                Next
                            Else
                                ' Phone fallback: for each of the 19 phone fields, the select adds
                                ' a substring test of the raw value against that field's own tag.
                                ' The shared block after it then adds the formatted variants of
                                ' the same value against all 19 tags.
                                For iField = 1 To 19
                                    Select Case iField
                                        ' sComparingValue is overwritten for every iField, so the
                                        ' check after the Select always sees the current field's
                                        ' value. A blank field adds nothing in either place.
                                        Case 1 : sComparingValue = oItem.AssistantTelephoneNumber
                                            If Len(Replace(sComparingValue, " ", "")) Then
                                                upperrst = upperflt.add(Redemption.RestrictionKind.RES_CONTENT)
                                                ' FL_SUBSTRING makes this a contains-match, so a
                                                ' stored number that embeds this value, such as one
                                                ' with an extension appended, still matches.
                                                upperrst.ulFuzzyLevel = Redemption.ContentFuzzyLevel.FL_IGNORECASE Or Redemption.ContentFuzzyLevel.FL_SUBSTRING
                                                upperrst.ulPropTag = &H3A2E001E
                                                upperrst.lpProp = sComparingValue
                                            End If
                                        Case 2 : sComparingValue = oItem.BusinessTelephoneNumber
                                            If Len(Replace(sComparingValue, " ", "")) Then
                                                upperrst = upperflt.add(Redemption.RestrictionKind.RES_CONTENT)
                                                upperrst.ulFuzzyLevel = Redemption.ContentFuzzyLevel.FL_IGNORECASE Or Redemption.ContentFuzzyLevel.FL_SUBSTRING
                                                upperrst.ulPropTag = &H3A08001E
                                                upperrst.lpProp = sComparingValue
                                            End If
                                        Case 3 : sComparingValue = oItem.Business2TelephoneNumber
                                            If Len(Replace(sComparingValue, " ", "")) Then
                                                upperrst = upperflt.add(Redemption.RestrictionKind.RES_CONTENT)
                                                upperrst.ulFuzzyLevel = Redemption.ContentFuzzyLevel.FL_IGNORECASE Or Redemption.ContentFuzzyLevel.FL_SUBSTRING
                                                upperrst.ulPropTag = &H3A1B001E
                                                upperrst.lpProp = sComparingValue
                                            End If
                                        Case 4 : sComparingValue = oItem.BusinessFaxNumber
                                            If Len(Replace(sComparingValue, " ", "")) Then
                                                upperrst = upperflt.add(Redemption.RestrictionKind.RES_CONTENT)
                                                upperrst.ulFuzzyLevel = Redemption.ContentFuzzyLevel.FL_IGNORECASE Or Redemption.ContentFuzzyLevel.FL_SUBSTRING
                                                upperrst.ulPropTag = &H3A24001E
                                                upperrst.lpProp = sComparingValue
                                            End If
                                        Case 5 : sComparingValue = oItem.CallbackTelephoneNumber
                                            If Len(Replace(sComparingValue, " ", "")) Then
                                                upperrst = upperflt.add(Redemption.RestrictionKind.RES_CONTENT)
                                                upperrst.ulFuzzyLevel = Redemption.ContentFuzzyLevel.FL_IGNORECASE Or Redemption.ContentFuzzyLevel.FL_SUBSTRING
                                                upperrst.ulPropTag = &H3A02001E
                                                upperrst.lpProp = sComparingValue
                                            End If
                                        Case 6 : sComparingValue = oItem.CarTelephoneNumber
                                            If Len(Replace(sComparingValue, " ", "")) Then
                                                upperrst = upperflt.add(Redemption.RestrictionKind.RES_CONTENT)
                                                upperrst.ulFuzzyLevel = Redemption.ContentFuzzyLevel.FL_IGNORECASE Or Redemption.ContentFuzzyLevel.FL_SUBSTRING
                                                upperrst.ulPropTag = &H3A1E001E
                                                upperrst.lpProp = sComparingValue
                                            End If
                                        Case 7 : sComparingValue = oItem.CompanyMainTelephoneNumber
                                            If Len(Replace(sComparingValue, " ", "")) Then
                                                upperrst = upperflt.add(Redemption.RestrictionKind.RES_CONTENT)
                                                upperrst.ulFuzzyLevel = Redemption.ContentFuzzyLevel.FL_IGNORECASE Or Redemption.ContentFuzzyLevel.FL_SUBSTRING
                                                upperrst.ulPropTag = &H3A57001E
                                                upperrst.lpProp = sComparingValue
                                            End If
                                        Case 8 : sComparingValue = oItem.HomeTelephoneNumber
                                            If Len(Replace(sComparingValue, " ", "")) Then
                                                upperrst = upperflt.add(Redemption.RestrictionKind.RES_CONTENT)
                                                upperrst.ulFuzzyLevel = Redemption.ContentFuzzyLevel.FL_IGNORECASE Or Redemption.ContentFuzzyLevel.FL_SUBSTRING
                                                upperrst.ulPropTag = &H3A09001E
                                                upperrst.lpProp = sComparingValue
                                            End If
                                        Case 9 : sComparingValue = oItem.Home2TelephoneNumber
                                            If Len(Replace(sComparingValue, " ", "")) Then
                                                upperrst = upperflt.add(Redemption.RestrictionKind.RES_CONTENT)
                                                upperrst.ulFuzzyLevel = Redemption.ContentFuzzyLevel.FL_IGNORECASE Or Redemption.ContentFuzzyLevel.FL_SUBSTRING
                                                upperrst.ulPropTag = &H3A2F001E
                                                upperrst.lpProp = sComparingValue
                                            End If
                                        Case 10 : sComparingValue = oItem.HomeFaxNumber
                                            If Len(Replace(sComparingValue, " ", "")) Then
                                                upperrst = upperflt.add(Redemption.RestrictionKind.RES_CONTENT)
                                                upperrst.ulFuzzyLevel = Redemption.ContentFuzzyLevel.FL_IGNORECASE Or Redemption.ContentFuzzyLevel.FL_SUBSTRING
                                                upperrst.ulPropTag = &H3A25001E
                                                upperrst.lpProp = sComparingValue
                                            End If
                                        Case 11 : sComparingValue = oItem.ISDNNumber
                                            If Len(Replace(sComparingValue, " ", "")) Then
                                                upperrst = upperflt.add(Redemption.RestrictionKind.RES_CONTENT)
                                                upperrst.ulFuzzyLevel = Redemption.ContentFuzzyLevel.FL_IGNORECASE Or Redemption.ContentFuzzyLevel.FL_SUBSTRING
                                                upperrst.ulPropTag = &H3A2D001E
                                                upperrst.lpProp = sComparingValue
                                            End If
                                        Case 12 : sComparingValue = oItem.MobileTelephoneNumber
                                            If Len(Replace(sComparingValue, " ", "")) Then
                                                upperrst = upperflt.add(Redemption.RestrictionKind.RES_CONTENT)
                                                upperrst.ulFuzzyLevel = Redemption.ContentFuzzyLevel.FL_IGNORECASE Or Redemption.ContentFuzzyLevel.FL_SUBSTRING
                                                upperrst.ulPropTag = &H3A1C001E
                                                upperrst.lpProp = sComparingValue
                                            End If
                                        Case 13 : sComparingValue = oItem.OtherTelephoneNumber
                                            If Len(Replace(sComparingValue, " ", "")) Then
                                                upperrst = upperflt.add(Redemption.RestrictionKind.RES_CONTENT)
                                                upperrst.ulFuzzyLevel = Redemption.ContentFuzzyLevel.FL_IGNORECASE Or Redemption.ContentFuzzyLevel.FL_SUBSTRING
                                                upperrst.ulPropTag = &H3A1F001E
                                                upperrst.lpProp = sComparingValue
                                            End If
                                        Case 14 : sComparingValue = oItem.OtherFaxNumber
                                            If Len(Replace(sComparingValue, " ", "")) Then
                                                upperrst = upperflt.add(Redemption.RestrictionKind.RES_CONTENT)
                                                upperrst.ulFuzzyLevel = Redemption.ContentFuzzyLevel.FL_IGNORECASE Or Redemption.ContentFuzzyLevel.FL_SUBSTRING
                                                upperrst.ulPropTag = &H3A23001E
                                                upperrst.lpProp = sComparingValue
                                            End If
                                        Case 15 : sComparingValue = oItem.PagerNumber
                                            If Len(Replace(sComparingValue, " ", "")) Then
                                                upperrst = upperflt.add(Redemption.RestrictionKind.RES_CONTENT)
                                                upperrst.ulFuzzyLevel = Redemption.ContentFuzzyLevel.FL_IGNORECASE Or Redemption.ContentFuzzyLevel.FL_SUBSTRING
                                                upperrst.ulPropTag = &H3A21001E
                                                upperrst.lpProp = sComparingValue
                                            End If
                                        Case 16 : sComparingValue = oItem.PrimaryTelephoneNumber
                                            If Len(Replace(sComparingValue, " ", "")) Then
                                                upperrst = upperflt.add(Redemption.RestrictionKind.RES_CONTENT)
                                                upperrst.ulFuzzyLevel = Redemption.ContentFuzzyLevel.FL_IGNORECASE Or Redemption.ContentFuzzyLevel.FL_SUBSTRING
                                                upperrst.ulPropTag = &H3A1A001E
                                                upperrst.lpProp = sComparingValue
                                            End If
                                        Case 17 : sComparingValue = oItem.RadioTelephoneNumber
                                            If Len(Replace(sComparingValue, " ", "")) Then
                                                upperrst = upperflt.add(Redemption.RestrictionKind.RES_CONTENT)
                                                upperrst.ulFuzzyLevel = Redemption.ContentFuzzyLevel.FL_IGNORECASE Or Redemption.ContentFuzzyLevel.FL_SUBSTRING
                                                upperrst.ulPropTag = &H3A1D001E
                                                upperrst.lpProp = sComparingValue
                                            End If
                                        Case 18 : sComparingValue = oItem.TelexNumber
                                            If Len(Replace(sComparingValue, " ", "")) Then
                                                upperrst = upperflt.add(Redemption.RestrictionKind.RES_CONTENT)
                                                upperrst.ulFuzzyLevel = Redemption.ContentFuzzyLevel.FL_IGNORECASE Or Redemption.ContentFuzzyLevel.FL_SUBSTRING
                                                upperrst.ulPropTag = &H3A2C001E
                                                upperrst.lpProp = sComparingValue
                                            End If
                                        Case 19 : sComparingValue = oItem.TTYTDDTelephoneNumber
                                            If Len(Replace(sComparingValue, " ", "")) Then
                                                upperrst = upperflt.add(Redemption.RestrictionKind.RES_CONTENT)
                                                upperrst.ulFuzzyLevel = Redemption.ContentFuzzyLevel.FL_IGNORECASE Or Redemption.ContentFuzzyLevel.FL_SUBSTRING
                                                upperrst.ulPropTag = &H3A4B001E
                                                upperrst.lpProp = sComparingValue
                                            End If
                                    End Select
                                    ' Runs for every non-blank phone field after its own raw-value
                                    ' test. sComparingValue is reused to hold the value GetNumber
                                    ' returns, which is safe because the next iteration reads a
                                    ' fresh field.
                                    If Len(Replace(sComparingValue, " ", "")) Then
                                        ' GetNumber also sets nSeparators through its second
                                        ' argument. That count drives how many groupings are tried
                                        ' below, so a value with more separators produces more
                                        ' variants.
                                        sComparingValue = GetNumber(sComparingValue, nSeparators)
                                        ' Four format styles times (nSeparators + 1) groupings are
                                        ' tried. Each formatted result is then reformatted once
                                        ' for every character position, which multiplies the
                                        ' number of restrictions quickly.
                                        For iFormat = 1 To 4
                                            For iGroup = 0 To nSeparators
                                                sFormattedNumber = FormatPhoneNumber(sComparingValue, iFormat, iGroup)
                                                iLength = Len(sFormattedNumber)
                                                ' Walks positions 0 to iLength inclusive, which is
                                                ' iLength + 1 variants per formatted number. For
                                                ' example, iGroup = 0 with a 10-character result
                                                ' gives 11 variants, each adding 19 tests, so 209
                                                ' restrictions in total.
                                                For iPos = 0 To iLength
                                                    ' When the position reaches the group index, it
                                                    ' jumps two places ahead. With iGroup = 1 and
                                                    ' iLength = 10, iPos goes 0, then 1 becomes 3, then
                                                    ' 4 through 10. If iLength were 3, 1 + 2 < 3 is
                                                    ' false and the position loop ends early.
                                                    If iGroup = iPos And iGroup <> 0 Then
                                                        If iPos + 2 < iLength Then
                                                            iPos += 2
                                                        Else
                                                            Exit For
                                                        End If
                                                    End If
                                                    ' The already formatted number is passed through
                                                    ' FormatPhoneNumber again with the position as its
                                                    ' third argument, and the result becomes the
                                                    ' substring searched for below.
                                                    sNumberVariant = FormatPhoneNumber(sFormattedNumber, iFormat, iPos)
                                                    ' Each variant is tested against every one of the 19
                                                    ' phone tags, so a number stored under any phone
                                                    ' field of another contact matches, whichever field
                                                    ' the source used.
                                                    upperrst = upperflt.add(Redemption.RestrictionKind.RES_CONTENT)
                                                    upperrst.ulFuzzyLevel = Redemption.ContentFuzzyLevel.FL_IGNORECASE Or Redemption.ContentFuzzyLevel.FL_SUBSTRING
                                                    upperrst.ulPropTag = &H3A2E001E
                                                    upperrst.lpProp = sNumberVariant
                                                    upperrst = upperflt.add(Redemption.RestrictionKind.RES_CONTENT)
                                                    upperrst.ulFuzzyLevel = Redemption.ContentFuzzyLevel.FL_IGNORECASE Or Redemption.ContentFuzzyLevel.FL_SUBSTRING
                                                    upperrst.ulPropTag = &H3A08001E
                                                    upperrst.lpProp = sNumberVariant
                                                    upperrst = upperflt.add(Redemption.RestrictionKind.RES_CONTENT)
                                                    upperrst.ulFuzzyLevel = Redemption.ContentFuzzyLevel.FL_IGNORECASE Or Redemption.ContentFuzzyLevel.FL_SUBSTRING
                                                    upperrst.ulPropTag = &H3A1B001E
                                                    upperrst.lpProp = sNumberVariant
                                                    upperrst = upperflt.add(Redemption.RestrictionKind.RES_CONTENT)
                                                    upperrst.ulFuzzyLevel = Redemption.ContentFuzzyLevel.FL_IGNORECASE Or Redemption.ContentFuzzyLevel.FL_SUBSTRING
                                                    upperrst.ulPropTag = &H3A24001E
                                                    upperrst.lpProp = sNumberVariant
                                                    upperrst = upperflt.add(Redemption.RestrictionKind.RES_CONTENT)
                                                    upperrst.ulFuzzyLevel = Redemption.ContentFuzzyLevel.FL_IGNORECASE Or Redemption.ContentFuzzyLevel.FL_SUBSTRING
                                                    upperrst.ulPropTag = &H3A02001E
                                                    upperrst.lpProp = sNumberVariant
                                                    upperrst = upperflt.add(Redemption.RestrictionKind.RES_CONTENT)
                                                    upperrst.ulFuzzyLevel = Redemption.ContentFuzzyLevel.FL_IGNORECASE Or Redemption.ContentFuzzyLevel.FL_SUBSTRING
                                                    upperrst.ulPropTag = &H3A1E001E
                                                    upperrst.lpProp = sNumberVariant
                                                    upperrst = upperflt.add(Redemption.RestrictionKind.RES_CONTENT)
                                                    upperrst.ulFuzzyLevel = Redemption.ContentFuzzyLevel.FL_IGNORECASE Or Redemption.ContentFuzzyLevel.FL_SUBSTRING
                                                    upperrst.ulPropTag = &H3A57001E
                                                    upperrst.lpProp = sNumberVariant
                                                    upperrst = upperflt.add(Redemption.RestrictionKind.RES_CONTENT)
                                                    upperrst.ulFuzzyLevel = Redemption.ContentFuzzyLevel.FL_IGNORECASE Or Redemption.ContentFuzzyLevel.FL_SUBSTRING
                                                    upperrst.ulPropTag = &H3A09001E
                                                    upperrst.lpProp = sNumberVariant
                                                    upperrst = upperflt.add(Redemption.RestrictionKind.RES_CONTENT)
                                                    upperrst.ulFuzzyLevel = Redemption.ContentFuzzyLevel.FL_IGNORECASE Or Redemption.ContentFuzzyLevel.FL_SUBSTRING
                                                    upperrst.ulPropTag = &H3A2F001E
                                                    upperrst.lpProp = sNumberVariant
                                                    upperrst = upperflt.add(Redemption.RestrictionKind.RES_CONTENT)
                                                    upperrst.ulFuzzyLevel = Redemption.ContentFuzzyLevel.FL_IGNORECASE Or Redemption.ContentFuzzyLevel.FL_SUBSTRING
                                                    upperrst.ulPropTag = &H3A25001E
                                                    upperrst.lpProp = sNumberVariant
                                                    upperrst = upperflt.add(Redemption.RestrictionKind.RES_CONTENT)
                                                    upperrst.ulFuzzyLevel = Redemption.ContentFuzzyLevel.FL_IGNORECASE Or Redemption.ContentFuzzyLevel.FL_SUBSTRING
                                                    upperrst.ulPropTag = &H3A2D001E
                                                    upperrst.lpProp = sNumberVariant
                                                    upperrst = upperflt.add(Redemption.RestrictionKind.RES_CONTENT)
                                                    upperrst.ulFuzzyLevel = Redemption.ContentFuzzyLevel.FL_IGNORECASE Or Redemption.ContentFuzzyLevel.FL_SUBSTRING
                                                    upperrst.ulPropTag = &H3A1C001E
                                                    upperrst.lpProp = sNumberVariant
                                                    upperrst = upperflt.add(Redemption.RestrictionKind.RES_CONTENT)
                                                    upperrst.ulFuzzyLevel = Redemption.ContentFuzzyLevel.FL_IGNORECASE Or Redemption.ContentFuzzyLevel.FL_SUBSTRING
                                                    upperrst.ulPropTag = &H3A1F001E
                                                    upperrst.lpProp = sNumberVariant
                                                    upperrst = upperflt.add(Redemption.RestrictionKind.RES_CONTENT)
                                                    upperrst.ulFuzzyLevel = Redemption.ContentFuzzyLevel.FL_IGNORECASE Or Redemption.ContentFuzzyLevel.FL_SUBSTRING
                                                    upperrst.ulPropTag = &H3A23001E
                                                    upperrst.lpProp = sNumberVariant
                                                    upperrst = upperflt.add(Redemption.RestrictionKind.RES_CONTENT)
                                                    upperrst.ulFuzzyLevel = Redemption.ContentFuzzyLevel.FL_IGNORECASE Or Redemption.ContentFuzzyLevel.FL_SUBSTRING
                                                    upperrst.ulPropTag = &H3A21001E
                                                    upperrst.lpProp = sNumberVariant
                                                    upperrst = upperflt.add(Redemption.RestrictionKind.RES_CONTENT)
                                                    upperrst.ulFuzzyLevel = Redemption.ContentFuzzyLevel.FL_IGNORECASE Or Redemption.ContentFuzzyLevel.FL_SUBSTRING
                                                    upperrst.ulPropTag = &H3A1A001E
                                                    upperrst.lpProp = sNumberVariant
                                                    upperrst = upperflt.add(Redemption.RestrictionKind.RES_CONTENT)
                                                    upperrst.ulFuzzyLevel = Redemption.ContentFuzzyLevel.FL_IGNORECASE Or Redemption.ContentFuzzyLevel.FL_SUBSTRING
                                                    upperrst.ulPropTag = &H3A1D001E
                                                    upperrst.lpProp = sNumberVariant
                                                    upperrst = upperflt.add(Redemption.RestrictionKind.RES_CONTENT)
                                                    upperrst.ulFuzzyLevel = Redemption.ContentFuzzyLevel.FL_IGNORECASE Or Redemption.ContentFuzzyLevel.FL_SUBSTRING
                                                    upperrst.ulPropTag = &H3A2C001E
                                                    upperrst.lpProp = sNumberVariant
                                                    upperrst = upperflt.add(Redemption.RestrictionKind.RES_CONTENT)
                                                    upperrst.ulFuzzyLevel = Redemption.ContentFuzzyLevel.FL_IGNORECASE Or Redemption.ContentFuzzyLevel.FL_SUBSTRING
                                                    upperrst.ulPropTag = &H3A4B001E
                                                    upperrst.lpProp = sNumberVariant
                                                    ' Set inside the variant loop, so it becomes True
                                                    ' only when at least one variant was actually added,
                                                    ' not merely when a phone field was non-blank.
                                                    IsAnyPhoneNumber = True
                                                Next
                                            Next
                                        Next
                                    End If
                                Next
                                ' No name, company, email or phone variant was found. Returning
                                ' Nothing tells the caller there is no key to search on, because
                                ' the empty OR group would otherwise be the only condition.
                                If Not IsAnyPhoneNumber Then
                                    Filter = Nothing
                                    Exit Sub
                                End If
                            End If
                        End If
                    End If
                ' A distribution list can only be identified by its subject. Without one, the
                ' filter is dropped, just as it is for an item with no key.
                Case "IPM.DistList"
                    If Len(oItem.Subject) Then
                        upperflt = flt.add(Redemption.RestrictionKind.RES_AND)
                        rst = upperflt.add(Redemption.RestrictionKind.RES_CONTENT)
                        rst.ulFuzzyLevel = Redemption.ContentFuzzyLevel.FL_IGNORECASE
                        rst.ulPropTag = &H37001E
                        rst.lpProp = oItem.Subject
                    Else : Filter = Nothing : Exit Sub
                    End If
                ' Activities follow the appointment pattern (subject, or duration when there is no
                ' subject), but they also require an equal type string and a start inside the
                ' one-second window. All of these are looked up in a different named property set.
                Case "IPM.Activity"
                    If Len(oItem.Subject) Then
                        upperflt = flt.add(Redemption.RestrictionKind.RES_AND)
                        rst = upperflt.add(Redemption.RestrictionKind.RES_CONTENT)
                        rst.ulFuzzyLevel = Redemption.ContentFuzzyLevel.FL_IGNORECASE
                        rst.ulPropTag = &H37001E
                        rst.lpProp = oItem.Subject
                    Else
                        upperflt = flt.add(Redemption.RestrictionKind.RES_AND)
                        rst = upperflt.add(Redemption.RestrictionKind.RES_PROPERTY)
                        rst.relop = Redemption.PropsRelop.RELOP_EQ
                        ' &H3 makes this a long comparison, as with the appointment duration;
                        ' RELOP_EQ requires an exact match.
                        rst.ulPropTag = (oItem.GetIDsFromNames("{0006200A-0000-0000-C000-000000000046}", &H8707S) + &H3S)
                        rst.lpProp = oItem.Duration
                    End If
                    rst = upperflt.add(Redemption.RestrictionKind.RES_PROPERTY)
                    rst.relop = Redemption.PropsRelop.RELOP_EQ
                    ' &H1E types the tag as a string, so oItem.Type is compared for exact equality
                    ' rather than through a content restriction.
                    rst.ulPropTag = (oItem.GetIDsFromNames("{0006200A-0000-0000-C000-000000000046}", &H8700S) + &H1ES)
                    rst.lpProp = oItem.Type
                    ' The same inclusive window of one second either side as for appointments,
                    ' around Start converted to UTC.
                    rst = upperflt.add(Redemption.RestrictionKind.RES_PROPERTY)
                    rst.relop = Redemption.PropsRelop.RELOP_LE
                    rst.ulPropTag = (oItem.GetIDsFromNames("{0006200A-0000-0000-C000-000000000046}", &H8706S) + &H40S)
                    oDate = oItem.Start
                    rst.lpProp = DateAdd(DateInterval.Second, 1, oDate.ToUniversalTime)
                    rst = upperflt.add(Redemption.RestrictionKind.RES_PROPERTY)
                    rst.relop = Redemption.PropsRelop.RELOP_GE
                    rst.ulPropTag = (oItem.GetIDsFromNames("{0006200A-0000-0000-C000-000000000046}", &H8706S) + &H40S)
                    rst.lpProp = DateAdd(DateInterval.Second, -1, oDate.ToUniversalTime)
                ' Mail is always matched on subject, even when it is empty, and then on recipients
                ' or sender depending on the folder the item sits in.
                Case "IPM.Mail", "IPM.Note"
                    upperflt = flt.add(Redemption.RestrictionKind.RES_AND)
                    rst = upperflt.add(Redemption.RestrictionKind.RES_CONTENT)
                    ' FL_IGNORENONSPACE also ignores non-spacing characters such as diacritic
                    ' marks, so subjects that differ only in accents still match.
                    rst.ulFuzzyLevel = Redemption.ContentFuzzyLevel.FL_IGNORECASE Or Redemption.ContentFuzzyLevel.FL_IGNORENONSPACE
                    rst.ulPropTag = &H37001E
                    rst.lpProp = oItem.Subject
                    ' EntryIDs identify folders, so equality here means the item lives in the
                    ' default Sent Items folder. There the recipients and the time tag compared
                    ' against ReceivedTime identify a copy, because the sender is always the same.
                    If FTDuplicatesManager.RDOSession.GetDefaultFolder(Redemption.rdoDefaultFolders.olFolderSentMail).EntryID = oItem.Parent.EntryID Then
                        ' To and CC are each tested only when non-empty. An empty list adds no
                        ' condition, so any value matches for that field.
                        If Len(oItem.To) Then
                            rst = upperflt.add(Redemption.RestrictionKind.RES_CONTENT)
                            rst.ulFuzzyLevel = Redemption.ContentFuzzyLevel.FL_IGNORECASE
                            rst.ulPropTag = &HE04001E
                            rst.lpProp = oItem.To
                        End If
                        If Len(oItem.CC) Then
                            rst = upperflt.add(Redemption.RestrictionKind.RES_CONTENT)
                            rst.ulFuzzyLevel = Redemption.ContentFuzzyLevel.FL_IGNORECASE
                            rst.ulPropTag = &HE03001E
                            rst.lpProp = oItem.CC
                        End If
                        ' The window uses the tag paired with ReceivedTime, at one second either
                        ' side of the UTC value, like the appointment start.
                        rst = upperflt.add(Redemption.RestrictionKind.RES_PROPERTY)
                        rst.relop = Redemption.PropsRelop.RELOP_LE
                        rst.ulPropTag = &HE060040
                        rst.lpProp = DateAdd(DateInterval.Second, 1, oItem.ReceivedTime.ToUniversalTime)
                        rst = upperflt.add(Redemption.RestrictionKind.RES_PROPERTY)
                        rst.relop = Redemption.PropsRelop.RELOP_GE
                        rst.ulPropTag = &HE060040
                        rst.lpProp = DateAdd(DateInterval.Second, -1, oItem.ReceivedTime.ToUniversalTime)

                    Else
                        ' Outside Sent Items, the sender address is the identity when it is known.
                        ' With no sender address, only the subject and time tests remain.
                        If Len(oItem.SenderEmailAddress) Then
                            rst = upperflt.add(Redemption.RestrictionKind.RES_CONTENT)
                            rst.ulFuzzyLevel = Redemption.ContentFuzzyLevel.FL_IGNORECASE
                            rst.ulPropTag = &HC1F001E
                            rst.lpProp = oItem.SenderEmailAddress
                        End If
                        ' A sent message is pinned by its send time, and an unsent one such as a
                        ' draft falls back to the tag paired with ReceivedTime. Either way the
                        ' window is one second each side of the UTC value.
                        If oItem.Sent Then
                            rst = upperflt.add(Redemption.RestrictionKind.RES_PROPERTY)
                            rst.relop = Redemption.PropsRelop.RELOP_LE
                            rst.ulPropTag = &H390040
                            rst.lpProp = DateAdd(DateInterval.Second, 1, oItem.SentOn.ToUniversalTime)
                            rst = upperflt.add(Redemption.RestrictionKind.RES_PROPERTY)
                            rst.relop = Redemption.PropsRelop.RELOP_GE
                            rst.ulPropTag = &H390040
                            rst.lpProp = DateAdd(DateInterval.Second, -1, oItem.SentOn.ToUniversalTime)
                        Else
                            rst = upperflt.add(Redemption.RestrictionKind.RES_PROPERTY)
                            rst.relop = Redemption.PropsRelop.RELOP_LE
                            rst.ulPropTag = &HE060040
                            rst.lpProp = DateAdd(DateInterval.Second, 1, oItem.ReceivedTime.ToUniversalTime)
                            rst = upperflt.add(Redemption.RestrictionKind.RES_PROPERTY)
                            rst.relop = Redemption.PropsRelop.RELOP_GE
                            rst.ulPropTag = &HE060040
                            rst.lpProp = DateAdd(DateInterval.Second, -1, oItem.ReceivedTime.ToUniversalTime)
                        End If
                    End If

                ' Notes, like distribution lists, have only the subject as a key and are dropped
                ' when it is empty.
                Case "IPM.StickyNote"
                    If Len(oItem.Subject) Then
                        upperflt = flt.add(Redemption.RestrictionKind.RES_AND)
                        rst = upperflt.add(Redemption.RestrictionKind.RES_CONTENT)
                        rst.ulFuzzyLevel = Redemption.ContentFuzzyLevel.FL_IGNORECASE
                        rst.ulPropTag = &H37001E
                        rst.lpProp = oItem.Subject
                    Else : Filter = Nothing : Exit Sub
                    End If
                ' Posts always add subject, sender and send-time tests, with no emptiness checks,
                ' so empty values become conditions in the filter as they are.
                Case "IPM.Post"
                    upperflt = flt.add(Redemption.RestrictionKind.RES_AND)
                    rst = upperflt.add(Redemption.RestrictionKind.RES_CONTENT)
                    rst.ulFuzzyLevel = Redemption.ContentFuzzyLevel.FL_IGNORECASE Or Redemption.ContentFuzzyLevel.FL_IGNORENONSPACE
                    rst.ulPropTag = &H37001E
                    rst.lpProp = oItem.Subject
                    ' The sender test shares the accent-insensitive flags of the subject test; it
                    ' is a whole-string match, like the others without FL_SUBSTRING.
                    rst = upperflt.add(Redemption.RestrictionKind.RES_CONTENT)
                    rst.ulFuzzyLevel = Redemption.ContentFuzzyLevel.FL_IGNORECASE Or Redemption.ContentFuzzyLevel.FL_IGNORENONSPACE
                    rst.ulPropTag = &HC1F001E
                    rst.lpProp = oItem.SenderEmailAddress
                    ' The same one-second window on the send time as for sent mail.
                    rst = upperflt.add(Redemption.RestrictionKind.RES_PROPERTY)
                    rst.relop = Redemption.PropsRelop.RELOP_LE
                    rst.ulPropTag = &H390040
                    rst.lpProp = DateAdd(DateInterval.Second, 1, oItem.SentOn.ToUniversalTime)
                    rst = upperflt.add(Redemption.RestrictionKind.RES_PROPERTY)
                    rst.relop = Redemption.PropsRelop.RELOP_GE
                    rst.ulPropTag = &H390040
                    rst.lpProp = DateAdd(DateInterval.Second, -1, oItem.SentOn.ToUniversalTime)
                ' Tasks are matched on subject plus two dates from a task named property set. Each
                ' date must either fall within a one-second window of the source value or be
                ' absent on both items.
                Case "IPM.Task"
                    upperflt = flt.add(Redemption.RestrictionKind.RES_AND)
                    rst = upperflt.add(Redemption.RestrictionKind.RES_CONTENT)
                    rst.ulFuzzyLevel = Redemption.ContentFuzzyLevel.FL_IGNORECASE Or Redemption.ContentFuzzyLevel.FL_IGNORENONSPACE
                    rst.ulPropTag = &H37001E
                    rst.lpProp = oItem.Subject
                    ' This inner Try keeps the subject restriction already added when reading the
                    ' task date fields throws. Any date tests added before the failure also
                    ' remain.
                    Try
                        ' A non-empty field value means the date is set. Unlike the other
                        ' branches, the value read is used without a UTC conversion before the
                        ' margin is added.
                        If Len(oItem.Fields(oItem.GetIDsFromNames("{00062003-0000-0000-C000-000000000046}", &H8104S) + &H40S)) Then
                            oDate = oItem.Fields(oItem.GetIDsFromNames("{00062003-0000-0000-C000-000000000046}", &H8104S) + &H40S)
                            rst = upperflt.add(Redemption.RestrictionKind.RES_PROPERTY)
                            rst.relop = Redemption.PropsRelop.RELOP_LE
                            rst.ulPropTag = (oItem.GetIDsFromNames("{00062003-0000-0000-C000-000000000046}", &H8104S) + &H40S)
                            rst.lpProp = DateAdd(DateInterval.Second, 1, oDate)
                            rst = upperflt.add(Redemption.RestrictionKind.RES_PROPERTY)
                            rst.relop = Redemption.PropsRelop.RELOP_GE
                            rst.ulPropTag = (oItem.GetIDsFromNames("{00062003-0000-0000-C000-000000000046}", &H8104S) + &H40S)
                            rst.lpProp = DateAdd(DateInterval.Second, -1, oDate)
                        Else
                            ' RES_NOT wrapping RES_EXIST matches only items where this property
                            ' does not exist, so a task without the date matches only tasks that
                            ' also lack it.
                            rst = upperflt.add(Redemption.RestrictionKind.RES_NOT)
                            upperrst = rst.SetKind(Redemption.RestrictionKind.RES_EXIST)
                            upperrst.ulPropTag = (oItem.GetIDsFromNames("{00062003-0000-0000-C000-000000000046}", &H8104S) + &H40S)
                        End If
                        ' The second date field is handled exactly like the first: a window when
                        ' it is present, and a non-existence test when it is absent.
                        If Len(oItem.Fields(oItem.GetIDsFromNames("{00062003-0000-0000-C000-000000000046}", &H8105S) + &H40S)) Then
                            oDate = oItem.Fields(oItem.GetIDsFromNames("{00062003-0000-0000-C000-000000000046}", &H8105S) + &H40S)
                            rst = upperflt.add(Redemption.RestrictionKind.RES_PROPERTY)
                            rst.relop = Redemption.PropsRelop.RELOP_LE
                            rst.ulPropTag = (oItem.GetIDsFromNames("{00062003-0000-0000-C000-000000000046}", &H8105S) + &H40S)
                            rst.lpProp = DateAdd(DateInterval.Second, 1, oDate)
                            rst = upperflt.add(Redemption.RestrictionKind.RES_PROPERTY)
                            rst.relop = Redemption.PropsRelop.RELOP_GE
                            rst.ulPropTag = (oItem.GetIDsFromNames("{00062003-0000-0000-C000-000000000046}", &H8105S) + &H40S)
                            rst.lpProp = DateAdd(DateInterval.Second, -1, oDate)
                        Else
                            rst = upperflt.add(Redemption.RestrictionKind.RES_NOT)
                            upperrst = rst.SetKind(Redemption.RestrictionKind.RES_EXIST)
                            upperrst.ulPropTag = (oItem.GetIDsFromNames("{00062003-0000-0000-C000-000000000046}", &H8105S) + &H40S)
                        End If
                    Catch ex As Exception
                        'Continue
                    End Try
                ' Any message class not listed above falls here. A class containing "IPM.Document"
                ' gets a richer key, while any other class is matched on its subject or dropped.
                Case Else
                    ' InStr returns the 1-based position, or 0 when the text is not found. A
                    ' non-zero position makes the condition True, so any class containing that
                    ' text counts.
                    If InStr(oItem.MessageClass, "IPM.Document") Then
                        upperflt = flt.add(Redemption.RestrictionKind.RES_AND)
                        rst = upperflt.add(Redemption.RestrictionKind.RES_CONTENT)
                        rst.ulFuzzyLevel = Redemption.ContentFuzzyLevel.FL_IGNORECASE Or Redemption.ContentFuzzyLevel.FL_IGNORENONSPACE
                        rst.ulPropTag = &H37001E
                        rst.lpProp = oItem.Subject
                        ' The author is a named property addressed by its string name rather than
                        ' a numeric ID. When it cannot be read, sAuthorName stays "" and the item
                        ' is treated as having no author.
                        Try
                            sAuthorName = oItem.Fields(oItem.GetIDsFromNames("{00020329-0000-0000-C000-000000000046}", "Author") + &H1ES)
                        Catch
                            'Continue
                        End Try
                        ' A known author is compared as a whole string without regard to case. An
                        ' unknown author requires the other item to lack the property as well, in
                        ' the same way as the task dates.
                        If Len(sAuthorName) Then
                            rst = upperflt.add(Redemption.RestrictionKind.RES_CONTENT)
                            rst.ulFuzzyLevel = Redemption.ContentFuzzyLevel.FL_IGNORECASE
                            rst.ulPropTag = (oItem.GetIDsFromNames("{00020329-0000-0000-C000-000000000046}", "Author") + &H1ES)
                            rst.lpProp = sAuthorName
                        Else
                            rst = upperflt.add(Redemption.RestrictionKind.RES_NOT)
                            upperrst = rst.SetKind(Redemption.RestrictionKind.RES_EXIST)
                            upperrst.ulPropTag = (oItem.GetIDsFromNames("{00020329-0000-0000-C000-000000000046}", "Author") + &H1ES)
                        End If
                        ' Documents are also pinned by the tag paired with ReceivedTime, at one
                        ' second either side of its UTC value.
                        rst = upperflt.add(Redemption.RestrictionKind.RES_PROPERTY)
                        rst.relop = Redemption.PropsRelop.RELOP_LE
                        rst.ulPropTag = &HE060040
                        rst.lpProp = DateAdd(DateInterval.Second, 1, oItem.ReceivedTime.ToUniversalTime)
                        rst = upperflt.add(Redemption.RestrictionKind.RES_PROPERTY)
                        rst.relop = Redemption.PropsRelop.RELOP_GE
                        rst.ulPropTag = &HE060040
                        rst.lpProp = DateAdd(DateInterval.Second, -1, oItem.ReceivedTime.ToUniversalTime)
                    ElseIf Len(oItem.Subject) Then
                        upperflt = flt.add(Redemption.RestrictionKind.RES_AND)
                        rst = upperflt.add(Redemption.RestrictionKind.RES_CONTENT)
                        rst.ulFuzzyLevel = Redemption.ContentFuzzyLevel.FL_IGNORECASE
                        rst.ulPropTag = &H37001E
                        rst.lpProp = oItem.Subject
                    Else
                        ' With no subject there is no key at all, so the caller receives Nothing
                        ' instead of a filter that would match the whole folder.
                        Filter = Nothing : Exit Sub
                    End If

            End Select

        Catch ex As Exception
            ' Exceptions are logged and not rethrown. The caller gets whatever restrictions were
            ' added before the failure, and Filter is not set to Nothing here.
            FTErrorLogger.Log(ex)
        End Try
    End Sub

End Class
