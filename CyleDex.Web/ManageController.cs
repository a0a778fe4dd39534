/*
 * Provides translation management endpoints backed by the manage service: export as a file
 * download, listing as JSON, and import from an uploaded package. Each action creates a new
 * service client, throws through RuleViolationManager when the response has an error, and only
 * then reads response.Data. The import runs as a task whose ID is returned. The package is found
 * through the same Uploads folder containment check that MainController uses.
 */
namespace CyleDex.Web {
    using System.Web;
    using System.Web.Mvc;
    
    using Jade.Services;
    using Jade.Client.Environment;
    using Jade.Client.Tasks;
    
    using ProspectDirector.Web;
    using Module = ProspectDirector.Web.Plugins;
    
    using Manage = CyleDex.Services.Manage;
    
    public class ManageController : Module.PluginController {
        
        public ManageController() {
        }
        
        [HttpGet()]
        public ActionResult DownloadTranslations() {
            // The export request is sent with none of its properties set.
            Manage.ExportRequest request = new Manage.ExportRequest();
            ServiceResponse<Manage.ExportDTO> response = ((Manage.IManageService)new Manage.ManageServiceClient()).ExportTranslations(request);
            if (response.HasError) {
                RuleViolationManager.Throw(response.Error);
            }
            // Generic binary content type together with a file name, so the export is downloaded
            // rather than displayed.
            string contentType = "application/octet-stream";
            return this.File(response.Data.FilePath, contentType, response.Data.FileName);
        }
        
        [HttpGet()]
        public ActionResult GetTranslations() {
            ServiceResponse<Manage.TranslationCollection> response = ((Manage.IManageService)new Manage.ManageServiceClient()).ListTranslations();
            if (response.HasError) {
                RuleViolationManager.Throw(response.Error);
            }
            // The translation collection is serialized to JSON exactly as the service returns it.
            return this.JsonNet(response.Data);
        }
        
        [HttpPost()]
        public ActionResult SetTranslations(string packageID) {
            // packageID is used as a file name under Uploads; a name that resolves outside that
            // folder gets a 400 before the service is called.
            Manage.PackageDTO package = new Manage.PackageDTO();
            package.FilePath = this.GetUploadedFilePath(packageID);
            ServiceResponse<Jade.Services.Tasks.TaskDTO> response = ((Manage.IManageService)new Manage.ManageServiceClient()).ImportTranslations(package);
            if (response.HasError) {
                RuleViolationManager.Throw(response.Error);
            }
            // Returns only the task ID, which the client uses to follow the import.
            return this.JsonNet(new TaskStart(response.Data.TaskID));
        }
        
        /// <summary>
        /// The normalized path must start with the Uploads path plus a separator, ignoring case.
        /// For example, a\..\..\x.zip resolves above Uploads and is rejected, while a\x.zip is
        /// accepted and returned unnormalized.
        /// </summary>
        private string GetUploadedFilePath(string fileName) {
            string uploadsPath = string.Format("{0}\\Uploads", ClientEnvironment.WorkingDirectory);
            string filePath = string.Format("{0}\\{1}", uploadsPath, fileName);
            string basePath = System.IO.Path.GetFullPath(uploadsPath).TrimEnd(System.IO.Path.DirectorySeparatorChar) + System.IO.Path.DirectorySeparatorChar;
            if (!System.IO.Path.GetFullPath(filePath).StartsWith(basePath, System.StringComparison.OrdinalIgnoreCase)) {
                throw new HttpException(400, "Invalid file name.");
            }
            return filePath;
        }
    }
}
