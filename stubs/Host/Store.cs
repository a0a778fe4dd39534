// Stand-in for the host platform, which is not to be had here: its one in-memory store (loaded
// from a JSON data file, saved back when a CoreTransaction ends) and its start-up, which finds and
// creates the plug-in's classes as the host would.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using Jade.Client.Environment;
using Jade.Core.Licensing;
using Jade.Core.Plugins;
using Jade.Server.Licensing;
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;
using ProspectDirector.Core;
using ProspectDirector.Core.Explorer;
using ProspectDirector.Core.Extensions;
using ProspectDirector.Core.Files;
using ProspectDirector.Core.Plugins;
using ProspectDirector.Core.Rules;
using ProspectDirector.Core.Security;
using ProspectDirector.Web.UI.FeatureSets;

namespace HostStandIn {

    public sealed class StoreData {
        public int CurrentUser { get; set; }
        public List<User> Users { get; set; } = new List<User>();
        public List<EntityType> EntityTypes { get; set; } = new List<EntityType>();
        public List<EntityBase> Entities { get; set; } = new List<EntityBase>();
        public List<Extension> Extensions { get; set; } = new List<Extension>();
        public List<ExtensionRow> ExtensionRows { get; set; } = new List<ExtensionRow>();
        public List<ExplorerFolder> Folders { get; set; } = new List<ExplorerFolder>();
        public List<DocumentType> DocumentTypes { get; set; } = new List<DocumentType>();
        public List<ProspectDirector.Core.Files.File> Documents { get; set; } = new List<ProspectDirector.Core.Files.File>();
        public Dictionary<string, Guid> Plugins { get; set; } = new Dictionary<string, Guid>();
        public List<PluginFile> PluginFiles { get; set; } = new List<PluginFile>();
        public List<EntityFile> EntityFiles { get; set; } = new List<EntityFile>();
        public List<RuleSet> RuleSets { get; set; } = new List<RuleSet>();
        public Dictionary<string, string> Settings { get; set; } = new Dictionary<string, string>();
    }

    public static class HostStore {
        static readonly JsonSerializerSettings Json = new JsonSerializerSettings {
            Formatting = Formatting.Indented,
            NullValueHandling = NullValueHandling.Ignore,
            Converters = { new StringEnumConverter() }
        };

        public static string FilePath { get; private set; }
        public static StoreData Data { get; private set; } = new StoreData();

        public static void Load(string path) {
            FilePath = Path.GetFullPath(path);
            Data = JsonConvert.DeserializeObject<StoreData>(System.IO.File.ReadAllText(FilePath), Json);
        }

        public static void Save() {
            lock (Json) System.IO.File.WriteAllText(FilePath, JsonConvert.SerializeObject(Data, Json));
        }

        internal static int NextId<T>(IEnumerable<T> items, Func<T, int> id) => items.Select(id).DefaultIfEmpty().Max() + 1;

        internal static IEnumerable<T> Elements<T>() => Data.EntityTypes.Cast<object>().Concat(Data.DocumentTypes).OfType<T>();

        // Copies a file into the repository folder beside the data file and returns its new path.
        internal static string AddToRepository(string sourcePath) {
            var dir = Path.Combine(Path.GetDirectoryName(FilePath), "Repository");
            Directory.CreateDirectory(dir);
            var path = Path.Combine(dir, Guid.NewGuid().ToString("N") + Path.GetExtension(sourcePath));
            System.IO.File.Copy(sourcePath, path);
            return path;
        }

        internal static string Format(string fmt, object[] args) => args == null || args.Length == 0 ? fmt : string.Format(fmt, args);
    }

    public static class HostRuntime {
        static List<Type> types;

        // The types of every assembly beside the host's that builds on it: the plug-in's parts.
        public static IEnumerable<Type> Types => types ?? (types = FindTypes());

        // Loads the store, points the work directory settings at one folder and creates the
        // plug-in, its product, validators and feature sets.
        public static void Start(string dataFile, string workDirectory) {
            HostStore.Load(dataFile);
            HostStore.Data.Settings["sys.application.work.directory"] = workDirectory;
            ClientEnvironment.WorkingDirectory = workDirectory;
            PluginRegistry.Plugins.Clear();
            ProductRegistry.Products.Clear();
            ProductRegistry.Validators.Clear();
            Configuration.Current = new Configuration();
            foreach (var type in Types.Where(t => !t.IsAbstract)) {
                if (typeof(PluginBase).IsAssignableFrom(type)) {
                    var plugin = (PluginBase)Create(type);
                    PluginRegistry.Plugins.Add(plugin);
                    plugin.Init();
                } else if (typeof(Product).IsAssignableFrom(type)) {
                    ProductRegistry.Products.Add((Product)Create(type));
                } else if (typeof(ComplianceValidator).IsAssignableFrom(type)) {
                    ProductRegistry.Validators.Add((ComplianceValidator)Create(type));
                } else if (typeof(FeatureSetRegistrar).IsAssignableFrom(type)) {
                    ((FeatureSetRegistrar)Create(type)).Register();
                }
            }
        }

        public static object Create(Type type, params object[] args) =>
            args.Length == 0 ? Activator.CreateInstance(type, true) : Activator.CreateInstance(type, args);

        static List<Type> FindTypes() {
            var host = typeof(HostRuntime).Assembly.GetName().Name;
            var dir = System.Web.Hosting.HostingEnvironment.IsHosted ? System.Web.HttpRuntime.BinDirectory : AppDomain.CurrentDomain.BaseDirectory;
            var result = new List<Type>();
            foreach (var file in Directory.GetFiles(dir, "*.dll")) {
                try {
                    var assembly = Assembly.Load(AssemblyName.GetAssemblyName(file));
                    if (assembly.GetReferencedAssemblies().Any(r => r.Name == host)) result.AddRange(assembly.GetTypes());
                } catch (BadImageFormatException) {
                    // Not a managed assembly.
                }
            }
            return result;
        }
    }
}
