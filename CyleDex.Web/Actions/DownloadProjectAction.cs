/*
 * Empty action type that the download project feature set is registered against.
 */
namespace CyleDex.Web.Actions {
    
    public class DownloadProjectAction : ProspectDirector.Web.Plugins.Actions.Action {
        
        public DownloadProjectAction() {
        }
    }
}
