// Stand-in for the Syleza host's native interface q3_dll_Interop (the job manager's DLL entry
// points that 007_SylezaAPI/Syleza_wrapper.cs calls). Plain in-memory host: one open job holding
// job and phase properties and the 3D elements created through CreateElm3D; queries give back
// what was written. Nothing here computes geometry the host would compute (volumes, cuts ...):
// those queries answer with empty lists / 0.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Syleza.Core;
using Syleza.Core.Layer;

namespace Syleza
{
    public static partial class q3_dll_Interop
    {
        private sealed class Element
        {
            public int Type;                                  // 0 profile, 1 plate, 2 bolt, 3 weld
            public List<int> Ints = new List<int>();
            public List<double> Dbls = new List<double>();
            public List<string> Txts = new List<string>();
            public List<double> Plane = new List<double>();
            public List<double> Points = new List<double>();
            public List<int> Partners = new List<int>();
            public Dictionary<int, int> IntAtt = new Dictionary<int, int>();
            public Dictionary<int, double> DblAtt = new Dictionary<int, double>();
            public Dictionary<int, string> StrAtt = new Dictionary<int, string>();
        }

        private static readonly SortedDictionary<int, Element> elements = new SortedDictionary<int, Element>();
        private static readonly List<string> jobProperties = new List<string>();
        private static readonly SortedDictionary<int, List<string>> phases = new SortedDictionary<int, List<string>>();
        private static string openJob;
        private const int JobPropertyCount = 21;      // the job header fields (customer ... free 5 value)

        public static int StartSyleza(string Products, string Parameter) { return 1; }

        /// <summary>0 = not opened, 2 = new job opened, 3 = existing job opened.</summary>
        public static int OpenJob(string Location, bool newjob, string Parameter)
        {
            if (string.IsNullOrEmpty(Location)) return 0;
            if (!Directory.Exists(Location))
            {
                if (!newjob) return 0;
                Directory.CreateDirectory(Location);
            }
            if (newjob || !string.Equals(openJob, Location, StringComparison.OrdinalIgnoreCase))
            {
                elements.Clear();
                phases.Clear();
                jobProperties.Clear();
                jobProperties.AddRange(Enumerable.Repeat(string.Empty, JobPropertyCount));
            }
            openJob = Location;
            return newjob ? 2 : 3;
        }

        public static bool q3_dll_interop_CloseJobAPI(int q3pid)
        {
            if (openJob == null) return false;
            openJob = null;
            return true;
        }

        public static void SetJobProperty(int index, string Value)
        {
            while (jobProperties.Count <= index) jobProperties.Add(string.Empty);
            if (index >= 0) jobProperties[index] = Value;
        }

        public static List<string> GetJobProperties() { return openJob == null ? new List<string>() : new List<string>(jobProperties); }

        public static void SetJobProperties(int cstnr, int csttp)
        {
            var values = TextsOf(cstnr, csttp);
            for (int i = 0; i < values.Count; i++) SetJobProperty(i, values[i]);
        }

        public static List<string> GetPhaseProperties(int PhaseNumber, int CstOrKey)
        {
            List<string> p;
            return phases.TryGetValue(PhaseNumber, out p) ? new List<string>(p) : new List<string>();
        }

        public static void SetPhaseProperties(int PhaseNumber, int cstnr, int csttp)
        {
            var values = TextsOf(cstnr, csttp);
            for (int i = 0; i < values.Count; i++) SetPhaseProperty(PhaseNumber, i, values[i]);
        }

        public static void SetPhaseProperty(int Phasenumber, int index, string Value)
        {
            List<string> p;
            if (!phases.TryGetValue(Phasenumber, out p)) phases[Phasenumber] = p = new List<string>();
            while (p.Count <= index) p.Add(string.Empty);
            if (index >= 0) p[index] = Value;
        }

        public static List<int> GetPhaseNumbers() { return phases.Keys.ToList(); }
        public static int GetNumberofBeamsinJob() { return elements.Values.Count(e => e.Type <= 1); }
        public static int GetNumberofBoltsinJob() { return elements.Values.Count(e => e.Type == 2); }

        /// <summary>
        /// Creates an element from the stores whose handles are given and returns its new ident
        /// number (100001 upwards), or 0 when there is no open job.
        /// </summary>
        public static ValueType CreateElm3D(int Elm3DType, int CstIntData, int CstDblData, int CstTxtData, int CstPlane, int CstPoints, int CstIdents)
        {
            if (openJob == null) return 0;
            CStoreLayer.Initialise();
            var e = new Element { Type = Elm3DType };
            if (CstIntData > 0) e.Ints = CStore.ExportInt(CstIntData);
            if (CstDblData > 0) e.Dbls = CStore.ExportDble(CstDblData);
            if (CstTxtData > 0) e.Txts = CStore.ExportTxt(CstTxtData);
            if (CstPlane > 0) e.Plane = CStore.ExportDble(CstPlane);
            if (CstPoints > 0) e.Points = CStore.ExportDble(CstPoints);
            if (CstIdents > 0) e.Partners = CStore.ExportInt(CstIdents);
            int ident = elements.Count == 0 ? 100001 : Math.Max(100001, elements.Keys.Last() + 1);
            elements[ident] = e;
            return ident;
        }

        private static List<string> TextsOf(int usnr, int ustp)
        {
            CStoreLayer.Initialise();
            int id = CStore.GetId(usnr, ustp);
            return id > 0 ? CStore.ExportTxt(id) : new List<string>();
        }

        private static Element Elm(int ident) { Element e; return elements.TryGetValue(ident, out e) ? e : null; }

        // IndexCst: 0 = all values, > 0 = the value at that position, < 0 = the positions listed in store -IndexCst.
        private static List<T> Pick<T>(List<T> all, int IndexCst)
        {
            if (IndexCst == 0) return new List<T>(all);
            var idx = IndexCst > 0 ? new List<int> { IndexCst } : CStore.ExportInt(-IndexCst);
            return idx.Select(i => i >= 0 && i < all.Count ? all[i] : default(T)).ToList();
        }

        private static List<int> Ints(int ident, int IndexCst) { var e = Elm(ident); return e == null ? new List<int>() : Pick(e.Ints, IndexCst); }
        private static List<double> Dbls(int ident, int IndexCst) { var e = Elm(ident); return e == null ? new List<double>() : Pick(e.Dbls, IndexCst); }
        private static List<string> Txts(int ident, int IndexCst) { var e = Elm(ident); return e == null ? new List<string>() : Pick(e.Txts, IndexCst); }
        private static List<double> PlaneOf(int ident) { var e = Elm(ident); return e == null ? new List<double>() : new List<double>(e.Plane); }
        private static List<double> PointsOf(int ident) { var e = Elm(ident); return e == null ? new List<double>() : new List<double>(e.Points); }
        private static List<int> PartnersOf(int ident) { var e = Elm(ident); return e == null ? new List<int>() : new List<int>(e.Partners); }

        private static List<int> All(int phasenumber, Func<Element, bool> kind)
        {
            return elements.Where(kv => kind(kv.Value) && (phasenumber == 0 || (kv.Value.IntAtt.ContainsKey(11) && kv.Value.IntAtt[11] == phasenumber)))
                .Select(kv => kv.Key).ToList();
        }

        private static List<int> Of(int beam, int type)
        {
            return elements.Where(kv => kv.Value.Type == type && kv.Value.Partners.Contains(beam)).Select(kv => kv.Key).ToList();
        }

        // Attributes (shared by bolts, profiles and welds)
        public static string GetStringAttByIndex(int Identnumber, int Index) { var e = Elm(Identnumber); string v; return e != null && e.StrAtt.TryGetValue(Index, out v) ? v : string.Empty; }
        public static ValueType GetIntegerAttByIndex(int Identnumber, int Index) { var e = Elm(Identnumber); int v; return e != null && e.IntAtt.TryGetValue(Index, out v) ? v : 0; }
        public static ValueType GetDoubleAttByIndex(int Identnumber, int Index) { var e = Elm(Identnumber); double v; return e != null && e.DblAtt.TryGetValue(Index, out v) ? v : 0.0; }

        // Bolts
        public static List<string> GetBoltStringData(int Identnumber, int IndexCst) { return Txts(Identnumber, IndexCst); }
        public static List<int> GetBoltIntegerData(int Identnumber, int IndexCst) { return Ints(Identnumber, IndexCst); }
        public static List<double> GetBoltDoubleData(int Identnumber, int IndexCst) { return Dbls(Identnumber, IndexCst); }
        public static List<double> GetBoltCos(int Identnumber) { return PlaneOf(Identnumber); }
        public static List<double> GetBoltPoints(int Identnumber) { return PointsOf(Identnumber); }
        public static List<int> GetBoltPartners(int Identnumber) { return PartnersOf(Identnumber); }

        // Profiles and plates
        public static List<int> GetProfileIntegerData(int Identnumber, int IndexCst) { return Ints(Identnumber, IndexCst); }
        public static ValueType GetProfileIntegerDataCst(int Identnumber) { var e = Elm(Identnumber); return e == null ? 0 : CStore.ImportInt(e.Ints); }
        public static List<string> GetProfileStringData(int Identnumber, int IndexCst) { return Txts(Identnumber, IndexCst); }
        public static List<double> GetProfileDoubleData(int Identnumber, int IndexCst) { return Dbls(Identnumber, IndexCst); }
        public static List<int> GetProfileGeometricIntValue(int Identnumber) { return new List<int>(); }
        public static List<double> GetProfileVolumeandSurface(int Identnumber) { return new List<double>(); }
        public static List<double> GetProfileCenterofGravity(int Identnumber) { return new List<double>(); }
        public static List<double> GetProfileCos(int Identnumber, int view, bool gp) { return PlaneOf(Identnumber); }
        public static List<double> GetProfileCrossSections(int Identnumber) { return new List<double>(); }
        public static List<double> GetPlateContour(int Identnumber) { return new List<double>(); }
        public static ValueType GetProfileEndCuts(int Identnumber) { return 0; }
        public static ValueType GetProfileCutOuts(int Identnumber) { return 0; }
        public static ValueType IsSweptAnd1SegmentEtl(int Identnumber) { return 0; }
        public static void Get3DWukFile(int IdentOrCst, string wukfile) { }

        // Search
        public static List<int> GetAllBeams(int phasenumber) { return All(phasenumber, e => e.Type <= 1); }
        public static List<int> GetAllBolts(int phasenumber) { return All(phasenumber, e => e.Type == 2); }
        public static List<int> GetAllWelds(int phasenumber) { return All(phasenumber, e => e.Type == 3); }
        public static List<int> GetWeldsOfBeam(int IdentNumber) { return Of(IdentNumber, 3); }
        public static List<int> GetBoltsOfBeam(int IdentNumber) { return Of(IdentNumber, 2); }

        // Welds
        public static List<int> GetWeldIntegerData(int Identnumber, int IndexCst) { return Ints(Identnumber, IndexCst); }
        public static List<string> GetWeldStringData(int Identnumber, int IndexCst) { return Txts(Identnumber, IndexCst); }
        public static List<double> GetWeldDoubleData(int Identnumber, int cst) { return Dbls(Identnumber, cst); }
        public static List<int> GetWeldPartners(int Identnumber) { return PartnersOf(Identnumber); }
        public static List<double> GetWeldPolygon(int Identnumber) { return PointsOf(Identnumber); }
        public static List<double> GetWeldCos(int Identnumber) { return PlaneOf(Identnumber); }
    }
}
