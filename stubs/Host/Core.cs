// Stand-in for the host platform's core services: exceptions, logging, sessions and
// transactions over the in-memory store, settings, property expansion and resources.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;
using HostStandIn;

namespace Jade.Core {
    public class CoreException : Exception {
        protected CoreException() {
        }

        public CoreException(string msg, params object[] args) : base(HostStore.Format(msg, args)) {
        }

        public CoreException(Exception innerEx, string msg, params object[] args) : base(HostStore.Format(msg, args), innerEx) {
        }
    }
}

namespace Jade.Core.Extensions {
    public static class StringExtensions {
        public static T ToEnum<T>(this string text, bool ignoreCase) where T : struct => (T)Enum.Parse(typeof(T), text, ignoreCase);
    }
}

namespace Jade.Core.Internals {
    public static class ResourceLoader {
        public static Stream GetStream(Type type, string name) => type.Assembly.GetManifestResourceStream(type, name);
    }

    // Expands ${name} references to defined properties, recursively.
    public class PropertyExpander {
        static readonly Regex Reference = new Regex(@"\$\{([^}]+)\}");
        readonly Dictionary<string, string> properties = new Dictionary<string, string>();

        public void Define(string name, string value) => properties[name] = value;

        public string Expand(string text) => Expand(text, new List<string>());

        string Expand(string text, List<string> chain) {
            if (text == null) return null;
            return Reference.Replace(text, m => {
                var name = m.Groups[1].Value;
                var path = chain.Concat(new[] { name }).ToList();
                if (chain.Contains(name)) throw new CircularReference(name, path);
                if (!properties.TryGetValue(name, out var value)) throw new UndefinedProperty(name, path);
                return Expand(value, path);
            });
        }

        public class Exception : System.Exception {
            protected Exception(string message, string name, List<string> path) : base(message) {
                Name = name;
                Path = string.Join(" -> ", path);
            }

            public string Name { get; }
            public string Path { get; }
        }

        public sealed class UndefinedProperty : Exception {
            public UndefinedProperty(string name, List<string> path) : base($"Undefined property: {name}", name, path) {
            }
        }

        public sealed class CircularReference : Exception {
            public CircularReference(string name, List<string> path) : base($"Circular reference: {string.Join(" -> ", path)}", name, path) {
            }
        }
    }
}

namespace Jade.Logging {
    public interface ILog {
        bool IsDebugEnabled { get; }
        void DebugFormat(string fmt, params object[] args);
        void Error(string message, Exception ex);
        void ErrorFormat(string fmt, params object[] args);
        void WarnFormat(string fmt, params object[] args);
    }

    // Writes warnings and errors to standard error; debug output when CYLEDEX_DEBUG is set.
    public static class LogManager {
        public static ILog GetLogger(Type type) => new ConsoleLog(type.Name);

        sealed class ConsoleLog : ILog {
            readonly string name;

            public ConsoleLog(string name) {
                this.name = name;
            }

            public bool IsDebugEnabled => Environment.GetEnvironmentVariable("CYLEDEX_DEBUG") != null;

            public void DebugFormat(string fmt, params object[] args) => Write("DEBUG", HostStore.Format(fmt, args));

            public void Error(string message, Exception ex) => Write("ERROR", message + " " + ex.Message);

            public void ErrorFormat(string fmt, params object[] args) => Write("ERROR", HostStore.Format(fmt, args));

            public void WarnFormat(string fmt, params object[] args) => Write("WARN", HostStore.Format(fmt, args));

            void Write(string level, string text) => Console.Error.WriteLine($"{level} {name}: {text}");
        }
    }
}

namespace Jade.Data {
    public sealed class CoreSession : IDisposable {
        public void Dispose() {
        }
    }

    // Writes go to the store at once; ending a transaction saves the store to its file.
    public sealed class CoreTransaction : IDisposable {
        public void Dispose() => HostStore.Save();
    }

    public static class CurrentSession {
        public static void Flush() {
        }
    }
}

namespace ProspectDirector.Core.Settings {
    public static class SystemSetting {
        public static string GetStringValue(string name) => HostStore.Data.Settings.TryGetValue(name, out var value) ? value : null;
    }
}
