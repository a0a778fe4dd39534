// Stand-in for the host program, which is not to be had here: it loads the store and the
// plug-in (HostRuntime.Start) inside an ASP.NET application domain and serves the plug-in's
// controllers, and the host's own HostController, over HTTP on 127.0.0.1.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Threading;
using System.Web;
using System.Web.Hosting;
using System.Web.Mvc;
using System.Web.Routing;
using HostStandIn;

namespace Start {
    public static class Program {
        // Usage: Start.exe [port] [work folder]; defaults 8080 and stubs/work.
        public static void Main(string[] args) {
            int port = args.Length > 0 ? int.Parse(args[0]) : 8080;
            string work = Path.GetFullPath(args.Length > 1 ? args[1] : Path.Combine("stubs", "work"));
            string baseDir = AppDomain.CurrentDomain.BaseDirectory;
            string appDir = Path.Combine(work, "app");
            string data = Path.Combine(work, "host-data.json");
            Directory.CreateDirectory(Path.Combine(appDir, "bin"));
            Directory.CreateDirectory(Path.Combine(work, "Uploads"));
            // The data file is copied on first start, so runs never change the tracked one.
            if (!File.Exists(data)) File.Copy(Path.Combine(baseDir, "host-data.json"), data);
            foreach (var file in Directory.GetFiles(baseDir).Where(f => f.EndsWith(".dll") || f.EndsWith(".exe")))
                File.Copy(file, Path.Combine(appDir, "bin", Path.GetFileName(file)), true);
            File.WriteAllText(Path.Combine(appDir, "Web.config"),
                "<configuration><system.web><customErrors mode=\"Off\" /></system.web></configuration>");

            // Mono unloads the application domain when its bin folder or Web.config changes: start anew.
            for (bool first = true; ; first = false) {
                var host = (WebHost)ApplicationHost.CreateApplicationHost(typeof(WebHost), "/", appDir);
                host.Start(port, data, work);
                if (first) Console.WriteLine($"Listening on http://127.0.0.1:{port}/ (work folder {work})");
                while (IsAlive(host)) Thread.Sleep(1000);
            }
        }

        static bool IsAlive(WebHost host) {
            try {
                return host.IsListening;
            } catch (AppDomainUnloadedException) {
                return false;
            }
        }
    }

    // Lives in the ASP.NET application domain: owns the listener and hands requests to HttpRuntime.
    public sealed class WebHost : MarshalByRefObject {
        HttpListener listener;

        public override object InitializeLifetimeService() => null;

        public bool IsListening => listener.IsListening;

        public void Start(int port, string data, string work) {
            HostRuntime.Start(data, work);
            RouteTable.Routes.MapRoute("default", "{controller}/{action}");
            listener = new HttpListener();
            listener.Prefixes.Add($"http://127.0.0.1:{port}/");
            listener.Start();
            new Thread(Listen) { IsBackground = true }.Start();
        }

        void Listen() {
            try {
                while (listener.IsListening) {
                    var context = listener.GetContext();
                    ThreadPool.QueueUserWorkItem(_ => Handle(context));
                }
            } catch (HttpListenerException) {
                listener.Close();
            }
        }

        static void Handle(HttpListenerContext context) {
            var body = new MemoryStream();
            context.Request.InputStream.CopyTo(body);
            var request = new WorkerRequest(context, body.ToArray());
            HttpRuntime.ProcessRequest(request);
            request.Finish();
        }
    }

    sealed class WorkerRequest : SimpleWorkerRequest {
        readonly HttpListenerContext context;
        readonly byte[] body;
        readonly string path;
        readonly MemoryStream output = new MemoryStream();
        readonly List<KeyValuePair<string, string>> headers = new List<KeyValuePair<string, string>>();
        readonly ManualResetEventSlim ended = new ManualResetEventSlim();
        int status = 200;

        public WorkerRequest(HttpListenerContext context, byte[] body)
            : base(Uri.UnescapeDataString(context.Request.Url.AbsolutePath).TrimStart('/'), context.Request.Url.Query.TrimStart('?'), TextWriter.Null) {
            this.context = context;
            this.body = body;
            path = Uri.UnescapeDataString(context.Request.Url.AbsolutePath);
        }

        HttpListenerRequest Request => context.Request;

        public override string GetUriPath() => path;
        public override string GetFilePath() => path;
        public override string GetPathInfo() => "";
        public override string GetRawUrl() => Request.RawUrl;
        public override string GetHttpVerbName() => Request.HttpMethod;
        // With HTTP/1.1 Mono would chunk the body itself; the listener frames the response.
        public override string GetHttpVersion() => "HTTP/1.0";
        public override string GetLocalAddress() => Request.LocalEndPoint.Address.ToString();
        public override int GetLocalPort() => Request.LocalEndPoint.Port;
        public override string GetRemoteAddress() => Request.RemoteEndPoint.Address.ToString();
        public override int GetRemotePort() => Request.RemoteEndPoint.Port;
        public override string GetServerName() => Request.Url.Host;
        public override string GetKnownRequestHeader(int index) => Request.Headers[GetKnownRequestHeaderName(index)];
        public override string GetUnknownRequestHeader(string name) => Request.Headers[name];
        public override string[][] GetUnknownRequestHeaders() =>
            Request.Headers.AllKeys.Where(k => GetKnownRequestHeaderIndex(k) < 0).Select(k => new[] { k, Request.Headers[k] }).ToArray();
        public override byte[] GetPreloadedEntityBody() => body;
        public override int GetPreloadedEntityBodyLength() => body.Length;
        public override int GetTotalEntityBodyLength() => body.Length;
        public override bool IsEntireEntityBodyIsPreloaded() => true;
        public override int ReadEntityBody(byte[] buffer, int size) => 0;
        public override void SendStatus(int statusCode, string statusDescription) => status = statusCode;
        public override void SendKnownResponseHeader(int index, string value) => SendUnknownResponseHeader(GetKnownResponseHeaderName(index), value);
        public override void SendUnknownResponseHeader(string name, string value) => headers.Add(new KeyValuePair<string, string>(name, value));
        public override void SendResponseFromMemory(byte[] data, int length) => output.Write(data, 0, length);
        public override void FlushResponse(bool finalFlush) { }
        public override void EndOfRequest() => ended.Set();

        public override void SendResponseFromFile(string filename, long offset, long length) {
            var data = File.ReadAllBytes(filename);
            output.Write(data, (int)offset, length < 0 ? data.Length - (int)offset : (int)length);
        }

        public void Finish() {
            ended.Wait();
            var response = context.Response;
            response.StatusCode = status;
            foreach (var header in headers) {
                switch (header.Key.ToLowerInvariant()) {
                    case "content-length": case "transfer-encoding": case "connection": case "keep-alive": case "date": case "server":
                        break; // The listener sets these.
                    case "content-type":
                        response.ContentType = header.Value;
                        break;
                    default:
                        response.Headers.Add(header.Key, header.Value);
                        break;
                }
            }
            response.ContentLength64 = output.Length;
            response.OutputStream.Write(output.GetBuffer(), 0, (int)output.Length);
            response.Close();
        }
    }
}
