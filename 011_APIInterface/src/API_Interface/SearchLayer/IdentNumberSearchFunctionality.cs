/*
 * Collects element ident numbers into public lists and dictionaries that callers read after
 * calling the matching Get method. The unfiltered GetAll methods ask the job's Q3AccessFunc first
 * and fall back to Search_JobLayer when there is no job or the call returns false. The phase
 * methods query Search_JobLayer directly and keep only elements whose integer attribute 11 equals
 * the phase. GetSelectionOfSylezaElements fetches a selection from another process through a
 * callback file and stores the exported ids in ListofCstIds, which the two Cst list readers then
 * index.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Syleza;
using Syleza.Core;
using Syleza.Core.Layer;
using API_Interface.FunctionalityLayer;

namespace API_Interface.SearchLayer
{
    public class IdentNumberSearchFunctionality
    {
        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="_myJob"></param>
        public IdentNumberSearchFunctionality(JobFunctionality _myJob = null)
        {
            Syleza.Core.Layer.CStoreLayer.Initialise();

            // Every result container starts empty rather than null, so the Get methods can call
            // Clear without null checks.
            ListofCstIds = new List<int>();
            ListofBeams = new List<int>();
            ListofBolts = new List<int>();
            ListofWelds = new List<int>();
            ListofPlates = new List<int>();

            BoltsOfListofBeams = new Dictionary<int, List<int>>();
            WeldsOfListofBeams = new Dictionary<int, List<int>>();

            MyJob = _myJob;
        }

        /// <summary>
        /// destructor
        /// </summary>
        ~IdentNumberSearchFunctionality()
        {
        }

        /// <summary>
        /// Several methods replace these list objects instead of refilling them, so callers should
        /// re-read the field after each call rather than keep an earlier reference.
        /// </summary>
        public List<int> ListofCstIds;
        public Dictionary<int, List<int>> BoltsOfListofBeams;
        public Dictionary<int, List<int>> WeldsOfListofBeams;
        public List<int> ListofBeams;
        public List<int> ListofBolts;
        public List<int> ListofWelds;
        public List<int> ListofPlates;
        public JobFunctionality MyJob;

       
        /// <summary>
        /// Obtains all Beams in this/or named phase
        /// </summary>
        /// <param name="phasenumber"></param>
        public void GetAllBeams(int phasenumber = 0)
        {
            // Cleared first so Q3AccessFunc receives an empty list by ref; when MyJob is null or
            // the call returns false, the field is replaced by the list from Search_JobLayer, and
            // the default phasenumber 0 goes to both paths.
            ListofBeams.Clear();

            if (MyJob == null || !MyJob.Q3AccessFunc(ref ListofBeams, "GetAllBeams", phasenumber, -99999999))
                ListofBeams = Search_JobLayer.GetAllBeams(phasenumber);
        }

        /// <summary>
        /// Obtains all Bolts
        /// </summary>
        public void GetAllBolts(int phasenumber = 0)
        {
            ListofBolts.Clear();

            // Same job-first, Search_JobLayer-fallback order as GetAllBeams, writing into
            // ListofBolts.
            if (MyJob == null || !MyJob.Q3AccessFunc(ref ListofBolts, "GetAllBolts", phasenumber, -99999999))
                ListofBolts = Search_JobLayer.GetAllBolts(phasenumber);
        }

        /// <summary>
        /// Obtains all Welds
        /// </summary>
        public void GetAllWelds(int phasenumber = 0)
        {
            ListofWelds.Clear();

            // Same order again for welds, with the same -99999999 argument as the other two GetAll
            // methods.
            if (MyJob == null || !MyJob.Q3AccessFunc(ref ListofWelds, "GetAllWelds", phasenumber, -99999999))
                ListofWelds = Search_JobLayer.GetAllWelds(phasenumber);
        }

        /// <summary>
        /// Obtains all Bolts of the specifed phase
        /// </summary>
        public void GetAllBoltsOfPhase(int PhaseNumber)
        {
            // ListofBolts is cleared even when the phase is rejected, so PhaseNumber below 1
            // leaves it empty.
            ListofBolts.Clear();

            if (PhaseNumber < 1) return;

            List<int> phaseBolts = Search_JobLayer.GetAllBolts(PhaseNumber);

            for (int iCounter = 0; iCounter < phaseBolts.Count; iCounter++)
            {
                // A bolt is kept only if its integer attribute at index 11 equals PhaseNumber; for
                // phase 2, a bolt reading 3 there is dropped.
                int phasenum =  (Int32)Bolt_FuncionalityLayer.GetIntegerAttByIndex(phaseBolts[iCounter], 11);

                if (PhaseNumber == phasenum)
                    ListofBolts.Add(phaseBolts[iCounter]);
            }
        }

        /// <summary>
        /// Obtains all the welds of the specifed phase
        /// </summary>
        /// <param name="PhaseNumber"></param>
        public void GetAllWeldsOfPhase(int PhaseNumber)
        {
            // Mirrors GetAllBoltsOfPhase for welds, filtered on the same attribute index.
            ListofWelds.Clear();

            if (PhaseNumber < 1) return;

            List<int> phaseWelds = Search_JobLayer.GetAllWelds(PhaseNumber);

            for (int iCounter = 0; iCounter < phaseWelds.Count; iCounter++)
            {
                int phasenum = (Int32)Weld_FuncionalityLayer.GetIntegerAttByIndex(phaseWelds[iCounter], 11);

                if (PhaseNumber == phasenum)
                    ListofWelds.Add(phaseWelds[iCounter]);
            }
        }

        /// <summary>
        /// Initializes Dictionary of Welds of the given beams
        /// </summary>
        /// <param name="IdentNumbers"></param>
        public void GetWeldsOfListofBeams(List<int> IdentNumbers)
        {
            // Rebuilt from scratch with the given idents as keys; a duplicate ident makes
            // Dictionary.Add throw, leaving the entries added before it in place.
            WeldsOfListofBeams.Clear();

            for (int i = 0; i < IdentNumbers.Count; i++)
            {
                List<int> weldsOfBeam = Search_JobLayer.GetWeldsOfBeam(IdentNumbers[i]);
                WeldsOfListofBeams.Add(IdentNumbers[i], weldsOfBeam);
            }
        }

        /// <summary>
        /// Initializes Dictionary of bolts of the given beams
        /// </summary>
        /// <param name="IdentNumbers"></param>
        public void GetBoltsOfListofBeams(List<int> IdentNumbers)
        {
            // Same rebuild as GetWeldsOfListofBeams, with bolt lists; duplicates throw the same
            // way.
            BoltsOfListofBeams.Clear();

            for (int i = 0; i < IdentNumbers.Count; i++)
            {
                List<int> boltsOfBeam = Search_JobLayer.GetBoltsOfBeam(IdentNumbers[i]);
                BoltsOfListofBeams.Add(IdentNumbers[i], boltsOfBeam);
            }
        }

        /// <summary>
        /// Obtains the identnumbers of beams in a given phase
        /// </summary>
        /// <param name="PhaseNumber"></param>
        public void GetAllBeamsOfPhase(int PhaseNumber)
        {
            ListofBeams.Clear();

            if (PhaseNumber < 1) return;

            List<int> phaseBeams = Search_JobLayer.GetAllBeams(PhaseNumber);

            for (int iCounter = 0; iCounter < phaseBeams.Count; iCounter++)
            {
                // Beams use Profile_FuncionalityLayer for the same index-11 phase check.
                int phasenum = (Int32)Profile_FuncionalityLayer.GetIntegerAttByIndex(phaseBeams[iCounter], 11);

                if (PhaseNumber == phasenum)
                    ListofBeams.Add(phaseBeams[iCounter]);
            }
        }

        /// <summary>
        /// Obtains the selection of syleza elements
        /// </summary>
        /// <param name="pidofq3"></param>
        /// <param name="jobloc"></param>
        /// <param name="callback"></param>
        /// <returns></returns>
        public int GetSelectionOfSylezaElements(int pidofq3, string jobloc, string callback)
        {
            // Return codes: 0 success, 1 process id below 1, 2 old callback file could not be
            // removed, 3 no file appeared within the wait.
            if (pidofq3 < 1)
                return 1;

            Syleza.Steel.Api.Ipc.Sender Objeect = new Syleza.Steel.Api.Ipc.Sender();

            // The .tmpcst folder under the job location is created on first use; otherwise files
            // matching _*.cst in it are deleted.
            string tmploc = jobloc + "\\.tmpcst";
            System.IO.DirectoryInfo tmpDir = new System.IO.DirectoryInfo(tmploc);
            if (!tmpDir.Exists)
            {
                tmpDir.Create();
            }
            else
            {
                System.IO.FileInfo[] tmpfiles = tmpDir.GetFiles("_*.cst");
                foreach (var item in tmpfiles)
                {
                    item.Delete();
                }
            }

            // The old callback file is deleted before the request so the wait below only succeeds
            // on a file written after ExecuteCallback; if it survives, 2 is returned without
            // sending.
            tmploc = jobloc + "\\.tmpcst\\BoApiCallbacks.cst";

            System.IO.FileInfo fi = new System.IO.FileInfo(tmploc);
            bool fexists = fi.Exists;

            if (fexists)
                fi.Delete();

            fexists = fi.Exists;

            if (fexists)
                return 2;

            Objeect.ExecuteCallback(pidofq3, callback);

            int count = 0;
            // Polls every 2000 ms for at most 60 rounds, about 120 seconds, before giving up with
            // 3.
            while (!fexists && count < 60)
            {
                System.Threading.Thread.Sleep(2000);

                fi = new System.IO.FileInfo(tmploc);
                fexists = fi.Exists;

                count++;
            }

            if (fexists)
            {
                // A positive id means the read worked: its integers become ListofCstIds and the
                // entry is freed. Otherwise ListofCstIds keeps its old contents, yet the file is
                // deleted and 0 returned.
                int tmpcstid = CStore.ReadCst(tmploc);

                if (tmpcstid > 0)
                {
                    ListofCstIds = CStore.ExportInt(tmpcstid);
                    tmpcstid = CStore.FreeCst(tmpcstid);
                }

                fi.Delete();

                return 0;
            }

            return 3;
        }

        /// <summary>
        /// Gets the integerlist from cst
        /// </summary>
        /// <param name="index"></param>
        /// <returns></returns>
        public List<int> GetIntegerListFromCst(int index)
        {
            // An out-of-range index, including any index when ListofCstIds is empty, yields a
            // one-element list holding 0 instead of an exception.
            if (index > -1 && index < ListofCstIds.Count)
                return CStore.ExportInt(ListofCstIds[index]);

            return new List<int>() { 0 };
        }

        public List<double> GetDoubleListFromCst(int index)
        {
            // Same bounds rule, reading doubles and falling back to a list holding 0.0.
            if (index > -1 && index < ListofCstIds.Count)
                return CStore.ExportDble(ListofCstIds[index]);

            return new List<double>() { 0 };
        }
    }
}
