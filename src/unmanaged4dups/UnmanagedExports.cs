/*
 * Exposes one shared duplicate manager to unmanaged callers as stdcall DLL exports, turning BSTR
 * and IUnknown arguments into managed strings and objects. Logon hands the manager the application
 * name, log path, hidden folder, debug flag and folder names, while Merge, FindDuplicates and
 * ProceedDuplicates forward mail items with an identifier string and return the manager's short
 * result. Every export locks the same manager instance, so concurrent calls run one at a time.
 */
using System.Runtime.InteropServices;
using RGiesecke.DllExport;
using JaldaRel.Synchronization.DuplicateManagement;

namespace unmanaged4dups
{
    internal static class UnmanagedExports
    {
        /// <summary>
        /// Created when the class is first used and kept for the life of the class. It also serves
        /// as the lock object for every export.
        /// </summary>
        static FTDuplicatesManager _manager = new FTDuplicatesManager();

        [DllExport(CallingConvention = CallingConvention.StdCall)]
        static void Logon([MarshalAs(UnmanagedType.BStr)] string appName,
            [MarshalAs(UnmanagedType.BStr)] string logPath,
            [MarshalAs(UnmanagedType.IUnknown)] object hiddenFolder,
            bool saveDebugInfo,
            [MarshalAs(UnmanagedType.BStr)] string backupFolder,
            [MarshalAs(UnmanagedType.BStr)] string conflictsFolder,
            [MarshalAs(UnmanagedType.BStr)] string duplicatesFolder)
        {
            lock (_manager)
            {
                // The three folder names arrive as separate strings and are packed into one
                // FTLocalization. Each value is matched to its property by name, not by parameter
                // order.
                _manager.LogOn(appName, logPath, hiddenFolder, saveDebugInfo, new FTLocalization()
                {
                    ConflictsFolderName = conflictsFolder,
                    BackupFolderName = backupFolder,
                    DuplicateIssuesName = duplicatesFolder
                });
            }
        }

        [DllExport(CallingConvention = CallingConvention.StdCall)]
        static short Merge([MarshalAs(UnmanagedType.IUnknown)] object receivedItem
            , [MarshalAs(UnmanagedType.IUnknown)] object existingItem
            , [MarshalAs(UnmanagedType.BStr)] string sIdentificator
            )
        {
            lock (_manager)
            {
                // The as casts give null instead of throwing when a COM object is not an RDOMail.
                return _manager.Merge(
                    receivedItem as Redemption.RDOMail,
                    existingItem as Redemption.RDOMail,
                    sIdentificator
                    );
            }
        }

        [DllExport(CallingConvention = CallingConvention.StdCall)]
        static short FindDuplicates(
            [MarshalAs(UnmanagedType.IUnknown)] object receivedItem,
            out System.Array aFoundRDOItems,
            [MarshalAs(UnmanagedType.BStr)] string folderID,
            [MarshalAs(UnmanagedType.BStr)] string storeID,
            [MarshalAs(UnmanagedType.BStr)] string sIdentificator
            )
        {
            lock (_manager)
            {
                // The user selection is fixed at eIgnore, so the unmanaged caller cannot choose
                // it. Matches come back through the out array.
                return _manager.FindDuplicates(
                    receivedItem as Redemption.RDOMail,
                    out aFoundRDOItems,
                    folderID,
                    storeID,
                    FTDuplicatesManager.eUsrSelection.eIgnore,
                    sIdentificator
                    );
            }
        }

        [DllExport(CallingConvention = CallingConvention.StdCall)]
        static short ProceedDuplicates([MarshalAs(UnmanagedType.IUnknown)] object receivedItem
            , object[] aItemsOnPC
            , [MarshalAs(UnmanagedType.BStr)] string sIdentificator
            )
        {
            lock (_manager)
            {
                // Uses the same casting and fixed eIgnore selection as FindDuplicates. The
                // aItemsOnPC array is passed on unchanged.
                return _manager.ProceedDuplicates(
                    receivedItem as Redemption.RDOMail,
                    aItemsOnPC,
                    FTDuplicatesManager.eUsrSelection.eIgnore,
                    sIdentificator
                    );
            }

        }
    }
}
