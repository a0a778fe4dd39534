/*
 * Editable settings for the download project action: one required entity ID, shown under Data and
 * stored as action parameter slot 0. Load reads that slot and falls back to the data tag [[~/id]]
 * when it is null, and Save writes the value back to the same slot, so the two methods must keep
 * using the same index.
 */
namespace CyleDex.Web.Features {
    using System.Linq;
    
    using Jade.Client;
    
    using ProspectDirector.Web;
    using Module = ProspectDirector.Web.Plugins;
    using Features = ProspectDirector.Web.UI.FeatureSets;
    using FeatureEditors = ProspectDirector.Web.UI.FeatureSets;
    
    
    public class DownloadProjectFeature : Module.Actions.ActionFeature<CyleDex.Web.Actions.DownloadProjectAction> {
        
        private string _EntityId;
        
        public DownloadProjectFeature(Features.TargetContext context) : 
                base(context) {
        }
        
        /// <summary>
        /// Gets/sets the ID of the entity that is the target of the workbook download. Supports data tags (e.g., [[~/id]]).
        /// </summary>
        [FeatureEditors.Editors.Modifiers.Order(1)]
        [FeatureEditors.Editors.Modifiers.Category("Data")]
        [FeatureEditors.Editors.Modifiers.Label("Entity ID", "The ID of the entity that is the target of the workbook download. Supports data tags (e.g., [[~/id]]).")]
        [FeatureEditors.Editors.Modifiers.Required()]
        [FeatureEditors.Editors.StringEditor()]
        public string EntityId {
            get {
                return this._EntityId;
            }
            set {
                this._EntityId = value;
            }
        }
        
        public override void Load() {
            // A null slot, as on a newly added action, becomes [[~/id]]; an empty string is kept
            // as it is, because ?? replaces only null.
            this.EntityId = this.GetParameterValue<string>(0) ?? "[[~/id]]";
        }
        
        public override void Save() {
            this.SetParameterValue(0, this.EntityId);
        }
    }
}
