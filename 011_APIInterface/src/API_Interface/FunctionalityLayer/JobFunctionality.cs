using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading;
using Syleza.Core;
using Syleza.Core.Layer;

namespace API_Interface.FunctionalityLayer
{
    /// <summary>
    /// One session with a Syleza job: opens it through the host (Syleza_API.JobFuncionalityLayer),
    /// holds the command batch (Commands) and the ids the host gives back, and routes queries.
    /// A job opened in this process (status 1-3) is called directly; a job held by a running q3
    /// process (status = its pid, above 3) is asked through the IPC sender, and its answer comes
    /// back as a store file in the job's exchange folder (WebAbFolder).
    /// </summary>
    public class JobFunctionality
    {
        /// <summary>Exchange folder of the job, appended to the job location.</summary>
        public static string WebAbFolder = "\\.tmpcst";
        private const string CallbackFile = "\\BoApiCallbacks.cst";
        private const int CallbackPolls = 60;          // 2 s apart, as in IdentNumberSearchFunctionality
        private const int NoKey = -99999999;

        public string JobLocation;
        public string Language;
        public int Q3ProcessId;
        public int OpenStatus;
        public List<string> JobProperties;
        public CommandsFunctionality Commands;
        /// <summary>The next ident number the job gives out (set by Commands.Initialize; below 100000 = not initialised).</summary>
        public int NextIdnr;
        /// <summary>Ident numbers created by the executed command batches.</summary>
        public List<int> ListIdnr;
        /// <summary>Ids read back from the host after a script or callback.</summary>
        public List<int> ListofCstIds;

        private Syleza.Steel.Api.Ipc.Sender m_pSenderToSylezaJob;

        public JobFunctionality(string jobLocation, string language, int q3Pid)
        {
            CStoreLayer.Initialise();
            JobLocation = jobLocation ?? string.Empty;
            Language = language;
            Q3ProcessId = q3Pid;
            JobProperties = new List<string>();
            ListIdnr = new List<int>();
            ListofCstIds = new List<int>();
            Commands = new CommandsFunctionality(this);
        }

        private bool ThroughQ3 => Q3ProcessId > 3 && m_pSenderToSylezaJob != null;

        /// <summary>
        /// Opens (or, with a pid above 3, attaches to) the job and returns the host's status:
        /// 0 failed, 2 opened, 3 connected, above 3 the pid of the q3 process holding it.
        /// </summary>
        public int OpenJob(string location, bool newJob, string[] args, int pidq3 = 0)
        {
            JobLocation = location ?? string.Empty;
            int status;
            if (pidq3 > 3)
                status = pidq3;
            else
            {
                if (Syleza_API.JobFuncionalityLayer.StartSyleza(string.Empty, Language ?? string.Empty) <= 0) return 0;
                string parameter = args == null ? string.Empty : string.Join(" ", args.Where(a => a != location));
                status = Syleza_API.JobFuncionalityLayer.JobOpening(JobLocation, newJob, parameter);
            }

            if (status > 3)
            {
                var folder = new DirectoryInfo(JobLocation + WebAbFolder);
                if (folder.Exists) RecursiveDelete(folder, false);
                else folder.Create();
                Q3ProcessId = status;
                m_pSenderToSylezaJob = new Syleza.Steel.Api.Ipc.Sender();
            }

            OpenStatus = status > 0 ? status : 0;
            if (OpenStatus > 0) GetJobProperties();
            return OpenStatus;
        }

        /// <summary>The open status while the host still holds the job, else 0.</summary>
        public int GetJobOpenStatus()
        {
            if (OpenStatus <= 0) return 0;
            if (Q3ProcessId > 3) return Q3ProcessId;
            return Syleza_API.JobFuncionalityLayer.GetJobProperties().Count > 0 ? OpenStatus : 0;
        }

        public void GetJobProperties()
        {
            var properties = new List<string>();
            if (!Q3AccessFunc(ref properties, "GetJobProperties", 0, NoKey))
                properties = Syleza_API.JobFuncionalityLayer.GetJobProperties();
            JobProperties = properties ?? new List<string>();
        }

        public bool CloseJob()
        {
            bool closed = Syleza_API.JobFuncionalityLayer.JobClosing(Q3ProcessId);
            OpenStatus = 0;
            Q3ProcessId = 0;
            m_pSenderToSylezaJob = null;
            JobProperties = new List<string>();
            return closed;
        }

        /// <summary>Deletes the content of folder, and the folder itself when deleteFolder.</summary>
        public static void RecursiveDelete(DirectoryInfo folder, bool deleteFolder)
        {
            if (!folder.Exists) return;
            foreach (var file in folder.GetFiles()) file.Delete();
            foreach (var dir in folder.GetDirectories()) RecursiveDelete(dir, true);
            if (deleteFolder) folder.Delete();
        }

        /// <summary>Hands a callback command to the host (the q3 process when attached).</summary>
        public int ExecuteCallback(string callback)
        {
            if (ThroughQ3) return m_pSenderToSylezaJob.ExecuteCallback(Q3ProcessId, callback) ? 0 : -1;
            return CStore.ExecuteCallbackList(1, callback);
        }

        /// <summary>
        /// Hands a list of callbacks to the host, as ExecuteCallback; the four values that follow
        /// the list are not passed on by this session.
        /// </summary>
        public int ApiDoClbLis(string callbacks, int value1, int value2, int value3, int value4)
        {
            return ExecuteCallback(callbacks);
        }

        /// <summary>Asks the host to save the job database (boc3db).</summary>
        public int SaveBoc3db()
        {
            return ExecuteCallback("SaveBoc3db");
        }

        /// <summary>
        /// Runs a command script (FFEIN) in the job: the lines are normalised and formatted, handed
        /// to the host (a q3 process also gets initGloVar, to reset its global variables), and the
        /// id the script leaves under the key CstM/cOut/default (its negated
        /// ident) is read back into ListofCstIds.
        /// </summary>
        public void ExecuteFFEIN(List<string> commands, int type, bool initGloPlane, bool initGloVar)
        {
            ListofCstIds.Clear();
            var script = NormalizeAndFormatFFEIN.Range(commands, 0, commands.Count);
            // the script starts in the global plane when asked to
            if (initGloPlane) script.Insert(0, "%aEBENE:GLO1-GLO2-GLO3;");
            string text = string.Join(Environment.NewLine, script);
            if (ThroughQ3)
            {
                string file = JobLocation + WebAbFolder + "\\BoApiFfein.txt";
                File.WriteAllText(file, text);
                m_pSenderToSylezaJob.ExecuteCallback(Q3ProcessId, "FFEIN<" + type + ":" + file + ":" + (initGloVar ? 1 : 0) + ">");
            }
            else
                CStore.ExecuteDiCall(type, text);

            int value;
            if (int.TryParse(CStore.GetRscString(0, 0, "CstM", "cOut", "default", 0, 0).Trim(), out value) && value != 0)
                ListofCstIds.Add(-value);
        }

        /// <summary>Reads the ints of store cst into ListofCstIds; true when it holds any.</summary>
        public bool BoApiCallbacksCst2List(int cst)
        {
            ListofCstIds = cst > 0 ? CStore.ExportInt(cst) : new List<int>();
            if (cst > 0) CStore.FreeCst(cst);
            return ListofCstIds.Count > 0;
        }

        /// <summary>Imports values into a store marked with the reserved key (first, last); returns its id.</summary>
        public int CstImportInts(List<int> values, int first, int last)
        {
            int cst = CStore.ImportInt(values);
            if (cst > 0) CStore.SetUserId(cst, first, last);
            return cst;
        }

        /// <summary>Frees store cst when it carries the reserved key (first, last).</summary>
        public void CstRemove(int cst, int first, int last)
        {
            var key = CStore.GetUserId(cst);
            if (key.Count == 2 && key[0] == first && key[1] == last)
                CStore.FreeCst(cst);
        }

        /// <summary>
        /// Marks store cst (kind 1 text, 2 int, 3 double) with the key (type, number) so the host
        /// finds it; for a q3 process the store is also written to the exchange folder. Returns the
        /// handle of a store the write made (0 when none), which the caller frees.
        /// </summary>
        public int CstSetBkzAndWriteCst(int cst, int kind, int type, int number)
        {
            CStore.SetUserId(cst, type, number);
            if (!ThroughQ3) return 0;
            int written = CStore.WriteCst(cst, kind, JobLocation + WebAbFolder + "\\_" + type + "_" + number + ".cst");
            return written > 0 ? written : 0;
        }

        /// <summary>
        /// Asks the q3 process holding the job for func(arg, key) through the IPC sender and reads
        /// its answer into result. False when the job is not held by a q3 process or no answer
        /// came; the caller then calls the host function directly.
        /// </summary>
        public bool Q3AccessFunc<T>(ref T result, string func, int arg, int key)
        {
            if (!ThroughQ3) return false;
            var answer = new FileInfo(JobLocation + WebAbFolder + CallbackFile);
            if (answer.Exists) answer.Delete();
            m_pSenderToSylezaJob.ExecuteCallback(Q3ProcessId, func + "<" + arg + ":" + key + ">");
            for (int i = 0; i < CallbackPolls && !File.Exists(answer.FullName); i++) Thread.Sleep(2000);
            if (!File.Exists(answer.FullName)) return false;
            int cst = CStore.ReadCst(answer.FullName);
            File.Delete(answer.FullName);
            if (cst <= 0) return false;

            object value;
            if (typeof(T) == typeof(List<int>)) value = CStore.ExportInt(cst);
            else if (typeof(T) == typeof(List<double>)) value = CStore.ExportDble(cst);
            else if (typeof(T) == typeof(List<string>)) value = CStore.ExportTxt(cst);
            else if (typeof(T) == typeof(int)) value = CStore.ExportInt(cst).FirstOrDefault();
            else if (typeof(T) == typeof(double)) value = CStore.ExportDble(cst).FirstOrDefault();
            else if (typeof(T) == typeof(string)) value = CStore.ExportTxt(cst).FirstOrDefault() ?? string.Empty;
            else if (typeof(T) == typeof(bool)) { result = (T)(object)BoApiCallbacksCst2List(cst); return true; }
            else { CStore.FreeCst(cst); return false; }
            CStore.FreeCst(cst);
            result = (T)value;
            return true;
        }
    }
}
