// Stand-in for the issue tracker that DebugLib.SendToJira posts to (a server that cannot be had
// here). It takes POST of an issue ({"fields": {...}}) with Basic authorization at the URL it is
// started with, on a loopback address, and answers a created issue with id, key and self, as the
// tracker's create call does. What it received is kept in Received and printed.
//
//   mono TrackerStandIn.exe http://127.0.0.1:8089/rest/api/2/issue/
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Text;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace TrackerStandIn
{
    public class Tracker : IDisposable
    {
        private readonly HttpListener listener = new HttpListener();
        private readonly string url;
        private int lastId = 10000;

        /// <summary>
        /// The "fields" object of every issue created, in the order received.
        /// </summary>
        public List<JObject> Received { get; } = new List<JObject>();

        public Tracker(string url)
        {
            this.url = url.EndsWith("/") ? url : url + "/";
            listener.Prefixes.Add(this.url);
        }

        public void Start()
        {
            listener.Start();
            listener.BeginGetContext(OnRequest, null);
        }

        public void Dispose()
        {
            listener.Close();
        }

        private void OnRequest(IAsyncResult result)
        {
            HttpListenerContext context;
            try
            {
                context = listener.EndGetContext(result);
                listener.BeginGetContext(OnRequest, null);
            }
            catch (Exception)
            {
                return;   // closed
            }
            int status;
            string answer;
            lock (Received)
            {
                status = Handle(context.Request, out answer);
            }
            byte[] bytes = Encoding.UTF8.GetBytes(answer);
            context.Response.StatusCode = status;
            context.Response.ContentType = "application/json";
            context.Response.ContentLength64 = bytes.Length;
            context.Response.OutputStream.Write(bytes, 0, bytes.Length);
            context.Response.Close();
        }

        private int Handle(HttpListenerRequest request, out string answer)
        {
            if (request.HttpMethod != "POST")
                return Error(405, "Only POST creates an issue.", out answer);
            string auth = request.Headers["Authorization"] ?? "";
            // Any Basic value that decodes to text with a colon after at least one character
            // passes here, unlike the real tracker, which checks the user and password.
            if (!auth.StartsWith("Basic ") || !DecodesToLogin(auth.Substring(6)))
                return Error(401, "Basic authorization required.", out answer);

            JObject fields;
            try
            {
                using (var reader = new StreamReader(request.InputStream, Encoding.UTF8))
                    fields = JObject.Parse(reader.ReadToEnd())["fields"] as JObject;
            }
            catch (JsonException)
            {
                return Error(400, "The body is no JSON.", out answer);
            }
            string key = (string)fields?.SelectToken("project.key");
            if (string.IsNullOrEmpty(key) || string.IsNullOrEmpty((string)fields["summary"]) || string.IsNullOrEmpty((string)fields.SelectToken("issuetype.name")))
                return Error(400, "project key, summary and issue type are required.", out answer);

            Received.Add(fields);
            int id = ++lastId;
            Console.WriteLine("{0}-{1}: {2}", key, Received.Count, fields["summary"]);
            answer = new JObject { ["id"] = id.ToString(), ["key"] = key + "-" + Received.Count, ["self"] = url + id }.ToString();
            return 201;
        }

        private static bool DecodesToLogin(string base64)
        {
            try
            {
                string login = Encoding.UTF8.GetString(Convert.FromBase64String(base64));
                return login.IndexOf(':') > 0;
            }
            catch (FormatException)
            {
                return false;
            }
        }

        private static int Error(int status, string message, out string answer)
        {
            answer = new JObject { ["errorMessages"] = new JArray(message) }.ToString();
            return status;
        }

        public static void Main(string[] args)
        {
            using (var tracker = new Tracker(args.Length > 0 ? args[0] : "http://127.0.0.1:8089/rest/api/2/issue/"))
            {
                tracker.Start();
                Console.WriteLine("Tracker stand-in listening; Enter stops it.");
                Console.ReadLine();
            }
        }
    }
}
