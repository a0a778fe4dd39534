// Stand-in for the host platform's web layer: the plug-in controller base, rule violations as
// HTTP errors, the client environment, and the action designer's feature sets.
using System;
using System.Collections.Generic;
using System.Web;
using System.Web.Mvc;
using Jade.Services;
using Newtonsoft.Json;
using ProspectDirector.Web.UI.FeatureSets;

namespace Jade.Client.Environment {
    public static class ClientEnvironment {
        public static string WorkingDirectory { get; set; }
    }
}

namespace Jade.Client.Tasks {
    public sealed class TaskStart {
        public TaskStart(Guid taskID) {
            TaskID = taskID;
        }

        public Guid TaskID { get; }
    }
}

namespace ProspectDirector.Web {
    public static class RuleViolationManager {
        public static void Throw(ServiceError error) => throw new HttpException(400, error.Message);
    }
}

namespace ProspectDirector.Web.Plugins {
    public abstract class PluginController : Controller {
        protected ActionResult JsonNet(object data) => Content(JsonConvert.SerializeObject(data), "application/json");
    }
}

namespace ProspectDirector.Web.Plugins.Actions {
    public abstract class Action {
        public List<ActionParameter> Parameters { get; } = new List<ActionParameter>();

        internal ActionParameter GetParameter(int index) {
            while (Parameters.Count <= index) Parameters.Add(new ActionParameter());
            return Parameters[index];
        }
    }

    public sealed class ActionParameter {
        public object Value { get; set; }
        public string Label { get; set; }
    }

    // A feature edits its action's parameters: Load reads them, Save writes them.
    public abstract class ActionFeature<TAction> where TAction : Action {
        protected ActionFeature(TargetContext context) {
            Action = (TAction)context.Target;
        }

        [JsonIgnore]
        public TAction Action { get; }

        public abstract void Load();

        public abstract void Save();

        protected T GetParameterValue<T>(int index) {
            var value = Action.GetParameter(index).Value;
            return value == null ? default(T) : (T)Convert.ChangeType(value, typeof(T));
        }

        protected string GetParameterLabel(int index) => Action.GetParameter(index).Label;

        protected void SetParameterValue(int index, object value) => Action.GetParameter(index).Value = value;

        protected void SetParameterLabel(int index, string label) => Action.GetParameter(index).Label = label;
    }
}

namespace ProspectDirector.Web.UI.FeatureSets {
    public sealed class TargetContext {
        public TargetContext(object target) {
            Target = target;
        }

        public object Target { get; }
    }

    public abstract class FeatureSetRegistrar {
        public abstract void Register();
    }

    public sealed class Configuration {
        public static Configuration Current { get; set; } = new Configuration();

        public List<FeatureSetDefinition> FeatureSets { get; } = new List<FeatureSetDefinition>();

        public FeatureSetDefinition RegisterFeatureSet<TAction>(string name) where TAction : ProspectDirector.Web.Plugins.Actions.Action {
            var set = new FeatureSetDefinition(typeof(TAction), name ?? typeof(TAction).Name);
            FeatureSets.Add(set);
            return set;
        }
    }

    public sealed class FeatureSetDefinition {
        internal FeatureSetDefinition(Type actionType, string name) {
            ActionType = actionType;
            Name = name;
        }

        public Type ActionType { get; }
        public string Name { get; }
        public List<object> Modules { get; } = new List<object>();
        public List<FeatureGroup> Groups { get; } = new List<FeatureGroup>();

        public FeatureGroup RegisterGroup(string id, string name, MicroEditorAssembler assembler) {
            var group = new FeatureGroup(id, name);
            Groups.Add(group);
            return group;
        }
    }

    public sealed class FeatureGroup {
        internal FeatureGroup(string id, string name) {
            ID = id;
            Name = name;
        }

        public string ID { get; }
        public string Name { get; }
        public List<Type> Features { get; } = new List<Type>();

        public FeatureGroup RegisterFeature<TFeature>() {
            Features.Add(typeof(TFeature));
            return this;
        }
    }

    public sealed class MicroEditorAssembler {
    }
}

namespace ProspectDirector.Web.UI.FeatureSets.Modules {
    public sealed class CategoryOrder {
        public CategoryOrder(string[] categories) {
            Categories = categories;
        }

        public string[] Categories { get; }
    }
}

namespace ProspectDirector.Web.UI.FeatureSets.Editors {
    [AttributeUsage(AttributeTargets.Property)]
    public sealed class StringEditorAttribute : Attribute {
    }

    [AttributeUsage(AttributeTargets.Property)]
    public sealed class BooleanEditorAttribute : Attribute {
    }

    [AttributeUsage(AttributeTargets.Property)]
    public sealed class RuleScriptSelectorEditorAttribute : Attribute {
        public RuleScriptSelectorEditorAttribute(string nameProperty, string filter) {
            NameProperty = nameProperty;
        }

        public string NameProperty { get; }
    }
}

namespace ProspectDirector.Web.UI.FeatureSets.Editors.Modifiers {
    [AttributeUsage(AttributeTargets.Property)]
    public sealed class OrderAttribute : Attribute {
        public OrderAttribute(int order) {
            Order = order;
        }

        public int Order { get; }
    }

    [AttributeUsage(AttributeTargets.Property)]
    public sealed class CategoryAttribute : Attribute {
        public CategoryAttribute(string category) {
            Category = category;
        }

        public string Category { get; }
    }

    [AttributeUsage(AttributeTargets.Property)]
    public sealed class LabelAttribute : Attribute {
        public LabelAttribute(string label, string description) {
            Label = label;
            Description = description;
        }

        public string Label { get; }
        public string Description { get; }
    }

    [AttributeUsage(AttributeTargets.Property)]
    public sealed class RequiredAttribute : Attribute {
    }
}

namespace HostStandIn {
    using System.Linq;
    using Jade.Server.Licensing;
    using Jade.Server.Services.Tasks;
    using Newtonsoft.Json.Converters;

    // What the host shows beside the plug-in: a task's status, the products' licence properties
    // and the registered feature sets with the values each feature loads for a new action.
    public sealed class HostController : Controller {
        static ActionResult Json(object data) => new ContentResult {
            Content = JsonConvert.SerializeObject(data, Formatting.Indented, new StringEnumConverter()),
            ContentType = "application/json"
        };

        [HttpGet]
        public ActionResult Task(Guid id) => Json(ServiceTask.GetStatus(id) ?? throw new HttpException(404, $"Task not found: {id}"));

        [HttpGet]
        public ActionResult License() => Json(ProductRegistry.Products.Select(p => new { p.Name, Properties = p.GetProperties() }));

        [HttpGet]
        public ActionResult FeatureSets() => Json(Configuration.Current.FeatureSets.Select(set => new {
            Action = set.Name,
            Groups = set.Groups.Select(group => new {
                group.ID,
                group.Name,
                Features = group.Features.Select(type => {
                    var feature = HostRuntime.Create(type, new TargetContext(HostRuntime.Create(set.ActionType)));
                    type.GetMethod("Load").Invoke(feature, null);
                    return new { Feature = type.Name, Values = feature };
                })
            })
        }));
    }
}
