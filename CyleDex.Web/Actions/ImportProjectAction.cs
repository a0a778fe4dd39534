/*
 * Empty action type that the import project feature set is registered against.
 */
namespace CyleDex.Web.Actions {
    
    public class ImportProjectAction : ProspectDirector.Web.Plugins.Actions.Action {
        
        public ImportProjectAction() {
        }
    }
}
