/*
 * Tests the exported entry points by calling them through reflection, the way a native caller
 * would, against a live Redemption session and mail folders created for each test. Logon must run
 * before each other export, so every test starts with it. Each test builds a new folder of items
 * that share subject, sender and received time, so bodies or contact fields alone decide what
 * counts as a duplicate. Results are read from return codes, the out slot of the argument array
 * and the EntryIDs left in the folder.
 */
using System;
using System.IO;
using System.Linq;
using System.Reflection;
using JaldaRel.Synchronization.DuplicateManagement;
using Redemption;
using RGiesecke.DllExport;
using Xunit;

namespace unmanaged4dups.Tests
{
    /// <summary>
    /// The exports as a native caller reaches them: found by name among the methods marked DllExport,
    /// called with strings, the stand-in's items as objects and an object array.
    /// </summary>
    public class UnmanagedExportsTests
    {
        /// <summary>
        /// Static, so the profile is logged on once and shared by every test in the class.
        /// </summary>
        static readonly RDOSession Session = OpenSession();
        /// <summary>
        /// A new directory for each run, ending in a separator so the export gets a directory path
        /// it can append file names to.
        /// </summary>
        static readonly string LogDir = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "ExportsTests", Guid.NewGuid().ToString())).FullName + Path.DirectorySeparatorChar;

        static RDOSession OpenSession()
        {
            var session = new RDOSession();
            session.Logon();
            return session;
        }

        static object Export(string name, params object[] args)
        {
            // Single throws if no method, or more than one, has this name and the DllExport
            // attribute, so each export name must be unique across the assembly.
            MethodInfo export = Assembly.Load("unmanaged4dups").GetTypes()
                .SelectMany(t => t.GetMethods(BindingFlags.Static | BindingFlags.NonPublic | BindingFlags.Public))
                .Single(m => m.Name == name && m.IsDefined(typeof(DllExportAttribute), false));
            // Invoke writes out and ref results back into args, which is how callers read an
            // export's out parameters.
            return export.Invoke(null, args);
        }

        static string Logon()
        {
            // A new name on each call lets a test tell its own value apart from one left by an
            // earlier Logon.
            string duplicateIssues = "Duplicate Issues " + Guid.NewGuid();
            Export("Logon", "ExportsTests" + Guid.NewGuid().ToString("N"), LogDir, null, false, "Backups", "Conflicts", duplicateIssues);
            return duplicateIssues;
        }

        /// <summary>
        /// The folder is created beside the Inbox under a unique name, so no test sees another
        /// test's items.
        /// </summary>
        static RDOFolder NewFolder() =>
            Session.GetDefaultFolder(rdoDefaultFolders.olFolderInbox).Parent.Folders.Add("Folder " + Guid.NewGuid());

        static RDOMail NewMail(RDOFolder folder, string body)
        {
            // Every mail gets the same subject, sender and time below; only the body varies
            // between items.
            RDOMail mail = folder.Items.Add("IPM.Note");
            mail.Subject = "Meeting agenda";
            mail.SenderEmailAddress = "anna@example.com";
            mail.ReceivedTime = new DateTime(2026, 3, 2, 9, 30, 0);
            mail.Body = body;
            mail.Save();
            return mail;
        }

        /// <summary>
        /// Order follows the folder's item order, which the sequence assertions depend on.
        /// </summary>
        static string[] EntryIDs(RDOFolder folder) => folder.Items.Cast<RDOMail>().Select(m => m.EntryID).ToArray();

        [Fact]
        public void Logon_GivesTheSharedManagerItsLocalizedNames()
        {
            string duplicateIssues = Logon();
            Assert.Equal("Backups", FTDuplicatesManager.GetLocalizedText("", "BackupsFolder"));
            Assert.Equal("Conflicts", FTDuplicatesManager.GetLocalizedText("", "ConflictsFolder"));
            Assert.Equal(duplicateIssues, FTDuplicatesManager.GetLocalizedText("", "DuplicateIssues"));
        }

        [Fact]
        public void FindDuplicates_ReturnsOneAndTheTwinInTheOutArray()
        {
            Logon();
            RDOFolder folder = NewFolder();
            RDOMail existing = NewMail(folder, "");
            RDOMail received = NewMail(folder, "Agenda attached");
            // args[1] is the out slot; it starts null and the export fills it with the matches.
            object[] args = { received, null, "", "", "mail-1" };
            Assert.Equal((short)1, Export("FindDuplicates", args));
            Assert.Equal(new[] { existing.EntryID }, ((Array)args[1]).Cast<RDOMail>().Select(m => m.EntryID));
        }

        [Fact]
        public void ProceedDuplicates_IgnoresTwinsThatDiffer_AndDeletesAnIdenticalReceivedItem()
        {
            Logon();
            RDOFolder folder = NewFolder();
            RDOMail existing = NewMail(folder, "Agenda");
            RDOMail differing = NewMail(folder, "Agenda attached");
            Assert.Equal((short)0, Export("ProceedDuplicates", differing, new object[] { existing }, "mail-2"));
            Assert.Equal(new[] { existing.EntryID, differing.EntryID }, EntryIDs(folder));

            // The body differs from the existing item's only in letter case, yet the export counts
            // it as identical, returns 1 and deletes it, so the folder is left unchanged.
            RDOMail identical = NewMail(folder, "agenda");
            Assert.Equal((short)1, Export("ProceedDuplicates", identical, new object[] { existing }, "mail-3"));
            Assert.Equal(new[] { existing.EntryID, differing.EntryID }, EntryIDs(folder));
        }

        [Fact]
        public void Merge_JoinsTwoContacts()
        {
            Logon();
            RDOFolder folder = NewFolder();
            var existing = (RDOContactItem)folder.Items.Add("IPM.Contact");
            existing.FirstName = "John";
            existing.LastName = "Smith";
            existing.Save();
            var received = (RDOContactItem)folder.Items.Add("IPM.Contact");
            received.FirstName = "John";
            received.LastName = "Smith";
            received.MobileTelephoneNumber = "555-0199";
            received.Save();
            // Return code 2 here, with the received item's mobile number kept and only the
            // existing EntryID left, shows the contacts were merged into the existing item.
            Assert.Equal((short)2, Export("Merge", received, existing, "contact-1"));
            // Item is 1-based, so this reads the only item left in the folder.
            Assert.Equal("555-0199", ((RDOContactItem)folder.Items.Item(1)).MobileTelephoneNumber);
            Assert.Equal(new[] { existing.EntryID }, EntryIDs(folder));
        }
    }
}
