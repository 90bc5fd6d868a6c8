// Stand-in for the capture host that 002_ACDB reaches through COM, which does not exist here.
// The same type names and members as 002_ACDB, as far as 004_BatchCheck calls them. Its batches
// are files in the folder named by the environment variable ACDB_BATCHES, one file a batch
// (<name>.batch, lines of Key=Value: Name, BatchClassName, CreateDate, ProcessID, State,
// StationID, Priority). The import stand-in of 003_AutoImport writes the same files.
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;

namespace ACDB
{
    public enum DorvolinDbState
    {
        DorvolinDbNoStateFilter = 0,
        DorvolinDbBatchReady = 2,
        DorvolinDbBatchInProgress = 4,
        DorvolinDbBatchSuspended = 8,
        DorvolinDbBatchError = 32,
        DorvolinDbBatchCompleted = 64,
        DorvolinDbBatchReserved = 128
    }

    public enum DorvolinDbFilter
    {
        DorvolinDbNoFilter = 0
    }

    public interface _Login
    {
        void Login(string strRes1 = "", string strRes2 = "");
        void ValidateUser(string strUniqueID, bool bShowDlg = true, string strUserID = "", string strPwd = "");
    }

    public interface Login : _Login
    {
        RuntimeSession RuntimeSession { get; }
    }

    public class LoginClass : Login
    {
        private RuntimeSession session;

        public void Login(string strRes1 = "", string strRes2 = "")
        {
        }

        public void ValidateUser(string strUniqueID, bool bShowDlg = true, string strUserID = "", string strPwd = "")
        {
            session = new RuntimeSessionClass();
        }

        public RuntimeSession RuntimeSession
        {
            get { return session; }
        }
    }

    public interface _RuntimeSession
    {
        BatchCollection get_BatchCollection(DorvolinDbFilter eFilterOptions = 0, int lProcessID = 0, DorvolinDbState eStates = 0, bool bUserFilter = true);
    }

    public interface RuntimeSession : _RuntimeSession
    {
    }

    public class RuntimeSessionClass : RuntimeSession
    {
        /// <summary>The batches of the folder; process 0 and state 0 select all.</summary>
        public BatchCollection get_BatchCollection(DorvolinDbFilter eFilterOptions = 0, int lProcessID = 0, DorvolinDbState eStates = 0, bool bUserFilter = true)
        {
            var batches = Directory.GetFiles(Environment.GetEnvironmentVariable("ACDB_BATCHES"), "*.batch")
                .Select(f => new BatchClass(f))
                .Where(b => (lProcessID == 0 || b.ProcessID == lProcessID) && (eStates == 0 || (b.State & (int)eStates) != 0));
            return new BatchCollectionClass(batches.ToList());
        }
    }

    public interface _BatchCollection : IEnumerable
    {
        new IEnumerator GetEnumerator();
    }

    public interface BatchCollection : _BatchCollection
    {
    }

    public class BatchCollectionClass : BatchCollection
    {
        private readonly List<BatchClass> batches;

        internal BatchCollectionClass(List<BatchClass> batches)
        {
            this.batches = batches;
        }

        public IEnumerator GetEnumerator()
        {
            return batches.GetEnumerator();
        }
    }

    /// <summary>One batch file; the host's batch properties are read late-bound.</summary>
    public class BatchClass
    {
        private readonly string file;
        private readonly Dictionary<string, string> fields;

        internal BatchClass(string file)
        {
            this.file = file;
            fields = new Dictionary<string, string>();
            foreach (var line in File.ReadAllLines(file).Where(l => l.Contains("=")))
                fields[line.Substring(0, line.IndexOf('='))] = line.Substring(line.IndexOf('=') + 1);
        }

        private string Field(string name)
        {
            string value;
            return fields.TryGetValue(name, out value) ? value : "";
        }

        public string Name { get { return Field("Name"); } }
        public string BatchClassName { get { return Field("BatchClassName"); } }
        public string CreateDate { get { return Field("CreateDate"); } }
        public int ProcessID { get { return int.Parse(Field("ProcessID")); } }
        public int State { get { return int.Parse(Field("State")); } }
        public string StationID { get { return Field("StationID"); } }
        public int Priority { get { return int.Parse(Field("Priority")); } }

        public void BatchOpen(int lRequestingProcessId)
        {
            if (!File.Exists(file))
                throw new InvalidOperationException("Batch " + Name + " no longer exists");
        }

        public void BatchDelete()
        {
            File.Delete(file);
            if (Directory.Exists(file + ".files"))
                Directory.Delete(file + ".files", true);
        }
    }
}
