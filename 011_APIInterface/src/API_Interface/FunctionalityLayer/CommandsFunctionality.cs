/*
 * Builds a list of text commands in the host's command language and runs them through the job. The
 * commands run either as one batch or as a sequence marked Start, Continue and End. Initialize
 * prepares the job and empties the list, and the plane methods append point and plane definitions.
 * Execute submits the list, records the new ids in MyJob and reads id lists back from numbered
 * temp files. A static initialized flag and MyJob's NextIdnr and ListIdnr are shared between
 * Initialize and Execute. Initialize must therefore run before commands are collected, and Execute
 * must run last.
 */
using API_Interface.Geometry;
using Syleza.Core;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;

namespace API_Interface.FunctionalityLayer
{
    public class CommandsFunctionality
    {
        public JobFunctionality MyJob;
        public List<string> CommandList; // just the instructions, the rest will be added before executtion
        /// <summary>
        /// Filled by Execute from temp files 1 to 5 in declaration order, from IdBeams for file 1
        /// to IdDbgrs for file 5.
        /// </summary>
        public List<int> IdBeams;
        public List<int> IdBolts;
        public List<int> IdWelds;
        public List<int> IdStrus;
        public List<int> IdDbgrs;

        /// <summary>
        /// Single runs everything at once; Initialize turns Start into Continue, and Execute
        /// submits only under Single or End.
        /// </summary>
        public CommandsActionType ActionType;
        public CoordinateType PlaneCoordinateType;
        public Plane3D WorkingPlane;
        public string UndoMessage;

        /// <summary>
        /// Static, so every instance shares it; each constructor resets it to false, which forces
        /// the next Initialize to do the full setup even under Continue.
        /// </summary>
        private static bool initialized;

        // CONSTRUCTORS
        public CommandsFunctionality(JobFunctionality _myJob)
        {
            MyJob = _myJob;
            CommandList = new List<string>();

            IdBeams = new List<int>();
            IdBolts = new List<int>();
            IdWelds = new List<int>();
            IdStrus = new List<int>();
            IdDbgrs = new List<int>();

            ActionType = CommandsActionType.Single;
            WorkingPlane = new Plane3D();
            PlaneCoordinateType = CoordinateType.Global;

            UndoMessage = "";

            initialized = false;
        }



        // FUNCTIONS
        public void SwitchToGlobalPlane()
        {
            CommandList.Add("EBENE:GLO1-GLO2-GLO3;");
        }

        public void SwitchToLocalPlane()
        {
            CommandList.Add("EBENE:LOC1-LOC2-LOC3;");
        }


        public void SwitchToCurrentPlane()
        {
            CommandList.Add("EBENE:CUR1-CUR2-CUR3;");
        }

        public void SwitchToPlane(Point3D p1, Point3D p2, Point3D p3, CoordinateType planeCoordinateType= CoordinateType.Global)
        {
            // The point variables LOC3+1 to LOC3+3 are defined inside a block closed by ENDE, and
            // then the plane is built through them. With Global the global plane is selected
            // first, so the coordinates are read as global; otherwise they are read in whatever
            // plane is active, and Mixed is not filtered here.
            CommandList.Add("PUNKTE:MITZ;VAR;");
            if (planeCoordinateType == CoordinateType.Global)  CommandList.Add("EBENE:GLO1-GLO2-GLO3;");
            // Invariant culture keeps a decimal point, so 1.5 stays 1.5 and not 1,5, which would
            // split the comma-separated fields.
            CommandList.Add("LOC3+1," + p1.X.ToString(CultureInfo.InvariantCulture) + "," + p1.Y.ToString(CultureInfo.InvariantCulture) + ","+ p1.Z.ToString(CultureInfo.InvariantCulture) + ";");
            CommandList.Add("LOC3+2," + p2.X.ToString(CultureInfo.InvariantCulture) + "," + p2.Y.ToString(CultureInfo.InvariantCulture) + "," + p2.Z.ToString(CultureInfo.InvariantCulture) + ";");
            CommandList.Add("LOC3+3," + p3.X.ToString(CultureInfo.InvariantCulture) + "," + p3.Y.ToString(CultureInfo.InvariantCulture) + "," + p3.Z.ToString(CultureInfo.InvariantCulture) + ";");
            CommandList.Add("ENDE;");
            CommandList.Add("EBENE:(LOC3+1)-(LOC3+2)-(LOC3+3);");
        }

        public void SwitchToPlane(Plane3D plane, CoordinateType planeCoordinateType = CoordinateType.Global)
        {
            if (plane != null && !plane.IsEmpty())
            {
                // planeCoordinateType is passed on to the overload; a null or empty plane adds no
                // commands.
                SwitchToPlane(plane.P1(), plane.P2(), plane.P3(), planeCoordinateType);
            }
        }

        /// <summary>
        /// Defines the local points from the global ones inside a points block; with changePlane
        /// false the points are set but the active plane is not switched.
        /// </summary>
        public void SetLocalPlaneToGlobal(bool changePlane = true)
        {
            CommandList.Add("PUNKTE:MITZ;VAR;");
            CommandList.Add("EBENE:GLO1-GLO2-GLO3;");  // the local plane will be set based on the current plane
            CommandList.Add("LOC1,KOPIERE:'GLO'<>;");
            CommandList.Add("ENDE;");
            if (changePlane) CommandList.Add("EBENE:LOC1-LOC2-LOC3;");
        }

        public void SetLocalPlane(Plane3D plane, CoordinateType planeCoordinateType= CoordinateType.Global, bool changePlane= true)
        {
            // Nothing is added for a null or empty plane or for Mixed coordinates; the plane's P0,
            // P1 and P2 become LOC1, LOC2 and LOC3.
            if (plane != null && !plane.IsEmpty() && planeCoordinateType != CoordinateType.Mixed)
            {
                CommandList.Add("PUNKTE:MITZ;VAR;");
                if (planeCoordinateType == CoordinateType.Global) CommandList.Add("EBENE:GLO1-GLO2-GLO3;");  // the local plane will be set based on the current plane
                CommandList.Add("LOC1," + plane.P0().X.ToString(CultureInfo.InvariantCulture) + "," + plane.P0().Y.ToString(CultureInfo.InvariantCulture) + "," + plane.P0().Z.ToString(CultureInfo.InvariantCulture) + ";");
                CommandList.Add("LOC2," + plane.P1().X.ToString(CultureInfo.InvariantCulture) + "," + plane.P1().Y.ToString(CultureInfo.InvariantCulture) + "," + plane.P1().Z.ToString(CultureInfo.InvariantCulture) + ";");
                CommandList.Add("LOC3," + plane.P2().X.ToString(CultureInfo.InvariantCulture) + "," + plane.P2().Y.ToString(CultureInfo.InvariantCulture) + "," + plane.P2().Z.ToString(CultureInfo.InvariantCulture) + ";");
                CommandList.Add("ENDE;");
                if (changePlane) CommandList.Add("EBENE:LOC1-LOC2-LOC3;");
            }
        }

        public void SetCurrentPlane(Plane3D plane, CoordinateType planeCoordinateType = CoordinateType.Global, bool changePlane=true)
        {
            // Same rules as SetLocalPlane, but writes CUR1 to CUR3 and switches to those.
            if (plane != null && !plane.IsEmpty() && planeCoordinateType != CoordinateType.Mixed)
            {
                CommandList.Add("PUNKTE:MITZ;VAR;");
                if (planeCoordinateType == CoordinateType.Global) CommandList.Add("EBENE:GLO1-GLO2-GLO3;");  // the local plane will be set based on the current plane
                CommandList.Add("CUR1," + plane.P0().X.ToString(CultureInfo.InvariantCulture) + "," + plane.P0().Y.ToString(CultureInfo.InvariantCulture) + "," + plane.P0().Z.ToString(CultureInfo.InvariantCulture) + ";");
                CommandList.Add("CUR2," + plane.P1().X.ToString(CultureInfo.InvariantCulture) + "," + plane.P1().Y.ToString(CultureInfo.InvariantCulture) + "," + plane.P1().Z.ToString(CultureInfo.InvariantCulture) + ";");
                CommandList.Add("CUR3," + plane.P2().X.ToString(CultureInfo.InvariantCulture) + "," + plane.P2().Y.ToString(CultureInfo.InvariantCulture) + "," + plane.P2().Z.ToString(CultureInfo.InvariantCulture) + ";");
                CommandList.Add("ENDE;");
                if (changePlane) CommandList.Add("EBENE:CUR1-CUR2-CUR3;");
            }
        }

        public void  Initialize(Plane3D localPlane = null, CoordinateType planeCoordinateType = CoordinateType.Global, int debugMode=0, string undoMessage = "")
        {
            // this function is typically used as part of a lager command and, therefore, there is no need cto run again before the execution
            // it allows to set a plane before the initialization
            if (undoMessage.Length > 0) UndoMessage = undoMessage;
            // Full setup runs for a Single batch, at the Start of a sequence, or whenever the
            // static flag is false. Later calls in a Continue sequence only add the trace line, so
            // commands already collected are kept.
            if (ActionType == CommandsActionType.Single || ActionType == CommandsActionType.Start || !initialized)
            {
                //getting the Nextidnr
                MyJob.ExecuteCallback("BoHoClbFreeCst<20240419:20240419:0>");
                initialized = true;
                MyJob.NextIdnr = 0;
                MyJob.ListIdnr.Clear();
                // The command list and the job's id list are emptied here, so anything added
                // before this branch is discarded.
                CommandList.Clear();
                // These commands are run at once by ExecuteFFEIN, apart from CommandList; the
                // first entry of ListofCstIds afterwards becomes MyJob.NextIdnr, and if that list
                // is empty NextIdnr stays 0.
                var list = new List<string>() { "%zNextIdnr=%fSDBEL(1)+100001;", "#WENN,NextIdnr<100000;#DANN,%mBEF_LADNEU;%zNextIdnr=%fSDBEL(1)+100001;##;", "%mCSTSETKEY(MFNR,'CstM','cOut','default ',,,1:(16, 80),1:(TEXT(-NextIdnr)));" };
                MyJob.ExecuteFFEIN(list, 112, false, false);
                if (MyJob.ListofCstIds.Count() > 0) MyJob.NextIdnr = MyJob.ListofCstIds[0];



                // Initializing the variables
                CommandList.Add("TRACE:" + debugMode.ToString() + ";LISTNUM:" + debugMode.ToString() + ";");
                // With the default null plane, SetLocalPlane adds nothing.
                SetLocalPlane(localPlane, planeCoordinateType);
                
                // Any non-empty message is stored above, but a transaction opens only for two or
                // more characters; single quotes are stripped because the message is written
                // inside quotes.
                if (UndoMessage.Length > 1)
                {
                    CommandList.Add("%aTransactions:%aOpen:");
                    CommandList.Add("'" + UndoMessage.Replace("'", "") + "';"); // Transactions are operations produced for purpose of block the commands
                    CommandList.Add("ENDE;");
                }
                // Starts the per-type id variables at zero for the commands that follow.
                CommandList.Add("IdBeam0=0,IdBolt0=0,IdWeld0=0,IdStru0=0,IdDbgr0=0;");

                // to avoid taking to long to erase afile, youj can try to delete earlier
                if (!System.IO.Directory.Exists(".\\temp")) System.IO.Directory.CreateDirectory(".\\temp");
                else
                {
                    // Result files 1 to 5 left from an earlier run are removed, so Execute cannot
                    // read them as this run's results.
                    for (int j = 1; j < 6; j++)
                    {
                        String filePath = ".\\temp\\20251016_" + j.ToString() + ".cst";
                        System.IO.FileInfo newFile1 = new System.IO.FileInfo(filePath);
                        if (newFile1.Exists) { newFile1.Delete(); }
                    }
                }
            }
            else
            {
                CommandList.Add("TRACE:" + debugMode.ToString() + ";LISTNUM:" + debugMode.ToString() + ";");
            }
            // After the first Initialize of a sequence the type becomes Continue, so later
            // Initialize calls skip the setup.
            if (ActionType == CommandsActionType.Start) ActionType = CommandsActionType.Continue;
        }


        public void Execute(int type=2, bool initGloPlane = true, bool initGloVar = true)
        {
            // Every call ends its commands on the local plane, including Continue calls, whose
            // commands wait for the End call.
            CommandList.Add("EBENE:LOC1-LOC2-LOC3;");
            // first we reload the cst that should exist already, and add the IDnr in the job list
            if (ActionType == CommandsActionType.Single || ActionType == CommandsActionType.End)
            {
                // Closes the transaction opened in Initialize, using the same length test.
                if (UndoMessage.Length > 1) CommandList.Add("%aTransactions:%aClose;ENDE;");
                MyJob.ExecuteFFEIN(CommandList, type, initGloPlane, initGloVar);
                int lastIdnr = 0;
                // The first entry of ListofCstIds after the run is taken as the last id created,
                // or 0 if the list is empty.
                if (MyJob.ListofCstIds.Count() > 0)  lastIdnr = MyJob.ListofCstIds[0];
                if (ActionType == CommandsActionType.Single) MyJob.ListIdnr.Add(lastIdnr);
                else
                {
                    // For a sequence, every id from NextIdnr to lastIdnr inclusive is recorded,
                    // e.g. 100001 to 100004 gives four ids; if lastIdnr is below NextIdnr, nothing
                    // is added.
                    for (int j = MyJob.NextIdnr; j <= lastIdnr; j++)
                    {
                        MyJob.ListIdnr.Add(j);
                    }
                }
                //  now we are reading back the CstIds from the temp directory
                int idnr = 0;
                // A missing file, or one that reads back as id 0 or less, leaves its list as it
                // was.
                for (int j = 1; j < 6; j++)
                {
                    String filePath = ".\\temp\\20251016_" + j.ToString() + ".cst";
                    System.IO.FileInfo newFile1 = new System.IO.FileInfo(filePath);
                    if (newFile1.Exists)
                    {
                        idnr = CStore.ReadCst(".\\temp\\20251016_" + j.ToString() + ".cst");
                        if (idnr > 0)
                        {
                            if (j == 1) IdBeams = CStore.ExportInt(idnr);
                            else if (j == 2) IdBolts = CStore.ExportInt(idnr);
                            else if (j == 3) IdWelds = CStore.ExportInt(idnr);
                            else if (j == 4) IdStrus = CStore.ExportInt(idnr);
                            else if (j == 5) IdDbgrs = CStore.ExportInt(idnr);
                            // The store is released after export, and the file is deleted below
                            // even if reading it gave no id.
                            CStore.FreeCst(idnr);
                            idnr = 0;
                        }
                        newFile1.Delete(); // we could delete it as we won't need it anymore
                    }
                }

            }
            else ActionType = CommandsActionType.Continue; // if it was not the firs or the last in the list, the next one wont be, not even if it is the last


        }

    }
}
