namespace CyleDex.Web {
    using ProspectDirector.Web.UI.FeatureSets;
    
    
    public class FeatureSetsRegistrar : FeatureSetRegistrar {
        
        public FeatureSetsRegistrar() {
        }
        
        public override void Register() {
            FeatureSetDefinition actionSet1 = Configuration.Current.RegisterFeatureSet<CyleDex.Web.Actions.DownloadProjectAction>(null);
            actionSet1.Modules.Add(new ProspectDirector.Web.UI.FeatureSets.Modules.CategoryOrder(new string[] {
                        "Data",
                        "Behavior"}));
            actionSet1.RegisterGroup("general", "General", new MicroEditorAssembler()).RegisterFeature<CyleDex.Web.Features.DownloadProjectFeature>();
            FeatureSetDefinition actionSet2 = Configuration.Current.RegisterFeatureSet<CyleDex.Web.Actions.ImportProjectAction>(null);
            actionSet2.Modules.Add(new ProspectDirector.Web.UI.FeatureSets.Modules.CategoryOrder(new string[] {
                        "Data",
                        "Behavior"}));
            actionSet2.RegisterGroup("general", "General", new MicroEditorAssembler()).RegisterFeature<CyleDex.Web.Features.ImportProjectFeature>();
        }
    }
}
