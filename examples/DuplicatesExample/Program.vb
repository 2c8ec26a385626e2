''' <summary>
''' Does the host's part: fills the stand-in mailbox, then lets the library find and merge a
''' received contact and its twin, and sends a pair of mails through the exports of unmanaged4dups.
''' </summary>
Module Program

    Sub Main()
        Dim session As New RDOSession()
        session.Logon()
        Dim contacts As RDOFolder = session.GetDefaultFolder(rdoDefaultFolders.olFolderContacts)
        ' Both contacts carry the same first and last names but different phone fields, so the
        ' kept contact printed below shows which numbers the merge leaves on it.
        Dim existing As RDOContactItem = contacts.Items.Add("IPM.Contact")
        existing.FirstName = "John"
        existing.LastName = "Smith"
        existing.BusinessTelephoneNumber = "555-0100"
        existing.Save()
        Dim received As RDOContactItem = contacts.Items.Add("IPM.Contact")
        received.FirstName = "John"
        received.LastName = "Smith"
        received.MobileTelephoneNumber = "555-0199"
        received.Save()

        ' The path ends with a directory separator so a file name can be joined onto it directly.
        Dim logPath As String = IO.Path.Combine(IO.Path.GetTempPath(), "DuplicatesExample") & IO.Path.DirectorySeparatorChar
        IO.Directory.CreateDirectory(logPath)
        Dim localization As New FTLocalization With {.BackupFolderName = "Backups", .ConflictsFolderName = "Conflicts", .DuplicateIssuesName = "Duplicate Issues"}

        Using manager As New FTDuplicatesManager()
            manager.LogOn("DuplicatesExample", logPath, Nothing, False, localization)
            Dim found As Array = Nothing
            ' VB evaluates arguments left to right, so FindDuplicates fills found before
            ' found.Length is read; found.Length throws if found is still Nothing.
            Console.WriteLine("FindDuplicates: {0}, items found: {1}", manager.FindDuplicates(received, found), found.Length)
            ' The CType from Array to Object() succeeds only when found actually holds a
            ' one-dimensional Object array.
            Console.WriteLine("ProceedDuplicates: {0}", manager.ProceedDuplicates(received, CType(found, Object()), FTDuplicatesManager.eUsrSelection.usrMergeItems))
            ' Items are indexed from 1, so this reads the first contact left in the folder after
            ' the merge.
            Dim kept As RDOContactItem = contacts.Items.Item(1)
            Console.WriteLine("Kept contact: {0} {1}, business {2}, mobile {3}", kept.FirstName, kept.LastName, kept.BusinessTelephoneNumber, kept.MobileTelephoneNumber)
            Dim backups As RDOFolder = Nothing
            manager.GetBackupConfiltFolder(backups)
            Console.WriteLine("GetBackupConfiltFolder: {0} in {1}", backups.Name, backups.Parent.Name)
            Console.WriteLine("GetLocalizedText: {0}", FTDuplicatesManager.GetLocalizedText("", "ConflictsFolder"))
        End Using
        ' Dispose has run on the manager once End Using is passed.
        Console.WriteLine("Dispose: done")

        ' The exports stand in for a native caller's: found by name among the methods marked DllExport.
        Dim inbox As RDOFolder = session.GetDefaultFolder(rdoDefaultFolders.olFolderInbox)
        Dim existingMail As RDOMail = NewMail(inbox, "")
        Dim receivedMail As RDOMail = NewMail(inbox, "Agenda attached")
        CallExport("Logon", "DuplicatesExample", logPath, Nothing, False, "Backups", "Conflicts", "Duplicate Issues")
        ' Invoke copies ByRef results back into this array, which is why the found items are read
        ' from args(1) after the call and handed on to ProceedDuplicates.
        Dim args As Object() = {receivedMail, Nothing, "", "", "mail-1"}
        Console.WriteLine("Export FindDuplicates: {0}, items found: {1}", CallExport("FindDuplicates", args), CType(args(1), Array).Length)
        Console.WriteLine("Export ProceedDuplicates: {0}", CallExport("ProceedDuplicates", receivedMail, args(1), "mail-1"))
        Console.WriteLine("Export Merge: {0}", CallExport("Merge", receivedMail, existingMail, "mail-1"))
    End Sub

    Private Function NewMail(folder As RDOFolder, body As String) As RDOMail
        ' Both mails get the same subject, sender and received time; only the body differs.
        Dim mail As RDOMail = folder.Items.Add("IPM.Note")
        mail.Subject = "Meeting agenda"
        mail.SenderEmailAddress = "anna@example.com"
        mail.ReceivedTime = #3/2/2026 9:30:00 AM#
        mail.Body = body
        mail.Save()
        Return mail
    End Function

    Private Function CallExport(name As String, ParamArray args As Object()) As Object
        ' Single throws unless exactly one static non-public method with this name carries
        ' DllExport, so export names must be unique across the assembly.
        Dim export As MethodInfo = Assembly.Load("unmanaged4dups").GetTypes() _
            .SelectMany(Function(t) t.GetMethods(BindingFlags.Static Or BindingFlags.NonPublic)) _
            .Single(Function(m) m.Name = name AndAlso m.IsDefined(GetType(DllExportAttribute), False))
        ' The target is Nothing because the export is static.
        Return export.Invoke(Nothing, args)
    End Function

End Module
