' Stand-in for the Redemption library: the constants that the callers use, with Outlook's and MAPI's values.

Public Enum rdoDefaultFolders
    olFolderDeletedItems = 3
    olFolderSentMail = 5
    olFolderInbox = 6
    olFolderCalendar = 9
    olFolderContacts = 10
    olFolderJournal = 11
    olFolderNotes = 12
    olFolderTasks = 13
End Enum

Public Enum rdoItemType
    olMailItem = 0
    olAppointmentItem = 1
    olContactItem = 2
    olTaskItem = 3
    olJournalItem = 4
    olNoteItem = 5
    olPostItem = 6
    olDistributionListItem = 7
End Enum

Public Enum rdoRecurrenceType
    olRecursDaily = 0
    olRecursWeekly = 1
End Enum

Public Enum RestrictionKind
    RES_AND = 0
    RES_OR = 1
    RES_NOT = 2
    RES_CONTENT = 3
    RES_PROPERTY = 4
    RES_EXIST = 8
End Enum

Public Enum ContentFuzzyLevel
    FL_FULLSTRING = 0
    FL_SUBSTRING = 1
    FL_PREFIX = 2
    FL_IGNORECASE = &H10000
    FL_IGNORENONSPACE = &H20000
End Enum

Public Enum PropsRelop
    RELOP_LT = 0
    RELOP_LE = 1
    RELOP_GT = 2
    RELOP_GE = 3
    RELOP_EQ = 4
    RELOP_NE = 5
End Enum
