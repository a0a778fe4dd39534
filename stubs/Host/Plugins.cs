// Stand-in for the host platform's plug-ins and the files they keep in the store.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Xml.Linq;
using HostStandIn;
using Newtonsoft.Json;
using ProspectDirector.Core.Plugins;
using ProspectDirector.Core.Security;

namespace Jade.Core.Plugins {
    public static class PluginRegistry {
        public static List<PluginBase> Plugins { get; } = new List<PluginBase>();

        public static T GetPlugin<T>() where T : PluginBase => Plugins.OfType<T>().FirstOrDefault();
    }
}

namespace ProspectDirector.Core.Plugins {
    public abstract class PluginBase {
        protected PluginBase(string key, string name, object settings) {
            Key = key;
            Name = name;
        }

        public string Key { get; }
        public string Name { get; }
        public string Description { get; set; }
        public bool IsEnabled { get; set; }
        public Version MinPlatform { get; set; }
        public Version MaxPlatform { get; set; }
        public Guid? PluginID { get; private set; }

        internal void Init() => InitPlugin();

        protected virtual void InitPlugin() => InitPluginData();

        // Gives the plug-in the id the store keeps under its key, or a new one.
        protected void InitPluginData() {
            if (!HostStore.Data.Plugins.TryGetValue(Key, out var id)) HostStore.Data.Plugins[Key] = id = Guid.NewGuid();
            PluginID = id;
        }
    }

    public sealed class PluginFile {
        [JsonConstructor]
        private PluginFile() {
        }

        public PluginFile(Guid pluginID, string fileName, string type, string description) {
            PluginID = pluginID;
            FileName = fileName;
            Type = type;
        }

        public Guid Id { get; set; } = Guid.NewGuid();
        public Guid PluginID { get; set; }
        public string FileName { get; set; }
        public string Type { get; set; }
        public string Metadata { get; set; }
        public string Content { get; set; }
        public string CreatedBy { get; set; }
        public DateTime? CreatedDate { get; set; }

        public static IEnumerable<PluginFile> List(Guid pluginID, string type) =>
            HostStore.Data.PluginFiles.Where(f => f.PluginID == pluginID && f.Type == type).ToList();

        public static long Count(Guid pluginID, string type) => List(pluginID, type).Count();

        // All files of the type when no ids are given.
        public static List<PluginFile> LoadFiles(Guid pluginID, string type, ICollection<Guid> ids) =>
            List(pluginID, type).Where(f => ids.Count == 0 || ids.Contains(f.Id)).ToList();

        public static void DeleteFiles(Guid pluginID, string type) =>
            HostStore.Data.PluginFiles.RemoveAll(f => f.PluginID == pluginID && f.Type == type);

        public XDocument GetMetadataXML() => Metadata == null ? null : XDocument.Parse(Metadata);

        public void SetMetadataXML(XElement metadata) => Metadata = metadata.ToString();

        public XDocument GetDocument() => XDocument.Parse(Content, LoadOptions.SetLineInfo);

        public byte[] GetContent() => Encoding.UTF8.GetBytes(Content);

        public void SetStringContent(string content) => Content = content;

        public void Persist() {
            CreatedBy = User.GetCurrentUser()?.Name;
            CreatedDate = DateTime.Now;
            HostStore.Data.PluginFiles.RemoveAll(f => f.Id == Id);
            HostStore.Data.PluginFiles.Add(this);
        }
    }

    // A file a plug-in keeps for an entity; its content is a copy in the store's repository.
    public sealed class EntityFile {
        public int Id { get; set; }
        public int EntityID { get; set; }
        public Guid PluginID { get; set; }
        public string Type { get; set; }
        public string FileName { get; set; }
        public string RepositoryPath { get; set; }
        public string Metadata { get; set; }

        public static EntityFile Load(int entityID, string type, Guid pluginID) =>
            HostStore.Data.EntityFiles.FirstOrDefault(f => f.EntityID == entityID && f.Type == type && f.PluginID == pluginID);

        public static EntityFile Create(string filePath, string fileName, string type, int entityID, Guid pluginID) {
            var file = new EntityFile { Id = HostStore.NextId(HostStore.Data.EntityFiles, f => f.Id), EntityID = entityID, PluginID = pluginID };
            file.Replace(filePath, fileName, type);
            HostStore.Data.EntityFiles.Add(file);
            return file;
        }

        public void Replace(string filePath, string fileName, string type) {
            RepositoryPath = HostStore.AddToRepository(filePath);
            FileName = fileName;
            Type = type;
        }

        public XDocument GetMetadataXML() => Metadata == null ? null : XDocument.Parse(Metadata);

        public void SetMetadataXML(XDocument metadata) => Metadata = metadata.ToString();
    }
}
