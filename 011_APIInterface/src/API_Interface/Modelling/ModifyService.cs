/*
 * Builds command-script text in MyJob.Commands.CommandList and runs it with Execute to cut, copy,
 * delete or adapt model elements chosen by identifier lists. Each public method follows the same
 * order: it returns false on an empty list, calls Initialize before appending any line, mostly
 * returns false when MyJob.NextIdnr is below 100000, sets the current plane, appends lines, then
 * calls Execute(2, true, true) and returns true. WorkingPlane, PlaneCoordinateType and DebugMode
 * are set once in the constructor and read by every call. All methods share one
 * identifier-remapping script, in which small or negative numbers become positions in an
 * identifier list and other values pass through unchanged.
 */
using API_Interface.FunctionalityLayer;
using API_Interface.Geometry;

#region Using Directives

using System;
using System.Collections.Generic;
using System.Globalization;


#endregion

namespace API_Interface.Modelling
{
    public class ModifyService
    {
        /// <summary>
        /// Supplies both the command buffer and NextIdnr; every method dereferences it after the
        /// empty-list check, so it must be set before any operation is called.
        /// </summary>
        public JobFunctionality MyJob;
        /// <summary>
        /// Passed to Initialize in every method; in SimpleDelete a value above zero also adds an
        /// extra pattern row and a dump of a temporary set.
        /// </summary>
        public int DebugMode { get; set; }

        public Plane3D WorkingPlane { get; set; }
        /// <summary>
        /// Passed to SetCurrentPlane together with WorkingPlane; when it is Global, SimpleCopy also
        /// emits a global plane definition before the target points.
        /// </summary>
        public CoordinateType PlaneCoordinateType { get; set; }

        public ModifyService(JobFunctionality _myJob, Plane3D _plane = null, CoordinateType planeCoordinateType = CoordinateType.Global, int _dbg = 0)
        {
            this.MyJob = _myJob;
            this.DebugMode = _dbg;
            // A null plane falls back to a fixed plane built from literal coordinates, so
            // WorkingPlane is not null after construction unless it is reassigned later.
            if (_plane != null)
                this.WorkingPlane = _plane;
            else
                this.WorkingPlane = new Plane3D(0, 0, 0, 1000, 0, 0, 0, 1000, 0);
            this.PlaneCoordinateType = planeCoordinateType;
        }

        /// <summary>
        /// Returns false without executing anything when Ident is empty or NextIdnr is below
        /// 100000; otherwise it runs the script and returns true, whatever the script itself does.
        /// </summary>
        public bool Cut(List<int> Ident, CutWasteSide wasteSide, List<Point3D> pnt = null, double clearance = 0, string undoMessage="")
        {
            if (Ident.Count == 0) return false;

            // Initialize receives CoordinateType.Empty here, and the real coordinate type is
            // applied by the SetCurrentPlane call that follows.
            MyJob.Commands.Initialize(WorkingPlane, CoordinateType.Empty, DebugMode, undoMessage);
            // This check comes after Initialize, so on this early return the buffer has already
            // been initialized but nothing is executed.
            if (MyJob.NextIdnr < 100000) return false;

            MyJob.Commands.SetCurrentPlane( WorkingPlane, PlaneCoordinateType, true);

            // Any waste side other than RightOrBack gets the "LINKS" tag, and that tag is also
            // what flips the sign of clearance below.
            string wasteSideTag = "LINKS";
            if (wasteSide == CutWasteSide.RightOrBack)
                wasteSideTag = "RECHTS";

            MyJob.Commands.CommandList.Add("PUNKTE:MITZ;VAR;");

            // cut point array
            string cutPnts = "WERTEFELD:CutP,<1,3>;";

            // explicit cut points given
            if (pnt != null && pnt.Count > 1 && !pnt[0].Equals(pnt[1]) && !pnt[0].Equals(new Point3D()) && !pnt[1].Equals(new Point3D()))
            {
                // This branch is taken only when pnt is non-null with at least two entries, the
                // first two differ from each other, and neither equals a default Point3D; null is
                // checked first, so the Count access is safe.
                MyJob.Commands.CommandList.Add("1," + pnt[0].X.ToString(CultureInfo.InvariantCulture) + "," + pnt[0].Y.ToString(CultureInfo.InvariantCulture) + "," + pnt[0].Z.ToString(CultureInfo.InvariantCulture) + ";");
                MyJob.Commands.CommandList.Add("2," + pnt[1].X.ToString(CultureInfo.InvariantCulture) + "," + pnt[1].Y.ToString(CultureInfo.InvariantCulture) + "," + pnt[1].Z.ToString(CultureInfo.InvariantCulture) + ";");
                cutPnts = "WERTEFELD:CutP,<1,2>;";

                // we have a 3rd cut point
                if (pnt.Count > 2 &&!pnt[2].Equals(pnt[0]) && !pnt[2].Equals(pnt[1]) && !pnt[2].Equals(new Point3D()))
                {
                    // A third point is used only if it differs from both earlier points and from a
                    // default Point3D.
                    MyJob.Commands.CommandList.Add("3," + pnt[2].X.ToString(CultureInfo.InvariantCulture) + "," + pnt[2].Y.ToString(CultureInfo.InvariantCulture) + "," + pnt[2].Z.ToString(CultureInfo.InvariantCulture) + ";");
                    if (clearance != 0)
                    {
                        // The sign depends on the waste side: with clearance 5 and the default
                        // waste side, -5 is written; with RightOrBack, 5 is kept.
                        if(wasteSideTag.Equals("LINKS"))
                            clearance *= -1;
                        MyJob.Commands.CommandList.Add("EBENE:1-2-3;");
                        // Point 1 is redefined on the plane through points 1, 2 and 3, offset by
                        // the signed clearance in the third coordinate.
                        MyJob.Commands.CommandList.Add("1,ADDIERE:<1,3>,0,0,"+clearance.ToString(CultureInfo.InvariantCulture)+";");
                    }
                    // The point range is widened back to three entries because a third point now
                    // exists.
                    cutPnts = "WERTEFELD:CutP,<1,3>;";
                }
                else if (clearance != 0)
                {
                    if (wasteSideTag.Equals("LINKS"))
                        clearance *= -1;
                    // With only two points, point 1 is redefined from the 1-2 pair and the signed
                    // clearance; when clearance is zero, the points stay as given.
                    MyJob.Commands.CommandList.Add("1,PA:1-2," + clearance.ToString(CultureInfo.InvariantCulture) + ";");
                }
            }
            else
            {
                if (wasteSideTag.Equals("LINKS"))
                    clearance *= -1;
                // Without usable explicit points, point 1 is derived from the current plane points
                // with the signed clearance as the third offset; this line is written even when
                // clearance is zero.
                MyJob.Commands.CommandList.Add("1,ADDIERE:'CUR'<1,3>,0,0," + clearance.ToString(CultureInfo.InvariantCulture) + ";");
            }

            MyJob.Commands.CommandList.Add(cutPnts);
            MyJob.Commands.CommandList.Add("ENDE;");
            // The identifier array is written across several lines, one value per line after the
            // first, and closed by the lone ";" below.
            MyJob.Commands.CommandList.Add("WERTEFELD:Ids," + Ident[0].ToString(CultureInfo.InvariantCulture));

            for (int i = 1; i < Ident.Count; i++)
            {
                MyJob.Commands.CommandList.Add("," + Ident[i].ToString(CultureInfo.InvariantCulture));
            }

            MyJob.Commands.CommandList.Add(";");
            // Remapping trace with IdBeam0=4: -1 gives n=4 and becomes IdBeam[4]; 2 becomes
            // IdBeam[2]; 0 and 7 leave n above 4 and stay unchanged; 100500 skips the positive
            // branch and stays unchanged. With no IdBeam entries, nothing is remapped.
            MyJob.Commands.CommandList.Add("#WENN,IdBeam0>0;#DANN,#SCHLEIFE,I=1,Ids0;");
            MyJob.Commands.CommandList.Add("n=IdBeam0+1;#WENN,Ids[I]<0;#DANN,n=IdBeam0+1+Ids[I];##;");
            MyJob.Commands.CommandList.Add("#ODER,#WENN,Ids[I]>0 & Ids[I]<100000,n=Ids[I];##;");
            MyJob.Commands.CommandList.Add("#WENN,n<=IdBeam0,Ids[I]=IdBeam[n];");
            MyJob.Commands.CommandList.Add("##;##;");
            MyJob.Commands.CommandList.Add("BEF_LADLI(,1:('Ids'<>));");
            // The script picks a three-point or two-point cut for each identifier, depending on
            // how many entries CutP holds.
            MyJob.Commands.CommandList.Add("#SCHLEIFE,I=1,Ids0;#WENN,CutP0>2;#DANN,");
            MyJob.Commands.CommandList.Add("SCHNEIDEN:" + wasteSideTag + ",CutP1-CutP2-CutP3,Ids[I];ENDE;##;");
            MyJob.Commands.CommandList.Add("#ODER,SCHNEIDEN:" + wasteSideTag + ",CutP1-CutP2,Ids[I];ENDE;##;##;");

            // The same Execute arguments are used by every operation in this class.
            MyJob.Commands.Execute(2, true, true);
            return true;
        }

        /// <summary>
        /// Returns false on an empty Ident or when NextIdnr is below 100000. The elements are
        /// placed from the current plane onto the three points of targetPlane.
        /// </summary>
        public bool SimpleCopy(List<int> Ident, Plane3D targetPlane, bool withConnections = true, string undoMessage = "")
        {
            if (Ident.Count == 0) return false;

            // Unlike Cut, Initialize gets a new default Plane3D, and WorkingPlane is applied only
            // through SetCurrentPlane.
            MyJob.Commands.Initialize(new Plane3D(), CoordinateType.Empty, DebugMode, undoMessage);
            if (MyJob.NextIdnr < 100000) return false;

            MyJob.Commands.SetCurrentPlane(WorkingPlane, PlaneCoordinateType, true);

            Point3D p0 = targetPlane.P0();
            Point3D p1 = targetPlane.P1();
            Point3D p2 = targetPlane.P2();
            MyJob.Commands.CommandList.Add("PUNKTE:MITZ;VAR;");
            // For global coordinates, this plane is emitted right before the target points, so
            // they are defined after it.
            if (PlaneCoordinateType == CoordinateType.Global)
                MyJob.Commands.CommandList.Add("EBENE:GLO1-GLO2-GLO3;");
            // Target points go into slots 1004 to 1006, which the copy call below pairs with CUR1
            // to CUR3.
            MyJob.Commands.CommandList.Add("1004," + p0.X.ToString(CultureInfo.InvariantCulture) + "," + p0.Y.ToString(CultureInfo.InvariantCulture) + "," + p0.Z.ToString(CultureInfo.InvariantCulture) + ";");
            MyJob.Commands.CommandList.Add("1005," + p1.X.ToString(CultureInfo.InvariantCulture) + "," + p1.Y.ToString(CultureInfo.InvariantCulture) + "," + p1.Z.ToString(CultureInfo.InvariantCulture) + ";");
            MyJob.Commands.CommandList.Add("1006," + p2.X.ToString(CultureInfo.InvariantCulture) + "," + p2.Y.ToString(CultureInfo.InvariantCulture) + "," + p2.Z.ToString(CultureInfo.InvariantCulture) + ";");
            MyJob.Commands.CommandList.Add("ENDE;");

            // A single -10002 is a special selector that loads list -2 and sets Cid to -2; because
            // -2 is not above zero, the free step at the end leaves it alone.
            if (Ident.Count == 1 && Ident[0] == -10002)
            {
                MyJob.Commands.CommandList.Add("BEF_LADLI(-2);");
                MyJob.Commands.CommandList.Add("Cid=-2;");
            }
            else if( Ident.Count == 1 && Ident[0] == 0)
            {
                // A single 0 selects every IdBeam entry, and only when that list is non-empty.
                MyJob.Commands.CommandList.Add("#WENN,IdBeam0>0;#DANN,BEF_LADLI(,1:('IdBeam'<>));");
                MyJob.Commands.CommandList.Add("Cst:ImportInt:'Cid','IdBeam'<>;ENDE;##;");
            }
            else
            {
                // Any other list goes through the shared remapping script before being imported
                // into Cid.
                MyJob.Commands.CommandList.Add("WERTEFELD:Ids," + Ident[0].ToString(CultureInfo.InvariantCulture));
                for (int i = 1; i < Ident.Count; i++)
                {
                    MyJob.Commands.CommandList.Add("," + Ident[i].ToString(CultureInfo.InvariantCulture));
                }
                MyJob.Commands.CommandList.Add(";");
                MyJob.Commands.CommandList.Add("#WENN,IdBeam0>0;#DANN,#SCHLEIFE,I=1,Ids0;");
                MyJob.Commands.CommandList.Add("n=IdBeam0+1;#WENN,Ids[I]<0;#DANN,n=IdBeam0+1+Ids[I];##;");
                MyJob.Commands.CommandList.Add("#ODER,#WENN,Ids[I]>0 & Ids[I]<100000,n=Ids[I];##;");
                MyJob.Commands.CommandList.Add("#WENN,n<=IdBeam0,Ids[I]=IdBeam[n];");
                MyJob.Commands.CommandList.Add("##;##;");
                MyJob.Commands.CommandList.Add("BEF_LADLI(,1:('Ids'<>));");
                MyJob.Commands.CommandList.Add("Cst:ImportInt:'Cid','Ids'<>;ENDE;");
            }

            // withConnections only switches the last copy argument between 1 and -1.
            if (withConnections)
                MyJob.Commands.CommandList.Add("IdNeu=0,Nel=0,mitVerb=1;");
            else
                MyJob.Commands.CommandList.Add("IdNeu=0,Nel=0,mitVerb=-1;");

            MyJob.Commands.CommandList.Add("MOCOMI(2,Cid,IdNeu,Nel,CUR1,CUR2,CUR3,1004,1005,1006,,,mitVerb);");
            // Cid and IdNeu are freed only when positive, which skips the -2 selector and the zero
            // placeholders.
            MyJob.Commands.CommandList.Add("Cst:#WENN,Cid>0,FreeCst:Cid;#WENN,IdNeu>0,FreeCst:IdNeu;ENDE;");

            MyJob.Commands.Execute(2, true, true);
            return true;
        }

        /// <summary>
        /// Deletes without checking NextIdnr, unlike the other operations; it returns false only
        /// for an empty Ident.
        /// </summary>
        public bool SimpleDelete(List<int> Ident, ModelElementType type, string undoMessage="")
        {
            if (Ident.Count == 0) return false;

            MyJob.Commands.Initialize(new Plane3D(), CoordinateType.Empty, DebugMode, undoMessage);

            // The enum's integer value drives the #AUSWAHL switches below, where cases 1 to 5 map
            // to the IdBeam, IdBolt, IdWeld, IdStru and IdDbgr lists.
            MyJob.Commands.CommandList.Add("ElemTyp="+ ((int)type).ToString()+";");

            // A single -10002 sets Cid to -2 directly, with no list lookup.
            if (Ident.Count == 1 && Ident[0] == -10002)
            {
                MyJob.Commands.CommandList.Add("Cid=-2;");
            }
            else if (Ident.Count == 1 && Ident[0] == 0)
            {
                // Cid starts at 0, so when the selected list is empty it stays 0 and the command
                // block below is skipped.
                MyJob.Commands.CommandList.Add("Cid=0;");
                MyJob.Commands.CommandList.Add("#AUSWAHL,ElemTyp;");
                MyJob.Commands.CommandList.Add("  #FALL,1;");
                MyJob.Commands.CommandList.Add("    #WENN,IdBeam0>0,Cst:ImportInt:'Cid','IdBeam'<>;ENDE;##;");
                MyJob.Commands.CommandList.Add("  ##;");
                MyJob.Commands.CommandList.Add("  #FALL,2;");
                MyJob.Commands.CommandList.Add("    #WENN,IdBolt0>0,Cst:ImportInt:'Cid','IdBolt'<>;ENDE;##;");
                MyJob.Commands.CommandList.Add("  ##;");
                MyJob.Commands.CommandList.Add("  #FALL,3;");
                MyJob.Commands.CommandList.Add("    #WENN,IdWeld0>0,Cst:ImportInt:'Cid','IdWeld'<>;ENDE;##;");
                MyJob.Commands.CommandList.Add("  ##;");
                MyJob.Commands.CommandList.Add("  #FALL,4;");
                MyJob.Commands.CommandList.Add("    #WENN,IdStru0>0,Cst:ImportInt:'Cid','IdStru'<>;ENDE;##;");
                MyJob.Commands.CommandList.Add("  ##;");
                MyJob.Commands.CommandList.Add("  #FALL,5;");
                MyJob.Commands.CommandList.Add("    #WENN,IdDbgr0>0,Cst:ImportInt:'Cid','IdDbgr'<>;ENDE;##;");
                MyJob.Commands.CommandList.Add("  ##;");
                // Any type value outside 1 to 5 combines all five lists, and only when their total
                // count is above zero.
                MyJob.Commands.CommandList.Add("  #FALL,;");
                MyJob.Commands.CommandList.Add("    Nelem=IdBeam0+IdBolt0+IdWeld0+IdStru0+IdDbgr0;");
                MyJob.Commands.CommandList.Add("    #WENN,Nelem>0,");
                MyJob.Commands.CommandList.Add("      Cst:ImportInt:'Cid',");
                MyJob.Commands.CommandList.Add("        'IdBeam'<>,'IdBolt'<>,'IdWeld'<>,'IdStru'<>,'IdDbgr'<>;");
                MyJob.Commands.CommandList.Add("      ENDE;");
                MyJob.Commands.CommandList.Add("    ##;");
                MyJob.Commands.CommandList.Add("  ##;");
                MyJob.Commands.CommandList.Add("##;");
            }
            else if (Ident.Count > 0)
            {
                // The same remapping as in Cut is repeated per type, each time against the list
                // that matches ElemTyp.
                MyJob.Commands.CommandList.Add("WERTEFELD:Ids," + Ident[0].ToString(CultureInfo.InvariantCulture));
                for (int i = 1; i < Ident.Count; i++)
                {
                    MyJob.Commands.CommandList.Add("," + Ident[i].ToString(CultureInfo.InvariantCulture));
                }
                MyJob.Commands.CommandList.Add(";");

                MyJob.Commands.CommandList.Add("#AUSWAHL,ElemTyp;");

                MyJob.Commands.CommandList.Add("  #FALL,1;");
                MyJob.Commands.CommandList.Add("    #WENN,IdBeam0>0;#DANN,#SCHLEIFE,I=1,Ids0;");
                MyJob.Commands.CommandList.Add("    n=IdBeam0+1;#WENN,Ids[I]<0;#DANN,n=IdBeam0+1+Ids[I];##;");
                MyJob.Commands.CommandList.Add("    #ODER,#WENN,Ids[I]>0 & Ids[I]<100000,n=Ids[I];##;");
                MyJob.Commands.CommandList.Add("    #WENN,n<=IdBeam0,Ids[I]=IdBeam[n];");
                MyJob.Commands.CommandList.Add("    ##;##;");
                MyJob.Commands.CommandList.Add("  ##;");
                MyJob.Commands.CommandList.Add("  #FALL,2;");
                MyJob.Commands.CommandList.Add("    #WENN,IdBolt0>0;#DANN,#SCHLEIFE,I=1,Ids0;");
                MyJob.Commands.CommandList.Add("    n=IdBolt0+1;#WENN,Ids[I]<0;#DANN,n=IdBolt0+1+Ids[I];##;");
                MyJob.Commands.CommandList.Add("    #ODER,#WENN,Ids[I]>0 & Ids[I]<100000,n=Ids[I];##;");
                MyJob.Commands.CommandList.Add("    #WENN,n<=IdBolt0,Ids[I]=IdBolt[n];");
                MyJob.Commands.CommandList.Add("    ##;##;");
                MyJob.Commands.CommandList.Add("  ##;");
                MyJob.Commands.CommandList.Add("  #FALL,3;");
                MyJob.Commands.CommandList.Add("    #WENN,IdWeld0>0;#DANN,#SCHLEIFE,I=1,Ids0;");
                MyJob.Commands.CommandList.Add("    n=IdWeld0+1;#WENN,Ids[I]<0;#DANN,n=IdWeld0+1+Ids[I];##;");
                MyJob.Commands.CommandList.Add("    #ODER,#WENN,Ids[I]>0 & Ids[I]<100000,n=Ids[I];##;");
                MyJob.Commands.CommandList.Add("    #WENN,n<=IdWeld0,Ids[I]=IdWeld[n];");
                MyJob.Commands.CommandList.Add("    ##;##;");
                MyJob.Commands.CommandList.Add("  ##;");
                MyJob.Commands.CommandList.Add("  #FALL,4;");
                MyJob.Commands.CommandList.Add("    #WENN,IdStru0>0;#DANN,#SCHLEIFE,I=1,Ids0;");
                MyJob.Commands.CommandList.Add("    n=IdStru0+1;#WENN,Ids[I]<0;#DANN,n=IdStru0+1+Ids[I];##;");
                MyJob.Commands.CommandList.Add("    #ODER,#WENN,Ids[I]>0 & Ids[I]<100000,n=Ids[I];##;");
                MyJob.Commands.CommandList.Add("    #WENN,n<=IdStru0,Ids[I]=IdStru[n];");
                MyJob.Commands.CommandList.Add("    ##;##;");
                MyJob.Commands.CommandList.Add("  ##;");
                MyJob.Commands.CommandList.Add("  #FALL,5;");
                MyJob.Commands.CommandList.Add("    #WENN,IdDbgr0>0;#DANN,#SCHLEIFE,I=1,Ids0;");
                MyJob.Commands.CommandList.Add("    n=IdDbgr0+1;#WENN,Ids[I]<0;#DANN,n=IdDbgr0+1+Ids[I];##;");
                MyJob.Commands.CommandList.Add("    #ODER,#WENN,Ids[I]>0 & Ids[I]<100000,n=Ids[I];##;");
                MyJob.Commands.CommandList.Add("    #WENN,n<=IdDbgr0,Ids[I]=IdDbgr[n];");
                MyJob.Commands.CommandList.Add("    ##;##;");
                MyJob.Commands.CommandList.Add("  ##;");
                MyJob.Commands.CommandList.Add("##;");

                // Cid is filled only when the array has entries, so it stays unset for an empty
                // result.
                MyJob.Commands.CommandList.Add("#WENN,Ids0>0,Cst:ImportInt:'Cid','Ids'<>;ENDE;");
            }

            // The command block runs only when Cid is not 0; the rows that follow are chosen by
            // type, and the block ends with the fixed final row.
            MyJob.Commands.CommandList.Add("#WENN,Cid=/0,");
            MyJob.Commands.CommandList.Add("  %aBEFEHLSSATZ:");
            MyJob.Commands.CommandList.Add("    klau=%fINFSYS(100033);");
            MyJob.Commands.CommandList.Add("    %aExeIntPat:0,0,25,750,1,");
            
            // Beam, Dbgr and All each get their own row, and every other type shares the last one.
            if(type == ModelElementType.Beam)
                MyJob.Commands.CommandList.Add("                    6,3,1,1,");
            else if (type == ModelElementType.Dbgr)
                MyJob.Commands.CommandList.Add("                    6,3,3,3,");
            else if (type == ModelElementType.All)
                MyJob.Commands.CommandList.Add("                    6,3,1,3,");
            else
                MyJob.Commands.CommandList.Add("                    6,3,2,2,");

            MyJob.Commands.CommandList.Add("                  1,16,300000750,Cid,");

            // Beam and All add one more row to the pattern.
            if(type == ModelElementType.Beam || type == ModelElementType.All)
                MyJob.Commands.CommandList.Add("              1,15,200,-1,");

            // Bolt, Weld and Stru get an extra block whose klau row differs by type, with Stru
            // taking the else case.
            if(type == ModelElementType.Bolt || type == ModelElementType.Weld || type == ModelElementType.Stru)
            {
                MyJob.Commands.CommandList.Add("                  0,25,750,3,");
                MyJob.Commands.CommandList.Add("                    20,  31, 0,0,");
                MyJob.Commands.CommandList.Add("                    21,   5,10,0,");
                if(type == ModelElementType.Bolt)
                    MyJob.Commands.CommandList.Add("                 6,klau, 0,0,");
                else if (type == ModelElementType.Weld)
                    MyJob.Commands.CommandList.Add("                 6,klau, 1,1,");
                else
                    MyJob.Commands.CommandList.Add("                 6,klau, 2,2,");
                MyJob.Commands.CommandList.Add("              1,16,300000750, -1,");
            }

            // Debug mode inserts one extra row before the final row.
            if(DebugMode > 0)
                MyJob.Commands.CommandList.Add("              0,19,-1,0,");

            MyJob.Commands.CommandList.Add("                  1,8,-1,-40962;");
            MyJob.Commands.CommandList.Add("  %sENDE;");

            // In debug mode, the temporary set is dumped and then freed, but only when it is
            // positive.
            if (DebugMode>0)
            {
                MyJob.Commands.CommandList.Add("CidTmp=%fINFEX(27);");
                MyJob.Commands.CommandList.Add("Cst:#WENN,CidTmp>0,#DANN,DumpCst:CidTmp,2,'%d';FreeCst:CidTmp;##;ENDE;");
            }
            // Cid is freed only when positive, so the -2 selector is not freed.
            MyJob.Commands.CommandList.Add("Cst:#WENN,Cid>0,FreeCst:Cid;ENDE;");
            MyJob.Commands.CommandList.Add("%aELIMINIERE:%aBEREINIGE;%sENDE;");

            MyJob.Commands.Execute(2, true, true);
            return true;
        }

        /// <summary>
        /// Applies the shared remapping to beam identifiers, then adapts them against the current
        /// plane range CUR1 to CUR3 with the given clearance, whose sign is never changed.
        /// </summary>
        public bool Adapt2Plane(List<int> Ident, double clearance = 0, string undoMessage="")
        {
            if (Ident.Count == 0) return false;

            // As in Cut, Initialize gets CoordinateType.Empty, and the configured type is applied
            // through SetCurrentPlane.
            MyJob.Commands.Initialize(WorkingPlane, CoordinateType.Empty, DebugMode, undoMessage);
            if (MyJob.NextIdnr < 100000) return false;

            MyJob.Commands.SetCurrentPlane( WorkingPlane, PlaneCoordinateType, true);

            MyJob.Commands.CommandList.Add("WERTEFELD:Ids," + Ident[0].ToString(CultureInfo.InvariantCulture));

            for (int i = 1; i < Ident.Count; i++)
            {
                MyJob.Commands.CommandList.Add("," + Ident[i].ToString(CultureInfo.InvariantCulture));
            }

            MyJob.Commands.CommandList.Add(";");
            MyJob.Commands.CommandList.Add("#WENN,IdBeam0>0;#DANN,#SCHLEIFE,I=1,Ids0;");
            MyJob.Commands.CommandList.Add("n=IdBeam0+1;#WENN,Ids[I]<0;#DANN,n=IdBeam0+1+Ids[I];##;");
            MyJob.Commands.CommandList.Add("#ODER,#WENN,Ids[I]>0 & Ids[I]<100000,n=Ids[I];##;");
            MyJob.Commands.CommandList.Add("#WENN,n<=IdBeam0,Ids[I]=IdBeam[n];");
            MyJob.Commands.CommandList.Add("##;##;");
            MyJob.Commands.CommandList.Add("BEF_LADLI(,1:('Ids'<>));");
            MyJob.Commands.CommandList.Add("DET_ANPA(MFNR,1:('Ids'<>),0,1:(<CUR1,CUR3>),");
            MyJob.Commands.CommandList.Add(clearance.ToString(CultureInfo.InvariantCulture) + ");");
            
            MyJob.Commands.Execute(2, true, true);
            return true;
        }

        /// <summary>
        /// Passes PlaneCoordinateType straight to Initialize and never calls SetCurrentPlane;
        /// adaptType is sent as its integer value.
        /// </summary>
        public bool Adapt2Beam(List<int> Ident, AdaptType adaptType=AdaptType.Surface, double clearance=0, string undoMessage="")
        {
            if (Ident.Count == 0) return false;

            MyJob.Commands.Initialize(WorkingPlane, PlaneCoordinateType, DebugMode, undoMessage);
            if (MyJob.NextIdnr < 100000) return false;

            MyJob.Commands.CommandList.Add("WERTEFELD:Ids," + Ident[0].ToString(CultureInfo.InvariantCulture));

            for (int i = 1; i < Ident.Count; i++)
            {
                MyJob.Commands.CommandList.Add("," + Ident[i].ToString(CultureInfo.InvariantCulture));
            }

            MyJob.Commands.CommandList.Add(";");
            MyJob.Commands.CommandList.Add("#WENN,IdBeam0>0;#DANN,#SCHLEIFE,I=1,Ids0;");
            MyJob.Commands.CommandList.Add("n=IdBeam0+1;#WENN,Ids[I]<0;#DANN,n=IdBeam0+1+Ids[I];##;");
            MyJob.Commands.CommandList.Add("#ODER,#WENN,Ids[I]>0 & Ids[I]<100000,n=Ids[I];##;");
            MyJob.Commands.CommandList.Add("#WENN,n<=IdBeam0,Ids[I]=IdBeam[n];");
            MyJob.Commands.CommandList.Add("##;##;");
            MyJob.Commands.CommandList.Add("BEF_LADLI(,1:('Ids'<>));");

            // The clearance value is written on the next line, so these two lines together form
            // one call.
            MyJob.Commands.CommandList.Add("DET_ANPTEIL(MFNR,1:('Ids'<>)," + ((int)adaptType).ToString() + ",-1,");
            MyJob.Commands.CommandList.Add(clearance.ToString(CultureInfo.InvariantCulture) + ");");

            MyJob.Commands.Execute(2, true, true);
            return true;
        }


    }
}
