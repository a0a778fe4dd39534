/*
 * Editable settings for the import project action, stored as six positional action parameters.
 * Entity ID is under Data, the two rule scripts and the refresh flag are under Behavior, and the
 * folder and document type are under Storage. Each rule script uses one slot for two things: the
 * script ID as the parameter value and its display name as the parameter label. Slots 0 to 5 hold
 * the entity, folder, document type, before script, after script and refresh. Load and Save must
 * agree on these indexes.
 */
namespace CyleDex.Web.Features {
    using System;
    using System.Linq;
    
    using Jade.Client;
    
    using ProspectDirector.Web;
    using Module = ProspectDirector.Web.Plugins;
    using Features = ProspectDirector.Web.UI.FeatureSets;
    using FeatureEditors = ProspectDirector.Web.UI.FeatureSets;
    
    
    /// <summary>
    /// Actions set features for specifying import configuration.
    /// </summary>
    public class ImportProjectFeature : Module.Actions.ActionFeature<CyleDex.Web.Actions.ImportProjectAction> {
        
        /// <summary>
        /// The target entity ID or a data tag such as [[~/id]], stored in slot 0.
        /// </summary>
        private string _EntityId;
        
        /// <summary>
        /// The before script's ID. Its display name is kept in _BeforeRuleScriptName, and both
        /// share slot 3.
        /// </summary>
        private string _BeforeRuleScript;
        
        private string _BeforeRuleScriptName;
        
        /// <summary>
        /// The after script's ID. Its display name is kept in _AfterRuleScriptName, and both share
        /// slot 4.
        /// </summary>
        private string _AfterRuleScript;
        
        private string _AfterRuleScriptName;
        
        /// <summary>
        /// The only setting that is not a string. It is stored in slot 5 and read back with the
        /// bool type argument.
        /// </summary>
        private bool _Refresh;
        
        /// <summary>
        /// Stored in slot 1. Unlike EntityId, it has no Required modifier and gets no default in
        /// Load, so it stays null when unset.
        /// </summary>
        private string _FolderId;
        
        /// <summary>
        /// Stored in slot 2. It also stays null when unset, because Load applies no fallback.
        /// </summary>
        private string _DocumentType;
        
        public ImportProjectFeature(Features.TargetContext context) : 
                base(context) {
        }
        
        /// <summary>
        /// Gets/sets the ID of the entity that is the target of the import. Supports data tags (e.g., [[~/id]]).
        /// </summary>
        [FeatureEditors.Editors.Modifiers.Order(1)]
        [FeatureEditors.Editors.Modifiers.Category("Data")]
        [FeatureEditors.Editors.Modifiers.Label("Entity ID", "The ID of the entity that is the target of the import. Supports data tags (e.g., [[~/id]]).")]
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
        
        /// <summary>
        /// Gets/sets the Before Script rule script ID.
        /// </summary>
        [FeatureEditors.Editors.Modifiers.Order(1)]
        [FeatureEditors.Editors.Modifiers.Category("Behavior")]
        [FeatureEditors.Editors.Modifiers.Label("Before Script", "The name of the rule script to be executed before the workbook is imported.")]
        [FeatureEditors.Editors.RuleScriptSelectorEditor("BeforeRuleScriptName", null)]
        public string BeforeRuleScript {
            get {
                return this._BeforeRuleScript;
            }
            set {
                this._BeforeRuleScript = value;
            }
        }
        
        /// <summary>
        /// Gets/sets the Before Script rule script name.
        /// </summary>
        public string BeforeRuleScriptName {
            get {
                return this._BeforeRuleScriptName;
            }
            set {
                this._BeforeRuleScriptName = value;
            }
        }
        
        /// <summary>
        /// Gets/sets the After Script rule script ID.
        /// </summary>
        [FeatureEditors.Editors.Modifiers.Order(2)]
        [FeatureEditors.Editors.Modifiers.Category("Behavior")]
        [FeatureEditors.Editors.Modifiers.Label("After Script", "The name of the rule script to be executed after the workbook is imported.")]
        [FeatureEditors.Editors.RuleScriptSelectorEditor("AfterRuleScriptName", null)]
        public string AfterRuleScript {
            get {
                return this._AfterRuleScript;
            }
            set {
                this._AfterRuleScript = value;
            }
        }
        
        /// <summary>
        /// Gets/sets the After Script rule script name.
        /// </summary>
        public string AfterRuleScriptName {
            get {
                return this._AfterRuleScriptName;
            }
            set {
                this._AfterRuleScriptName = value;
            }
        }
        
        /// <summary>
        /// Gets/sets whether or not a refresh should be called if the import is completed.
        /// </summary>
        [FeatureEditors.Editors.Modifiers.Order(3)]
        [FeatureEditors.Editors.Modifiers.Category("Behavior")]
        [FeatureEditors.Editors.Modifiers.Label("Refresh", "Set to true if the canvas should be refreshed after the import completes.")]
        [FeatureEditors.Editors.BooleanEditor()]
        public bool Refresh {
            get {
                return this._Refresh;
            }
            set {
                this._Refresh = value;
            }
        }
        
        /// <summary>
        /// Gets/sets the Custom ID of the folder into which a copy of the imported file will be stored.
        /// </summary>
        [FeatureEditors.Editors.Modifiers.Order(1)]
        [FeatureEditors.Editors.StringEditor()]
        [FeatureEditors.Editors.Modifiers.Label("Folder ID", "The Custom ID of the folder into which a copy of the imported file will be stored. If no value is provided a copy will not be made.")]
        [FeatureEditors.Editors.Modifiers.Category("Storage")]
        public string FolderId {
            get {
                return this._FolderId;
            }
            set {
                this._FolderId = value;
            }
        }
        
        /// <summary>
        /// Gets/sets the Custom ID of the Document Type to assign to the copied import file.
        /// </summary>
        [FeatureEditors.Editors.Modifiers.Order(2)]
        [FeatureEditors.Editors.Modifiers.Category("Storage")]
        [FeatureEditors.Editors.Modifiers.Label("Document Type", "The Custom ID of the Document Type to assign to the copied import file. If no value is provided the default document type will be assigned.")]
        [FeatureEditors.Editors.StringEditor()]
        public string DocumentType {
            get {
                return this._DocumentType;
            }
            set {
                this._DocumentType = value;
            }
        }
        
        /// <summary>
        /// Reads every setting by slot index. Only EntityId gets a fallback ([[~/id]] when slot 0
        /// is null); the other string settings keep whatever the slot returns.
        /// </summary>
        public override void Load() {
            this.EntityId = this.GetParameterValue<string>(0) ?? "[[~/id]]";
            this.FolderId = this.GetParameterValue<string>(1);
            this.DocumentType = this.GetParameterValue<string>(2);
            this.BeforeRuleScript = this.GetParameterValue<string>(3);
            // The label on slot 3 fills BeforeRuleScriptName, which the selector editor on
            // BeforeRuleScript names in its attribute, so the chosen script's name can be shown.
            this.BeforeRuleScriptName = this.GetParameterLabel(3);
            this.AfterRuleScript = this.GetParameterValue<string>(4);
            // Same pairing as slot 3, for the after script: value to the ID property, label to the
            // name property.
            this.AfterRuleScriptName = this.GetParameterLabel(4);
            // Read as bool, matching the bool that Save writes to slot 5.
            this.Refresh = this.GetParameterValue<bool>(5);
        }
        
        /// <summary>
        /// Writes each property back to the slot Load reads it from. Changing an index in only one
        /// of the two methods would move settings into the wrong properties on the next load.
        /// </summary>
        public override void Save() {
            this.SetParameterValue(0, this.EntityId);
            this.SetParameterValue(1, this.FolderId);
            this.SetParameterValue(2, this.DocumentType);
            this.SetParameterValue(3, this.BeforeRuleScript);
            // The label goes to slot 3, the same slot as the script ID just written, so the ID and
            // display name of the before script stay together.
            this.SetParameterLabel(3, this.BeforeRuleScriptName);
            this.SetParameterValue(4, this.AfterRuleScript);
            // Same pairing for the after script on slot 4.
            this.SetParameterLabel(4, this.AfterRuleScriptName);
            this.SetParameterValue(5, this.Refresh);
        }
    }
}
