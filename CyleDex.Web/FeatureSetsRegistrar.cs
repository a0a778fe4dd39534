/*
 * Registers two feature sets, one for each action type, each holding a single "general" group with
 * one feature. Both are built in the same order: register the set on the current configuration,
 * add a module that orders categories as Data then Behavior, then register the group with a micro
 * editor assembler and attach that action's feature. The two sets share no instances, and each
 * gets its own assembler.
 */
namespace CyleDex.Web {
    using ProspectDirector.Web.UI.FeatureSets;
    
    
    public class FeatureSetsRegistrar : FeatureSetRegistrar {
        
        public FeatureSetsRegistrar() {
        }
        
        public override void Register() {
            FeatureSetDefinition downloadProjectSet = Configuration.Current.RegisterFeatureSet<CyleDex.Web.Actions.DownloadProjectAction>(null);
            downloadProjectSet.Modules.Add(new ProspectDirector.Web.UI.FeatureSets.Modules.CategoryOrder(new string[] {
                        "Data",
                        "Behavior"}));
            downloadProjectSet.RegisterGroup("general", "General", new MicroEditorAssembler()).RegisterFeature<CyleDex.Web.Features.DownloadProjectFeature>();
            FeatureSetDefinition importProjectSet = Configuration.Current.RegisterFeatureSet<CyleDex.Web.Actions.ImportProjectAction>(null);
            importProjectSet.Modules.Add(new ProspectDirector.Web.UI.FeatureSets.Modules.CategoryOrder(new string[] {
                        "Data",
                        "Behavior"}));
            importProjectSet.RegisterGroup("general", "General", new MicroEditorAssembler()).RegisterFeature<CyleDex.Web.Features.ImportProjectFeature>();
        }
    }
}
