// Stand-in for the host platform's tasks: a task runs its callback, keeps its messages, steps
// and action text, and its status can be read back by id.
using System;
using System.Collections.Generic;
using HostStandIn;
using Jade.Services.Tasks;
using Newtonsoft.Json;

namespace Jade.Services.Tasks {
    public enum TaskMessageLevel {
        Info,
        Warning,
        Error
    }

    public sealed class TaskDTO {
        public TaskDTO(Guid taskID) {
            TaskID = taskID;
        }

        public Guid TaskID { get; }
    }

    public sealed class TaskMessageDTO {
        public TaskMessageDTO(TaskMessageLevel level, string fmt, params object[] args) {
            Level = level;
            Message = HostStore.Format(fmt, args);
        }

        public TaskMessageLevel Level { get; }
        public string Message { get; }
        public List<TaskMessageDTO> Lines { get; } = new List<TaskMessageDTO>();

        public void AddInfo(string fmt, params object[] args) => Lines.Add(new TaskMessageDTO(TaskMessageLevel.Info, fmt, args));

        public void AddWarn(string fmt, params object[] args) => Lines.Add(new TaskMessageDTO(TaskMessageLevel.Warning, fmt, args));
    }

    public sealed class TaskStatusDTO {
        public Guid TaskID { get; set; }
        public bool Complete { get; set; }
        public bool Failed { get; set; }
        public string Action { get; set; }
        public int Step { get; set; }
        public int Steps { get; set; }
        public List<TaskMessageDTO> Messages { get; set; }
        public Dictionary<string, string> Tags { get; } = new Dictionary<string, string>();
    }
}

namespace Jade.Server.Services.Tasks {
    public abstract class ServiceTask {
        static readonly Dictionary<Guid, ServiceTask> Tasks = new Dictionary<Guid, ServiceTask>();
        readonly List<TaskMessageDTO> messages = new List<TaskMessageDTO>();
        bool complete;
        int step, steps;
        string action;

        public Guid Id { get; } = Guid.NewGuid();
        public bool Failed { get; set; }

        // Runs the callback at once; an exception that escapes it fails the task with its message.
        public void RunTask(Action<object> callback, object state) {
            lock (Tasks) Tasks[Id] = this;
            try {
                callback(state);
            } catch (Exception ex) {
                AddError(ex.Message);
                Failed = true;
            }
            complete = !Failed;
        }

        public static TaskStatusDTO GetStatus(Guid id) {
            ServiceTask task;
            lock (Tasks) Tasks.TryGetValue(id, out task);
            if (task == null) return null;
            var status = new TaskStatusDTO {
                TaskID = id,
                Complete = task.complete,
                Failed = task.Failed,
                Action = task.action,
                Step = task.step,
                Steps = task.steps,
                Messages = task.messages
            };
            task.OnTaskStatus(status);
            return status;
        }

        protected virtual void OnTaskStatus(TaskStatusDTO status) {
        }

        protected string ToJSON(object value) => JsonConvert.SerializeObject(value);

        public void AddSteps(int count) => steps += count;

        public void NextStep(int count) => step += count;

        public void SetAction(string fmt, params object[] args) => action = HostStore.Format(fmt, args);

        public void AddInfo(string fmt, params object[] args) => AddMessage(new TaskMessageDTO(TaskMessageLevel.Info, fmt, args));

        public void AddWarn(string fmt, params object[] args) => AddMessage(new TaskMessageDTO(TaskMessageLevel.Warning, fmt, args));

        public void AddError(string fmt, params object[] args) => AddMessage(CreateError(fmt, args));

        public TaskMessageDTO CreateError(string fmt, params object[] args) => new TaskMessageDTO(TaskMessageLevel.Error, fmt, args);

        public void AddMessage(TaskMessageDTO msg) => messages.Add(msg);
    }
}
