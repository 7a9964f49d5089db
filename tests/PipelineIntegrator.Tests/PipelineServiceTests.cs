/*
 * Runs each PipelineService call through the PipelineShell helper against a PipelineServer hosted
 * in this process, loaded from pipeline-data.json. xUnit builds a new instance per test, so the
 * constructor starts a fresh server on its own loopback port and logs on once; the signature it
 * gets back is passed to every later call. Dispose stops the server and closes the helper process.
 * The tests cover reads, concurrent calls, BIM import and comparison group round trips, a transfer
 * file path with a space, a helper that exits early, and how failures surface.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Threading.Tasks;
using PipelineIntegrator;
using PipelineServer;
using Xunit;
using ZENRERO.Pipeline.SharedLib;

namespace PipelineIntegrator.Tests
{
    /// <summary>
    /// Each call goes PipelineService (018) → PipelineShell.exe (009, over the named pipe) → the
    /// Pipeline server stand-in, which runs in this process on a free port of 127.0.0.1.
    /// </summary>
    public class PipelineServiceTests : IDisposable
    {
        /// <summary>
        /// Started in the constructor and disposed in Dispose, so it lives exactly as long as one
        /// test.
        /// </summary>
        private readonly PipelineServer.PipelineServer _server;
        private readonly PipelineService _service = new PipelineService();
        private readonly string _url;
        private readonly string _signature;

        /// <summary>
        /// The order matters: the server must be listening before the logon call, because the
        /// signature comes from it.
        /// </summary>
        public PipelineServiceTests()
        {
            _url = "http://127.0.0.1:" + FreePort();
            _server = new PipelineServer.PipelineServer(_url + "/", PipelineData.Load("pipeline-data.json"));
            _server.Start();
            // The logon goes through the same helper and server as every other call; the wrong
            // password "wrong" is refused in FailuresBecomePipelineShellExecutionException.
            _signature = _service.GetResourceClientManagerSignature(_url, "builder@example.com", "secret");
        }

        public void Dispose()
        {
            _server.Dispose();
            // Ends the helper process that PipelineService keeps between calls.
            PipelineService.ClosePipelineShell();
        }

        private static int FreePort()
        {
            // Port 0 lets the system pick any free loopback port; the listener is stopped right
            // away so the server can bind that port.
            var listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            var port = ((IPEndPoint)listener.LocalEndpoint).Port;
            listener.Stop();
            return port;
        }

        [Fact]
        public void ReadsVersionHousesJobsAndOptions()
        {
            // These expected values are the contents of pipeline-data.json.
            Assert.Equal("1.0.0", _service.GetVersion(_url, _signature));
            Assert.Equal("2", _service.GetDeltaAsBuiltMaximumLevelComparison(_url, _signature));
            Assert.Equal(new[] { "Aspen", "Birch" }, _service.GetAllHousesFromPipeline(_url, _signature).Select(h => h.Name));

            var job = Assert.Single(_service.GetAllActiveJobsFromPipeline(_url, _signature, "builder@example.com"));
            Assert.Equal("J-10", job.Number);
            Assert.Equal("Oak Ridge", job.Community.CommunityName);

            var options = _service.GetStructuralHouseOptions(_url, _signature, "1");
            Assert.Equal(new[] { "GAR3", "ELA" }, options.Select(o => o.StructuralOption.Number));
            Assert.True(options[1].StructuralOption.Elevation);
        }

        [Fact]
        public void AnswersCallsThatReachThePipeTogether()
        {
            // Four calls run at once on pool threads, so they reach the helper's pipe together;
            // Result blocks until each returns.
            var calls = Enumerable.Range(0, 4).Select(_ => Task.Run(() => _service.GetVersion(_url, _signature))).ToArray();
            Assert.All(calls, call => Assert.Equal("1.0.0", call.Result));
        }

        [Fact]
        public void SendsPreviewsComparesAndDeletesBimImports()
        {
            // GAR3 is an option the data knows and PRC is not, so the preview below reports PRC
            // alone as missing; likewise only the Shingle product is reported.
            var import = new SharedBIMImport
            {
                ImportName = "Aspen model", AssetId = 1,
                Options = new List<SharedBIMImportOption> { new SharedBIMImportOption { Code = "GAR3" }, new SharedBIMImportOption { Code = "PRC" } },
                Products = new List<SharedBIMImportProduct>
                {
                    new SharedBIMImportProduct { Name = "2x4 Stud", Manufacturer = "Acme", Style = "Standard", Use = "Framing", Quantity = 120 },
                    new SharedBIMImportProduct { Name = "Shingle", Manufacturer = "Roofco", Style = "Slate", Use = "Roofing", Quantity = 30 },
                },
            };
            Assert.True(_service.SendProductsToPipeline(_url, _signature, import));
            import.AssetId = 99;
            // Asset 99 is refused, and the send reports it by returning false rather than
            // throwing.
            Assert.False(_service.SendProductsToPipeline(_url, _signature, import));

            // Only the first, accepted send was stored, so house "1" has one file.
            var file = Assert.Single(_service.GetBIMImportFiles(_url, _signature, "1"));
            Assert.Equal("Aspen model", file.FileName);
            var id = file.BIMImport.Id.ToString();
            Assert.Equal(120m, file.BIMImport.Products[0].Quantity);

            var preview = _service.GetBIMImportPreview(_url, _signature, id);
            Assert.Equal("PRC", Assert.Single(preview.BIMImportPreviewMissingOptions).BIMImportOption_Code);
            Assert.Equal("Shingle", Assert.Single(preview.BIMImportPreviewMissingProducts).BIMImportProduct_Name);
            Assert.Equal("Slate", Assert.Single(preview.BIMImportPreviewMissingStyles).BIMImportProduct_Style);
            Assert.Equal("Roofing", Assert.Single(preview.BIMImportPreviewMissingUses));

            var comparison = new SharedBIMImportCalculateComparisonData { BIMImportIds = new List<int> { file.BIMImport.Id, 42 } };
            // Id 42 matches no import, so the answer lists only the stored id, for example "[1]"
            // when the import's id is 1.
            Assert.Equal("[" + id + "]", _service.InitiateComparisonInPipeline(_url, _signature, comparison));

            Assert.True(_service.DeleteBIMImportById(_url, _signature, id));
            // A second delete of the same id finds nothing and returns false.
            Assert.False(_service.DeleteBIMImportById(_url, _signature, id));
            Assert.Empty(_service.GetBIMImportFiles(_url, _signature, "1"));
        }

        [Fact]
        public void SetsReadsAndDeletesComparisonGroups()
        {
            var group = new SharedComparisonGroup
            {
                ImportComparisonGroups_CompareTo = "ELA",
                Options = new List<SharedComparisonGroupOption> { new SharedComparisonGroupOption { Id = 1, Code = "GAR3" } },
            };
            // The id returned here is the key used to read and delete the group below.
            var id = _service.SetHouseComparisonGroupToPipeline(_url, _signature, "1", group);

            var stored = Assert.Single(_service.GetHouseComparisonGroupsFromPipeline(_url, _signature, "1"));
            Assert.Equal(id, stored.ImportComparisonGroups_Id);
            Assert.Equal("GAR3", Assert.Single(stored.Options).Code);

            Assert.True(_service.DeleteComparisonGroup(_url, _signature, "1", id));
            Assert.False(_service.DeleteComparisonGroup(_url, _signature, "1", id));
            Assert.Empty(_service.GetHouseComparisonGroupsFromPipeline(_url, _signature, "1"));
        }

        [Fact]
        public void ReadsATransferFileWhosePathHoldsASpace()
        {
            // A directory whose name contains a space, to check the path is not split when passed
            // to the helper.
            var dir = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "Ann Lee " + Guid.NewGuid().ToString("N"))).FullName;
            var file = Path.Combine(dir, "transfer.json");
            // The handler's constructor writes the transfer file, which is then moved into the
            // spaced directory.
            File.Move(new TransferDataFileHandler(_url, _signature).FilePath, file);
            // A request is a leading space, the command name, a space and the transfer file path;
            // the path's own space must stay part of it.
            Assert.Equal("1.0.0", new PipelineResponseService().GetResponse(" GetVersion " + file));
        }

        [Fact]
        public async Task AHelperThatExitsBeforeItsPipeOpensFailsInsteadOfHanging()
        {
            // A PipelineShell.exe that exits at start-up, before it creates its pipe server.
            PipelineService.ClosePipelineShell();
            // The helper is started from Resources beside the service assembly, so replacing that
            // file changes what runs.
            var exe = Path.Combine(Path.GetDirectoryName(typeof(PipelineService).Assembly.Location), "Resources", "PipelineShell.exe");
            File.Move(exe, exe + ".kept");
            try
            {
                // A shell script that exits with code 1 at once; chmod makes it executable.
                File.WriteAllText(exe, "#!/bin/sh\nexit 1\n");
                Process.Start("chmod", "+x \"" + exe + "\"").WaitForExit();
                var call = Task.Run(() => new PipelineResponseService().GetResponse(" GetVersion " + new TransferDataFileHandler(_url, _signature).FilePath));
                // If the call has not finished within 30 seconds the delay wins and Assert.Same
                // fails, instead of the test waiting forever.
                Assert.Same(call, await Task.WhenAny(call, Task.Delay(30000)));
                await Assert.ThrowsAsync<PipelineShellExecutionException>(() => call);
            }
            finally
            {
                File.Delete(exe);
                // Puts the real helper back even when an assertion failed, so the last line and
                // later tests use it again.
                File.Move(exe + ".kept", exe);
            }
            Assert.Equal("1.0.0", _service.GetVersion(_url, _signature));
        }

        [Fact]
        public void FailuresBecomePipelineShellExecutionException()
        {
            // A refused logon and a wrong signature give an empty answer.
            Assert.Throws<PipelineShellExecutionException>(() => _service.GetResourceClientManagerSignature(_url, "builder@example.com", "wrong"));
            Assert.Throws<PipelineShellExecutionException>(() => _service.GetVersion(_url, "not-a-signature"));

            // PipelineShell answers an empty line to a wrong number of items or an unknown command.
            var responses = new PipelineResponseService();
            // A transfer file built without a signature holds the wrong number of items.
            Assert.Throws<PipelineShellExecutionException>(() => responses.GetResponse(" GetVersion " + new TransferDataFileHandler(_url).FilePath));
            Assert.Throws<PipelineShellExecutionException>(() => responses.GetResponse(" NoSuchCommand " + new TransferDataFileHandler(_url, _signature).FilePath));

            // An unreachable server: the BIM import files say so, other commands fail.
            var unreachable = "http://127.0.0.1:" + FreePort();
            // For BIM import files an unreachable server yields one entry whose file name says so
            // instead of an exception.
            Assert.Equal("Pipeline timed out", Assert.Single(_service.GetBIMImportFiles(unreachable, _signature, "1")).FileName);
            Assert.Throws<PipelineShellExecutionException>(() => _service.GetAllHousesFromPipeline(unreachable, _signature));
            Assert.Throws<PipelineShellExecutionException>(() => _service.GetResourceClientManagerSignature(unreachable, "builder@example.com", "secret"));
        }
    }
}
