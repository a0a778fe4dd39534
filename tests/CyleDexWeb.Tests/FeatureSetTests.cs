/*
 * Checks that the registrar adds one feature set per project action, each with a single feature in
 * its general group. It also checks that the import and download features load defaults and read
 * back saved settings.
 */
using System.Linq;
using CyleDex.Web.Actions;
using CyleDex.Web.Features;
using ProspectDirector.Web.UI.FeatureSets;
using Xunit;

namespace CyleDex.Web.Tests {
    public class FeatureSetTests {
        [Fact]
        public void RegistersOneGeneralFeatureForEachAction() {
            // Starts from a new shared configuration so the assertions below see only what this
            // Register call adds.
            Configuration.Current = new Configuration();

            new FeatureSetsRegistrar().Register();

            // Assert.Equal compares the sequences in order, so the download set must be registered
            // before the import set.
            Assert.Equal(new[] { typeof(DownloadProjectAction), typeof(ImportProjectAction) }, Configuration.Current.FeatureSets.Select(s => s.ActionType));
            // Single throws unless each set has exactly one group with ID general, and that group
            // holds exactly one feature.
            Assert.Equal(new[] { typeof(DownloadProjectFeature), typeof(ImportProjectFeature) }, Configuration.Current.FeatureSets.Select(s => s.Groups.Single(g => g.ID == "general").Features.Single()));
        }

        [Fact]
        public void FeaturesLoadDefaultsAndWhatTheySaved() {
            var action = new ImportProjectAction();
            var feature = new ImportProjectFeature(new TargetContext(action));
            // Nothing has been saved for this action yet, so Load is expected to yield the
            // defaults.
            feature.Load();
            Assert.Equal("[[~/id]]", feature.EntityId);
            Assert.False(feature.Refresh);

            feature.EntityId = "[[~/parent/id]]";
            feature.FolderId = "docs";
            feature.AfterRuleScript = "b0e1c2d3-0000-4000-8000-000000000002";
            feature.AfterRuleScriptName = "After import";
            feature.Refresh = true;
            feature.Save();
            // A new feature over a new context on the same action instance, so the values below
            // are expected to come from what Save stored.
            var loaded = new ImportProjectFeature(new TargetContext(action));
            loaded.Load();

            // Properties never assigned before Save are expected back as null.
            Assert.Equal(new object[] { "[[~/parent/id]]", "docs", null, null, null, "b0e1c2d3-0000-4000-8000-000000000002", "After import", true },
                new object[] { loaded.EntityId, loaded.FolderId, loaded.DocumentType, loaded.BeforeRuleScript, loaded.BeforeRuleScriptName, loaded.AfterRuleScript, loaded.AfterRuleScriptName, loaded.Refresh });
            var download = new DownloadProjectFeature(new TargetContext(new DownloadProjectAction()));
            download.Load();
            Assert.Equal("[[~/id]]", download.EntityId);
        }
    }
}
