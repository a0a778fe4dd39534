/*
 * Handles the project file endpoints by forwarding them to the project service. Import takes the
 * name of a file already in the Uploads folder, turns it into a path, builds an import request and
 * returns the started task's ID as JSON. DownloadProject sends the file path and name supplied by
 * the service back as a binary attachment. Service errors are raised through RuleViolationManager
 * before response.Data is read.
 */
namespace CyleDex.Web {
    using System;
    using System.Web;
    using System.Web.Mvc;
    
    using Jade.Services;
    using Jade.Client.Environment;
    using Jade.Client.Tasks;
    
    using ProspectDirector.Web;
    using Module = ProspectDirector.Web.Plugins;
    
    using CyleDex.Services;
    
    
    public class MainController : Module.PluginController {
        
        private const string PROJECT_MIME_TYPE = "application/octet-stream";
        
        public MainController() {
        }
        
        [HttpPost()]
        public ActionResult Import(int entityID, string fileName, string filePath, string folderID = null, string documentType = null, Nullable<System.Guid> beforeScriptID = null, Nullable<System.Guid> afterScriptID = null) {
            ImportRequest request = new ImportRequest();
            request.EntityID = entityID;
            request.FileName = fileName;
            // The client's filePath is treated as a name relative to Uploads; a name that resolves
            // outside that folder is rejected with a 400 before the service is called.
            request.FilePath = this.GetUploadedFilePath(filePath);
            request.FolderID = folderID;
            request.DocumentTypeID = documentType;
            request.BeforeScriptID = beforeScriptID;
            request.AfterScriptID = afterScriptID;
            ServiceResponse<Jade.Services.Tasks.TaskDTO> response = ((IProjectService)new ProjectServiceClient()).ImportProjectFile(request);
            if (response.HasError) {
                RuleViolationManager.Throw(response.Error);
            }
            // The import runs as a task, and the client gets only its ID to follow it.
            return this.JsonNet(new TaskStart(response.Data.TaskID));
        }
        
        [HttpGet()]
        public ActionResult DownloadProject(int entityID) {
            ServiceResponse<ProjectFileDTO> response = ((IProjectService)new ProjectServiceClient()).GetProjectFile(entityID);
            if (response.HasError) {
                RuleViolationManager.Throw(response.Error);
            }
            // Sent as generic binary with the service's file name, so the browser downloads the
            // file rather than displaying it.
            return this.File(response.Data.FilePath, PROJECT_MIME_TYPE, response.Data.FileName);
        }
        
        /// <summary>
        /// Joins the name onto WorkingDirectory\Uploads, normalizes both paths with GetFullPath,
        /// and requires the result to start with the Uploads path plus a trailing separator,
        /// ignoring case. For example, ..\x.zip resolves to the working directory and fails, while
        /// sub\x.zip passes. The trailing separator stops a sibling folder such as Uploads2 from
        /// matching. The joined path is returned without normalization.
        /// </summary>
        private string GetUploadedFilePath(string fileName) {
            string uploadsPath = string.Format("{0}\\Uploads", ClientEnvironment.WorkingDirectory);
            string filePath = string.Format("{0}\\{1}", uploadsPath, fileName);
            string basePath = System.IO.Path.GetFullPath(uploadsPath).TrimEnd(System.IO.Path.DirectorySeparatorChar) + System.IO.Path.DirectorySeparatorChar;
            if (!System.IO.Path.GetFullPath(filePath).StartsWith(basePath, StringComparison.OrdinalIgnoreCase)) {
                throw new HttpException(400, "Invalid file name.");
            }
            return filePath;
        }
    }
}
