// Base of the stand-in servers in stubs/ (linked into each server's project): an HttpListener on 127.0.0.1 at a
// given port, each request handled on the thread pool; an answer is a status with a JSON body, or bytes.
using System;
using System.IO;
using System.Net;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using Newtonsoft.Json.Linq;

namespace StandIns
{
    /// <summary>
    /// Start opens the listener and runs a background thread that accepts contexts until the
    /// listener stops. It passes each context to the subclass's Handle on the thread pool, and any
    /// exception escaping Handle becomes a 500 JSON error. Dispose stops the listener, then closes
    /// it.
    /// </summary>
    public abstract class StandInServer : IDisposable
    {
        private readonly HttpListener m_listener = new HttpListener();

        protected StandInServer(int port, string path = "")
        {
            Address = new Uri($"http://127.0.0.1:{port}/{path}");
            m_listener.Prefixes.Add(Address.ToString());
        }

        public Uri Address { get; }

        public void Start()
        {
            m_listener.Start();
            new Thread(Listen) { IsBackground = true }.Start();
        }

        public void Stop()
        {
            if (m_listener.IsListening)
            {
                m_listener.Stop();
            }
        }

        public void Dispose()
        {
            Stop();
            m_listener.Close();
        }

        protected abstract void Handle(HttpListenerContext context);

        private void Listen()
        {
            while (m_listener.IsListening)
            {
                HttpListenerContext context;
                try
                {
                    context = m_listener.GetContext();
                }
                catch (Exception) // stopped
                {
                    return;
                }
                Task.Run(() =>
                {
                    try
                    {
                        Handle(context);
                    }
                    catch (Exception e)
                    {
                        Write(context.Response, 500, new JObject { ["error_code"] = "internal", ["error_message"] = e.Message });
                    }
                });
            }
        }

        protected static string ReadBody(HttpListenerRequest request)
        {
            using (var reader = new StreamReader(request.InputStream, Encoding.UTF8))
            {
                return reader.ReadToEnd();
            }
        }

        protected static byte[] ReadBytes(HttpListenerRequest request)
        {
            using (var memory = new MemoryStream())
            {
                request.InputStream.CopyTo(memory);
                return memory.ToArray();
            }
        }

        protected static void Write(HttpListenerResponse response, int status, JToken answer)
        {
            Write(response, status, Encoding.UTF8.GetBytes(answer?.ToString() ?? string.Empty), "application/json; charset=utf-8");
        }

        protected static void Write(HttpListenerResponse response, int status, byte[] body, string contentType)
        {
            try
            {
                response.StatusCode = status;
                response.ContentType = contentType;
                response.ContentLength64 = body.Length;
                response.OutputStream.Write(body, 0, body.Length);
                response.Close();
            }
            catch (Exception) // the client went away
            {
            }
        }

        protected static JObject Error(string code, string message)
        {
            return new JObject { ["error_code"] = code, ["error_message"] = message };
        }
    }
}
