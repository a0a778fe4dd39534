/*
 * Declares the service contract for exporting, importing and listing translations, with the data
 * contract types that carry its requests and results and a client proxy for it. Callers fill an
 * ExportRequest with file GUIDs, pass a PackageDTO naming a file to import, or ask for the full
 * list. Replies come wrapped in ServiceResponse as an ExportDTO naming the produced file, a task
 * DTO for an import, or a TranslationCollection of TranslationDTO records. ManageServiceClient
 * implements the contract by handing every operation to the inherited Invoke.
 */
using Jade.Services;
using System;
using System.Collections.Generic;
using System.Runtime.Serialization;
using System.ServiceModel;

namespace CyleDex.Services.Manage {
    /// <summary>
    /// The Namespace and Name arguments fix the XML names on the wire, so renaming the class leaves
    /// the message shape unchanged, while editing these strings breaks peers that still use the old
    /// ones.
    /// </summary>
    [DataContract(Namespace = "http://schemas.vendor.example/v5.3.0/services", Name = "ExportRequest")]
    public sealed class ExportRequest {
        private HashSet<Guid> _FileIDs;

        /// <summary>
        /// Starts with an empty set, so code that builds a request can add IDs at once, and
        /// duplicate GUIDs collapse to one. Data contract deserialization skips constructors, so a
        /// received request with no FileIDs element holds null here.
        /// </summary>
        public ExportRequest() {
            this.FileIDs = new HashSet<Guid>();
        }

        [DataMember]
        public HashSet<Guid> FileIDs {
            get { return _FileIDs; }
            set {
                _FileIDs = value;
            }
        }
    }

    [ServiceContract(Namespace = "http://schemas.vendor.example/v5.3.0/services")]
    public interface IManageService {

        /// <summary>
        /// Numbering starts at 1, so default(Error), which is 0, matches none of these members.
        /// </summary>
        public enum Error {
            PluginNotFound = 1,
            PluginNotEnabled = 2,
            InvalidWorkDirectory = 3,
            FilesNotFound = 4
        }

        [OperationContract]
        ServiceResponse<ExportDTO> ExportTranslations(ExportRequest req);

        [OperationContract]
        ServiceResponse<Jade.Services.Tasks.TaskDTO> ImportTranslations(PackageDTO package);

        [OperationContract]
        ServiceResponse<TranslationCollection> ListTranslations();
    }

    /// <summary>
    /// Each operation is an explicit interface implementation, reachable only through an
    /// IManageService reference. It passes Invoke a lambda that calls the same operation, with the
    /// same argument, on the service instance that Invoke supplies.
    /// </summary>
    public sealed class ManageServiceClient : ServiceClient<IManageService>, IManageService {

        public ManageServiceClient() {
        }

        ServiceResponse<ExportDTO> IManageService.ExportTranslations(ExportRequest req) {
            return base.Invoke<ServiceResponse<ExportDTO>>(service => service.ExportTranslations(req));
        }

        ServiceResponse<Jade.Services.Tasks.TaskDTO> IManageService.ImportTranslations(PackageDTO package) {
            return base.Invoke<ServiceResponse<Jade.Services.Tasks.TaskDTO>>(service => service.ImportTranslations(package));
        }

        ServiceResponse<TranslationCollection> IManageService.ListTranslations() {
            return base.Invoke<ServiceResponse<TranslationCollection>>(service => service.ListTranslations());
        }
    }

    /// <summary>
    /// Result of an export: the name and path of the file that was produced, both sent as plain
    /// strings.
    /// </summary>
    [DataContract(Namespace = "http://schemas.vendor.example/v5.3.0/services", Name = "ExportDTO")]
    public sealed class ExportDTO {
        private string _FileName;
        private string _FilePath;

        public ExportDTO() {
        }

        [DataMember]
        public string FileName {
            get { return _FileName; }
            set {
                _FileName = value;
            }
        }

        [DataMember]
        public string FilePath {
            get { return _FilePath; }
            set {
                _FilePath = value;
            }
        }
    }

    [DataContract(Namespace = "http://schemas.vendor.example/v5.3.0/services", Name = "TranslationDTO")]
    public sealed class TranslationDTO {
        private Guid _ID;
        private string _Name;
        private string _Version;
        private string _CreatedBy;
        /// <summary>
        /// Creation date travels as a string, so this contract imposes no date format or time zone.
        /// </summary>
        private string _CreatedDate;

        public TranslationDTO() {
        }

        [DataMember]
        public Guid ID {
            get { return _ID; }
            set {
                _ID = value;
            }
        }

        [DataMember]
        public string Name {
            get { return _Name; }
            set {
                _Name = value;
            }
        }

        [DataMember]
        public string Version {
            get { return _Version; }
            set {
                _Version = value;
            }
        }

        [DataMember]
        public string CreatedBy {
            get { return _CreatedBy; }
            set {
                _CreatedBy = value;
            }
        }

        [DataMember]
        public string CreatedDate {
            get { return _CreatedDate; }
            set {
                _CreatedDate = value;
            }
        }
    }

    /// <summary>
    /// ItemName makes each element serialize as a Translation element inside the shared namespace
    /// instead of the default item name.
    /// </summary>
    [CollectionDataContract(ItemName = "Translation", Namespace = "http://schemas.vendor.example/v5.3.0/services")]
    public sealed class TranslationCollection : List<TranslationDTO> {
        public TranslationCollection() {
        }

        /// <summary>
        /// List&lt;T&gt;'s constructor copies the items, so later changes to the source sequence do
        /// not show here; a null source throws ArgumentNullException.
        /// </summary>
        public TranslationCollection(IEnumerable<TranslationDTO> items)
            : base(items) {
        }
    }

    [DataContract(Namespace = "http://schemas.vendor.example/v5.3.0/services", Name = "PackageDTO")]
    public sealed class PackageDTO {
        private string _FilePath;

        public PackageDTO() {
        }

        [DataMember]
        public string FilePath {
            get { return _FilePath; }
            set {
                _FilePath = value;
            }
        }
    }
}
