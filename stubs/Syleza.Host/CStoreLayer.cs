// Stand-in for the Syleza host's store layer Syleza.Core.Layer.CStoreLayer (the host's in-process
// backend behind Syleza.Core.CStore). Plain in-memory stores: it keeps what is written to it and
// gives it back; stores go to and come from files in a plain text form of its own.
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;

namespace Syleza.Core.Layer
{
    public partial class CStoreLayer : CStore
    {
        private sealed class Store
        {
            public char Kind;                         // 'I' ints, 'D' doubles, 'T' texts
            public List<int> Ints = new List<int>();
            public List<double> Dbls = new List<double>();
            public List<string> Txts = new List<string>();
            public List<int> UserId = new List<int>();
        }

        private readonly Dictionary<int, Store> stores = new Dictionary<int, Store>();
        private readonly Dictionary<string, string> rsc = new Dictionary<string, string>();
        private int nextId = 1;

        /// <summary>Commands and callbacks handed to the host (ExecuteDiCall / ExecuteCallbackList), in order.</summary>
        public static readonly List<string> ExecutedCommands = new List<string>();

        public static void Initialise()
        {
            if (internalCStore == null) internalCStore = new CStoreLayer();
        }

        private int Add(Store s) { int id = nextId++; stores[id] = s; return id; }
        private Store Get(int id) { Store s; return stores.TryGetValue(id, out s) ? s : null; }

        protected override List<string> internalGetSlcList(int usnr, int ustp, string region)
        {
            var s = Get(internalGetId(usnr, ustp));
            return s == null ? new List<string>() : new List<string>(s.Txts);
        }

        protected override string internalGetSlcString(int usnr, int ustp, int region, int index)
        {
            var l = internalGetSlcList(usnr, ustp, null);
            return index >= 0 && index < l.Count ? l[index] : string.Empty;
        }

        protected override int internalImportInt(List<int> Ivals) { return Add(new Store { Kind = 'I', Ints = new List<int>(Ivals) }); }
        protected override List<int> internalExportInt(int cstid) { var s = Get(cstid); return s == null ? new List<int>() : new List<int>(s.Ints); }
        protected override int internalImportDble(List<double> Dvals) { return Add(new Store { Kind = 'D', Dbls = new List<double>(Dvals) }); }
        protected override List<double> internalExportDble(int cstid) { var s = Get(cstid); return s == null ? new List<double>() : new List<double>(s.Dbls); }
        protected override int internalImportTxt(List<string> Texts) { return Add(new Store { Kind = 'T', Txts = new List<string>(Texts) }); }
        protected override List<string> internalExportTxt(int cid) { var s = Get(cid); return s == null ? new List<string>() : new List<string>(s.Txts); }

        protected override int internalGetSlcIndexOfString(int usnr, int ustp, int region, string searchtext, int casesensitive)
        {
            var l = internalGetSlcList(usnr, ustp, null);
            return l.FindIndex(t => string.Compare(t, searchtext, casesensitive == 0) == 0);
        }

        protected override string internalGetRscString(string searchKey) { string v; return rsc.TryGetValue(searchKey, out v) ? v : string.Empty; }
        protected override void internalSetRscString(string searchKey, string value) { rsc[searchKey] = value; }

        protected override int internalExecuteDiCall(int ianz, string execCommand) { ExecutedCommands.Add(execCommand); return 0; }
        protected override int internalExecuteCallbackList(int ianz, string execCommand) { ExecutedCommands.Add(execCommand); return 0; }

        protected override int internalReadAscCst(int itp, int nbytes, string filename)
        {
            if (!File.Exists(filename)) return 0;
            return internalImportTxt(File.ReadAllLines(filename).ToList());
        }

        // File form: first line the kind (I, D or T), then one value a line.
        protected override int internalReadCst(string filename)
        {
            if (!File.Exists(filename)) return 0;
            var lines = File.ReadAllLines(filename);
            if (lines.Length == 0) return 0;
            var rest = lines.Skip(1);
            switch (lines[0])
            {
                case "I": return internalImportInt(rest.Select(v => int.Parse(v, CultureInfo.InvariantCulture)).ToList());
                case "D": return internalImportDble(rest.Select(v => double.Parse(v, CultureInfo.InvariantCulture)).ToList());
                case "T": return internalImportTxt(rest.ToList());
                default: return 0;
            }
        }

        protected override int internalWriteCst(int cst, int ityp, string filename)
        {
            var s = Get(cst);
            if (s == null) return -1;
            IEnumerable<string> values = s.Kind == 'I' ? s.Ints.Select(v => v.ToString(CultureInfo.InvariantCulture))
                : s.Kind == 'D' ? s.Dbls.Select(v => v.ToString("R", CultureInfo.InvariantCulture)) : s.Txts;
            File.WriteAllLines(filename, new[] { s.Kind.ToString() }.Concat(values));
            return 0;
        }

        protected override int internalFreeCst(int id) { return stores.Remove(id) ? 0 : -1; }

        protected override int internalGetId(int usnr, int ustp)
        {
            foreach (var kv in stores)
                if (kv.Value.UserId.Count == 2 && kv.Value.UserId[0] == usnr && kv.Value.UserId[1] == ustp) return kv.Key;
            return 0;
        }

        protected override int internalDelUserId(int cstid) { var s = Get(cstid); if (s == null) return -1; s.UserId.Clear(); return 0; }
        protected override List<int> internalGetUserId(int cstid) { var s = Get(cstid); return s == null ? new List<int>() : new List<int>(s.UserId); }

        protected override int internalSetUserId(int id, int usnr, int ustp)
        {
            var s = Get(id);
            if (s == null) return -1;
            s.UserId = new List<int> { usnr, ustp };
            return 0;
        }
    }
}
