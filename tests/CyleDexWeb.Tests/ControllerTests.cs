/*
 * xUnit builds a new ControllerTests for every test, so each test starts in its own temporary work
 * folder with an Uploads folder and a fresh copy of host-data.json, and HostRuntime.Start then
 * reloads the static store and rebuilds the registries from that copy. The tests call
 * MainController and ManageController actions directly, with no HTTP. Each test then checks the
 * 400 HttpException a refused call raises, or else the content, task status or zip file that the
 * action returns. HostStore.Data and the registries are static and are replaced by each
 * constructor, so the assembly attribute turns off parallel runs.
 */
using System;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Web;
using System.Web.Mvc;
using HostStandIn;
using Jade.Server.Services.Tasks;
using Newtonsoft.Json.Linq;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace CyleDex.Web.Tests {
    // The web jobs through the controllers, the clients and the services as the program joins
    // them, on a copy of the host stand-in's data. The stand-in holds no licence.
    public class ControllerTests {
        /// <summary>
        /// The test places here the files it names in controller calls.
        /// </summary>
        readonly string uploads;

        public ControllerTests() {
            var work = Path.Combine(Path.GetTempPath(), "cyledex-" + Guid.NewGuid().ToString("N"));
            uploads = Path.Combine(work, "Uploads");
            Directory.CreateDirectory(uploads);
            // The copy matters because the store saves back to the file it loaded, and this keeps
            // the data file beside the test binaries unchanged.
            File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "host-data.json"), Path.Combine(work, "host-data.json"));
            HostRuntime.Start(Path.Combine(work, "host-data.json"), work);
        }

        /// <summary>
        /// Passes only when the action throws an HttpException with status 400 and exactly this
        /// message.
        /// </summary>
        static void AssertHttpError(string message, Action action) {
            var ex = Assert.Throws<HttpException>(action);
            Assert.Equal(400, ex.GetHttpCode());
            Assert.Equal(message, ex.Message);
        }

        [Fact]
        public void ProjectJobsAreRefusedWithoutLicence() {
            File.WriteAllText(Path.Combine(uploads, "p.json"), "{'CyleDex_Version': '1.0'}");
            var controller = new MainController();

            AssertHttpError("CyleDex is not licensed.", () => controller.Import(1, "p.json", "p.json"));
            AssertHttpError("CyleDex is not licensed.", () => controller.DownloadProject(1));
            // The file-name check must come before the licence check, since '../x' gets its own
            // error even though no licence is held.
            AssertHttpError("Invalid file name.", () => controller.Import(1, "x", "../x"));
            AssertHttpError("Invalid file name.", () => new ManageController().SetTranslations("sub/../../x.zip"));
        }

        [Fact]
        public void SetTranslationsStartsTaskThatTheLicenceStops() {
            using (var zip = ZipFile.Open(Path.Combine(uploads, "package.zip"), ZipArchiveMode.Create)) {
                using (var writer = new StreamWriter(zip.CreateEntry("A.xml").Open())) writer.Write("<translation/>");
            }

            var result = (ContentResult)new ManageController().SetTranslations("package.zip");

            var status = ServiceTask.GetStatus((Guid)JObject.Parse(result.Content)["TaskID"]);
            Assert.True(status.Failed);
            Assert.Equal("Package contains more translations files than your license allows.", status.Messages.Single().Message);
        }

        [Fact]
        public void GetTranslationsListsStoredVersions() {
            var result = (ContentResult)new ManageController().GetTranslations();

            // Single fails the test unless exactly one stored version is listed.
            var row = JArray.Parse(result.Content).Single();
            Assert.Equal("Portfolio.xml", (string)row["Name"]);
            Assert.Equal("1.0", (string)row["Version"]);
            Assert.Equal("admin", (string)row["CreatedBy"]);
        }

        [Fact]
        public void DownloadTranslationsGivesZipOfStoredFiles() {
            var result = (FilePathResult)new ManageController().DownloadTranslations();

            Assert.StartsWith("Translations-", result.FileDownloadName);
            using (var zip = ZipFile.OpenRead(result.FileName)) {
                var entry = zip.Entries.Single();
                Assert.Equal("Portfolio.xml", entry.FullName);
                using (var reader = new StreamReader(entry.Open())) Assert.Equal(HostStore.Data.PluginFiles[0].Content, reader.ReadToEnd());
            }

            // Only the in-memory list is emptied, and the next test's constructor reloads the
            // store from a fresh copy.
            HostStore.Data.PluginFiles.Clear();
            AssertHttpError("No translation files found.", () => new ManageController().DownloadTranslations());
        }
    }
}
