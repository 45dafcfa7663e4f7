using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using API_Interface.CreationService;
using API_Interface.FunctionalityLayer;
using API_Interface.Geometry;
using API_Interface.SearchLayer;
using Xunit;

namespace API_Interface.Tests
{
    // The host stand-in keeps one open job for the process, so these tests run one after another.
    [Collection("Syleza job")]
    public class JobTests : IDisposable
    {
        private readonly string dir = Path.Combine(Path.GetTempPath(), "sylezajob_" + Guid.NewGuid().ToString("N"));

        public void Dispose()
        {
            if (Directory.Exists(dir)) Directory.Delete(dir, true);
        }

        private JobFunctionality OpenNewJob()
        {
            var job = new JobFunctionality(dir, "en", 0);
            Assert.Equal(2, job.OpenJob(dir, true, new[] { dir }, 0));
            return job;
        }

        private static int CreateBeam(JobFunctionality job, ProfileCreationData data, bool useFFEIN = false)
        {
            data.Points.Add(new Point3D(0, 0, 0));
            data.Points.Add(new Point3D(3000, 0, 0));
            var service = new ProfileCreationFunctionality(data, job);
            return service.CreateProfile(7, "D1", "L80x8", "S355", new Plane3D(), CoordinateType.Global,
                CardinalPoint.MiddleCenter, ProfileView.Front, 0.0, false, "", useFFEIN);
        }

        [Fact]
        public void ProfileCreatedInTheJobIsFoundByIdentNumberSearch()
        {
            var job = OpenNewJob();
            Assert.True(job.JobProperties.Count > 10);

            int id = CreateBeam(job, new ProfileCreationData());

            Assert.True(id > 100000);
            var search = new IdentNumberSearchFunctionality(job);
            search.GetAllBeams();
            Assert.Equal(new List<int> { id }, search.ListofBeams);

            var profile = new ProfileFunctionality(job);
            profile.GetStringData(id);
            Assert.Equal(new[] { "D1", "L80x8", "S355" }, profile.ProfileStringData.Take(3));
            // two indexes go through a temporary store of the job
            profile.GetIntegerData(id, new List<int> { 0, 3 });
            Assert.Equal(new List<int> { 7, 0 }, profile.ProfileIntegerData);
            // with no usable plane the global system is sent: origin and 1000 along X, Y, Z
            profile.GetCos(id);
            Assert.Equal(4, profile.CosPoints.Count);
            Assert.Equal(new Point3D(1000, 0, 0), profile.CosPoints[1]);
        }

        [Fact]
        public void ScriptCreationStopsWhenTheJobGivesNoNextIdent()
        {
            var job = OpenNewJob();

            int id = CreateBeam(job, new ProfileCreationData(), useFFEIN: true);

            Assert.Equal(0, id);
            Assert.True(job.NextIdnr < 100000);
            var search = new IdentNumberSearchFunctionality(job);
            search.GetAllBeams();
            Assert.Empty(search.ListofBeams);
        }

        [Fact]
        public void ScriptReachesTheHostNormalised()
        {
            var job = OpenNewJob();
            job.Commands.ActionType = CommandsActionType.Single;
            job.Commands.Initialize(null, CoordinateType.Global, 1, "");
            job.Commands.CommandList.Add("PUNKTE:MITZ;VAR;");
            job.Commands.CommandList.Add("ENDE;");
            job.Commands.Execute(2, true, true);

            var script = Syleza.Core.Layer.CStoreLayer.ExecutedCommands.Last().Split('\n').Select(l => l.TrimEnd('\r')).ToList();
            // keywords get their prefixes; the PUNKTE block is indented up to its ENDE
            int start = script.IndexOf("%aPUNKTE:%aMITZ;");
            Assert.True(start > 0);
            Assert.Equal(new[] { "  %aVAR;", "%sENDE;" }, script.Skip(start + 1).Take(2));
            Assert.Contains("%sTRACE:1;", script);
            Assert.Equal("%aEBENE:LOC1-LOC2-LOC3;", script.Last());
        }

        [Fact]
        public void PlaneThroughThreePointsLeavesTheNextStatementApart()
        {
            var job = OpenNewJob();
            job.Commands.ActionType = CommandsActionType.Single;
            job.Commands.Initialize(null, CoordinateType.Global, 0, "");
            job.Commands.SwitchToPlane(new Point3D(0, 0, 0), new Point3D(1000, 0, 0), new Point3D(0, 1000, 0));
            job.Commands.Execute(2, true, true);

            var script = Syleza.Core.Layer.CStoreLayer.ExecutedCommands.Last().Split('\n').Select(l => l.TrimEnd('\r')).ToList();
            Assert.Equal("%aEBENE:LOC1-LOC2-LOC3;", script.Last());
        }

        [Fact]
        public void ScriptEndingInAnOpenPointsHeaderIsSent()
        {
            var job = OpenNewJob();

            job.ExecuteFFEIN(new List<string> { "PUNKTE:MITZ" }, 2, false, false);

            Assert.Equal("%aPUNKTE:MITZ", Syleza.Core.Layer.CStoreLayer.ExecutedCommands.Last());
        }

        private static string RunScript(Action create)
        {
            // the job hands out its next ident (100001) under the key CstM/cOut/default
            Syleza.Core.CStore.SetRscString("0 0 CstM cOut default  0 0", "-100001");
            try
            {
                create();
            }
            finally
            {
                Syleza.Core.CStore.SetRscString("0 0 CstM cOut default  0 0", "");
            }
            return Syleza.Core.Layer.CStoreLayer.ExecutedCommands.Last();
        }

        [Fact]
        public void ReversedPlateScriptClosesItsPointRange()
        {
            var job = OpenNewJob();
            var data = new ProfileCreationData { ReverseDirection = true };
            data.Points.AddRange(new[] { new Point3D(0, 0, 0), new Point3D(500, 0, 0), new Point3D(500, 500, 0) });

            string script = RunScript(() => new ProfileCreationFunctionality(data, job).CreatePlate(7, "P1", "PL10", "S355", new Plane3D(), useFFEIN: true));

            Assert.Contains(",[<P1-1+nPoints,P1,-1>],", script);
        }

        [Fact]
        public void TopRightCardinalPointKeepsTheOffsetSignsOnEveryScriptedProfile()
        {
            var job = OpenNewJob();
            var data = new ProfileCreationData { CDeltaY = 10, CDeltaZ = 5 };
            data.Points.AddRange(new[] { new Point3D(0, 0, 0), new Point3D(3000, 0, 0) });
            var service = new ProfileCreationFunctionality(data, job);
            Action createProfile = () => service.CreateProfile(7, "D1", "L80x8", "S355", new Plane3D(), CoordinateType.Global,
                CardinalPoint.TopRight, ProfileView.Front, 0.0, false, "", true);

            RunScript(createProfile);
            string second = RunScript(createProfile);
            Assert.Contains("LI(-10),", second);
            Assert.Contains(",HI(-5);", second);
        }

        [Fact]
        public void PhaseSearchBelowOneFindsNothing()
        {
            var job = OpenNewJob();
            CreateBeam(job, new ProfileCreationData());
            var search = new IdentNumberSearchFunctionality(job);

            search.GetAllBeamsOfPhase(0);

            Assert.Empty(search.ListofBeams);
        }

        [Fact]
        public void ClosedJobReportsNoOpenStatus()
        {
            var job = OpenNewJob();
            Assert.Equal(2, job.GetJobOpenStatus());

            job.CloseJob();

            Assert.Equal(0, job.GetJobOpenStatus());
        }

        [Fact]
        public void GridCreationReturnsWithoutAGrid()
        {
            Assert.False(new Syleza.Api.DOM.Job().CreateGrid("G1", "0 5000", "", "A", "0 4000", "1", "0 3000", "L1", 0, 0.0, 0.0));
        }

        [Fact]
        public void ExistingJobCannotBeOpenedFromAMissingFolder()
        {
            var job = new JobFunctionality(dir, "en", 0);
            Assert.Equal(0, job.OpenJob(dir, false, new[] { dir }, 0));
            Assert.Equal(0, job.GetJobOpenStatus());
        }
    }

    public class JobLocationTests : IDisposable
    {
        private readonly string root = Path.Combine(Path.GetTempPath(), "sylezajobs_" + Guid.NewGuid().ToString("N"));

        public void Dispose()
        {
            if (Directory.Exists(root)) Directory.Delete(root, true);
        }

        private void Log(params string[] parts)
        {
            var folder = Path.Combine(new[] { root }.Concat(parts).ToArray());
            Directory.CreateDirectory(folder);
            File.WriteAllText(Path.Combine(folder, "imaboc.log"), "");
        }

        [Fact]
        public void JobsAreTheFoldersHoldingBoc3db()
        {
            Log("A", "boc3db");
            Log("A", "boc3db", "sub");
            Log("B", "nodb");
            Log("C", "x", "boc3db");

            var jobs = new JobLocationFunctionality { FolderLocation = root };
            jobs.GetListofJobs();

            Assert.Equal(new[] { Path.Combine(root, "A"), Path.Combine(root, "C", "x") }, jobs.ListofJobs.OrderBy(j => j));
            Assert.True(jobs.DetectAValidJob());
        }

        [Fact]
        public void FolderWithoutJobsIsNoValidJob()
        {
            Log("B", "nodb");
            var jobs = new JobLocationFunctionality { FolderLocation = root };
            Assert.False(jobs.DetectAValidJob());
        }

        [Fact]
        public void MissingFolderThrows()
        {
            var jobs = new JobLocationFunctionality { FolderLocation = root };
            Assert.Throws<DirectoryNotFoundException>(() => jobs.GetListofJobs());
        }
    }
}
