// Stand-in for the host platform's rules: a rule set from the store is a plain list of steps
// that set context values, add errors or alerts, prompt (with rollback) or redirect.
using System;
using System.Collections.Generic;
using System.Linq;
using HostStandIn;
using ProspectDirector.Core;
using ProspectDirector.Core.Rules;
using ProspectDirector.Services.Rules;

namespace ProspectDirector.Core.Rules {
    public sealed class EntityContextArgs {
        public EntityContextArgs(object sender) {
            Sender = sender;
        }

        public object Sender { get; }
        public int EntityID { get; set; }
        public IDictionary<string, object> Context { get; set; }
    }

    public sealed class EntityContext {
        readonly EntityContextArgs args;
        internal RulePrompt Prompt;
        internal string Redirect;

        public EntityContext(EntityContextArgs args) {
            this.args = args;
            Values = new ContextValueCollection(args.Context);
        }

        public string EventName { get; set; }
        public ContextValueCollection Values { get; }
        public List<string> Errors { get; } = new List<string>();
        public List<string> Alerts { get; } = new List<string>();
        public bool HasErrors => Errors.Count > 0;
        public bool HasAlerts => Alerts.Count > 0;

        public EntityBase GetTargetEntity(int index) => EntityBase.Load(args.EntityID);

        public RulePrompt GetPrompt() => Prompt;

        public string GetRedirect() => Redirect;

        // Values go back to the args' context, where the next rule set starts from.
        public void Flush() {
            foreach (var pair in Values) args.Context[pair.Key] = pair.Value;
        }
    }

    // What the rules changed on the entity since the state was taken.
    public sealed class EntityState {
        readonly EntityBase entity;
        readonly string name, description;

        public EntityState(EntityBase entity) {
            this.entity = entity;
            name = entity?.Name;
            description = entity?.Description;
        }

        public Dictionary<string, object> GetChanges() {
            var changes = new Dictionary<string, object>();
            if (entity == null) return changes;
            if (entity.Name != name) changes["Name"] = entity.Name;
            if (entity.Description != description) changes["Description"] = entity.Description;
            return changes;
        }
    }

    public sealed class RuleSet {
        public Guid Id { get; set; }
        public string ScriptName { get; set; }
        public List<RuleStep> Steps { get; set; } = new List<RuleStep>();

        public void Execute(EntityContext ctx) {
            foreach (var step in Steps) {
                if (step.Set != null) foreach (var pair in step.Set) ctx.Values[pair.Key] = pair.Value;
                if (step.Error != null) ctx.Errors.Add(step.Error);
                if (step.Alert != null) ctx.Alerts.Add(step.Alert);
                if (step.Prompt != null) ctx.Prompt = new RulePrompt { Message = step.Prompt, Rollback = step.Rollback };
                if (step.Redirect != null) ctx.Redirect = step.Redirect;
            }
        }
    }

    public sealed class RuleStep {
        public Dictionary<string, object> Set { get; set; }
        public string Error { get; set; }
        public string Alert { get; set; }
        public string Prompt { get; set; }
        public bool Rollback { get; set; }
        public string Redirect { get; set; }
    }
}

namespace Jade.Rules {
    public sealed class RuleSetCache {
        public static RuleSetCache Instance { get; } = new RuleSetCache();

        public RuleSet GetRuleSet(Guid id) =>
            HostStore.Data.RuleSets.FirstOrDefault(r => r.Id == id) ?? throw new KeyNotFoundException($"Rule set not found: {id}");
    }
}

namespace ProspectDirector.Services.Rules {
    public sealed class ContextValueCollection : Dictionary<string, object> {
        public ContextValueCollection(IDictionary<string, object> values) : base(values) {
        }

        public object GetValue(string name) => TryGetValue(name, out var value) ? value : null;
    }

    public sealed class RulePrompt {
        public string Message { get; set; }
        public bool Rollback { get; set; }
    }

    public sealed class ScriptErrors : List<string> {
        public ScriptErrors(IEnumerable<string> errors) : base(errors) {
        }
    }

    public sealed class ScriptAlerts : List<string> {
        public ScriptAlerts(IEnumerable<string> alerts) : base(alerts) {
        }
    }

    public sealed class ScriptResponse {
        public string EventName { get; set; }
        public ContextValueCollection Context { get; set; }
        public RulePrompt Prompt { get; set; }
        public string Redirect { get; set; }
        public ScriptErrors ScriptErrors { get; set; }
        public ScriptAlerts ScriptAlerts { get; set; }
        public Dictionary<string, object> EntityChanges { get; set; }
    }
}
