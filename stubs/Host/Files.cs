// Stand-in for the host platform's documents, document types and explorer folders, kept in the
// in-memory store with their content in the store's repository folder.
using System;
using System.Linq;
using HostStandIn;
using Jade.Data.Entities;
using Newtonsoft.Json;
using ProspectDirector.Core;
using ProspectDirector.Core.Explorer;

namespace ProspectDirector.Core.Files {
    public enum EntityStatus {
        Checkin,
        Checkout
    }

    public sealed class DocumentType : ElementWithCustomId<DocumentType, int> {
        public string Name { get; set; }
        public bool IsDefault { get; set; }

        public static DocumentType LoadDefault() => HostStore.Data.DocumentTypes.FirstOrDefault(d => d.IsDefault);
    }

    public sealed class File {
        public int Id { get; set; }
        public string Name { get; set; }
        public int EntityId { get; set; }
        public int FolderId { get; set; }
        public int? DocTypeId { get; set; }
        public EntityStatus Status { get; set; }
        public string RepositoryPath { get; set; }

        [JsonIgnore]
        public DocumentType DocType {
            get => HostStore.Data.DocumentTypes.FirstOrDefault(d => d.Id == DocTypeId);
            set => DocTypeId = value?.Id;
        }

        public static File Load(int id) => HostStore.Data.Documents.FirstOrDefault(d => d.Id == id);

        public void Rename(string name) => Name = name;
    }

    public sealed class FileRepository {
        public static FileRepository Load() => new FileRepository();

        public File AddFile(string fileName, EntityBase entity, ExplorerFolder folder, DocumentType docType, string filePath) {
            var file = new File {
                Id = HostStore.NextId(HostStore.Data.Documents, d => d.Id),
                Name = fileName,
                EntityId = entity.Id,
                FolderId = folder.Id,
                DocType = docType,
                RepositoryPath = HostStore.AddToRepository(filePath)
            };
            HostStore.Data.Documents.Add(file);
            return file;
        }

        public static void ReplaceFile(string filePath, File file) => file.RepositoryPath = HostStore.AddToRepository(filePath);
    }
}

namespace ProspectDirector.Core.Explorer {
    public sealed class FileFolderForm {
    }

    public sealed class ExplorerFolder {
        public int Id { get; set; }
        public string CustomId { get; set; }
        public string EntityType { get; set; }
        public string FormType { get; set; }

        // Only a document folder has a form here.
        [JsonIgnore]
        public object Form => FormType == "FileFolder" ? new FileFolderForm() : null;

        public static ExplorerFolder Load(int id) => HostStore.Data.Folders.FirstOrDefault(f => f.Id == id);

        public static ExplorerFolder Load(string entityType, string customId) =>
            HostStore.Data.Folders.FirstOrDefault(f => string.Equals(f.EntityType, entityType, StringComparison.OrdinalIgnoreCase)
                && string.Equals(f.CustomId, customId, StringComparison.OrdinalIgnoreCase));
    }
}
