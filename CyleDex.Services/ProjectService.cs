/*
 * Declares the contract of a project service that starts a project file import and fetches a
 * stored project file by an int ID, together with its data contract types and a client proxy.
 * ImportProjectFile takes an ImportRequest and answers with a task DTO, and GetProjectFile answers
 * with a ProjectFileDTO holding a file name and path. Both replies come wrapped in
 * ServiceResponse. ProjectServiceClient implements each operation explicitly by passing the
 * inherited Invoke a lambda that repeats the call on the service instance Invoke supplies.
 */
using Jade.Services;
using System;
using System.Runtime.Serialization;
using System.ServiceModel;

namespace CyleDex.Services {
    [DataContract(Namespace = "http://schemas.vendor.example/v5.3.0/services", Name = "ProjectFileDTO")]
    public sealed class ProjectFileDTO {
        private string _FileName;
        private string _FilePath;

        public ProjectFileDTO() {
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

    /// <summary>
    /// Every field is optional on the wire; members absent from a message keep their defaults,
    /// which are 0 for EntityID and null for the rest.
    /// </summary>
    [DataContract(Namespace = "http://schemas.vendor.example/v5.3.0/services", Name = "ImportRequest")]
    public sealed class ImportRequest {
        /// <summary>
        /// An int ID, the same type GetProjectFile takes as entID.
        /// </summary>
        private int _EntityID;
        private string _FileName;
        private string _FilePath;
        /// <summary>
        /// Despite their names, FolderID and DocumentTypeID are sent as strings, so no GUID or
        /// number format is checked here.
        /// </summary>
        private string _FolderID;
        private string _DocumentTypeID;
        private string _ScriptName;
        /// <summary>
        /// Nullable GUIDs, so a request can leave either script reference unset with null instead
        /// of an all-zero value.
        /// </summary>
        private Guid? _BeforeScriptID;
        private Guid? _AfterScriptID;

        public ImportRequest() {
        }

        [DataMember]
        public int EntityID {
            get { return _EntityID; }
            set {
                _EntityID = value;
            }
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

        [DataMember]
        public string FolderID {
            get { return _FolderID; }
            set {
                _FolderID = value;
            }
        }

        [DataMember]
        public string DocumentTypeID {
            get { return _DocumentTypeID; }
            set {
                _DocumentTypeID = value;
            }
        }

        [DataMember]
        public string ScriptName {
            get { return _ScriptName; }
            set {
                _ScriptName = value;
            }
        }

        [DataMember]
        public Guid? BeforeScriptID {
            get { return _BeforeScriptID; }
            set {
                _BeforeScriptID = value;
            }
        }

        [DataMember]
        public Guid? AfterScriptID {
            get { return _AfterScriptID; }
            set {
                _AfterScriptID = value;
            }
        }
    }

    [ServiceContract(Namespace = "http://schemas.vendor.example/v5.3.0/services")]
    public interface IProjectService {

        /// <summary>
        /// Same numbering as the manage service's Error enum, except that code 4 here is named
        /// FileNotFound, in the singular. Values start at 1, so 0 names no member.
        /// </summary>
        public enum Error {
            PluginNotFound = 1,
            PluginNotEnabled = 2,
            InvalidWorkDirectory = 3,
            FileNotFound = 4
        }

        [OperationContract]
        ServiceResponse<Jade.Services.Tasks.TaskDTO> ImportProjectFile(ImportRequest req);

        /// <summary>
        /// Takes the entity ID as a bare int, with no request wrapper, unlike ImportProjectFile.
        /// </summary>
        [OperationContract]
        ServiceResponse<ProjectFileDTO> GetProjectFile(int entID);
    }

    public sealed class ProjectServiceClient : ServiceClient<IProjectService>, IProjectService {

        public ProjectServiceClient() {
        }

        /// <summary>
        /// Explicit implementation, so callers must hold the client as IProjectService. The order
        /// of these methods relative to the interface has no effect.
        /// </summary>
        ServiceResponse<ProjectFileDTO> IProjectService.GetProjectFile(int entID) {
            return base.Invoke<ServiceResponse<ProjectFileDTO>>(service => service.GetProjectFile(entID));
        }

        ServiceResponse<Jade.Services.Tasks.TaskDTO> IProjectService.ImportProjectFile(ImportRequest req) {
            return base.Invoke<ServiceResponse<Jade.Services.Tasks.TaskDTO>>(service => service.ImportProjectFile(req));
        }
    }
}
