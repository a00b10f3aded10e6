// Stand-in for the Socket.IO (v2, Engine.IO 3) server that 007's RemoteSocketClient connects to. Mono's
// HttpListener cannot accept web sockets, so this server offers the Engine.IO polling transport only
// (no upgrade): "GET /socket.io/?EIO=3&transport=polling" opens a session, further GETs wait for packets,
// POSTs bring the client's packets. It answers pings, acknowledges an event that asks for it with the
// event's first argument, records the events it got and sends events of its own with Emit.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading;
using Newtonsoft.Json.Linq;
using StandIns;

namespace CloudStorageServer
{
    public class SocketIoServer : StandInServer
    {
        class Session
        {
            public readonly Queue<string> Outgoing = new Queue<string>();
            public bool Closed;
        }

        private readonly Dictionary<string, Session> m_sessions = new Dictionary<string, Session>();

        public SocketIoServer(int port) : base(port, "socket.io/")
        {
        }

        /// <summary>How long a polling GET waits for a packet before it answers with a no-op.</summary>
        public TimeSpan PollTimeout { get; set; } = TimeSpan.FromSeconds(10);

        /// <summary>The events the clients sent: name and arguments.</summary>
        public List<Tuple<string, JArray>> ReceivedEvents { get; } = new List<Tuple<string, JArray>>();

        public int ConnectedCount
        {
            get { lock (m_sessions) { return m_sessions.Values.Count(s => !s.Closed); } }
        }

        /// <summary>Sends an event with one argument to every connected client.</summary>
        public void Emit(string eventName, JToken argument)
        {
            Send("42" + new JArray(eventName, argument).ToString(Newtonsoft.Json.Formatting.None));
        }

        private void Send(string packet, Session only = null)
        {
            lock (m_sessions)
            {
                foreach (var session in m_sessions.Values.Where(s => !s.Closed && (only == null || s == only)))
                {
                    session.Outgoing.Enqueue(packet);
                }
                Monitor.PulseAll(m_sessions);
            }
        }

        protected override void Handle(HttpListenerContext context)
        {
            var request = context.Request;
            var sid = request.QueryString["sid"];
            if (request.QueryString["transport"] != "polling")
            {
                Write(context.Response, 400, Encoding.UTF8.GetBytes("Only the polling transport is served."), "text/plain");
                return;
            }
            Session session;
            lock (m_sessions)
            {
                if (sid == null)
                {
                    sid = Guid.NewGuid().ToString("N");
                    m_sessions[sid] = session = new Session();
                    var open = new JObject { ["sid"] = sid, ["upgrades"] = new JArray(), ["pingInterval"] = 25000, ["pingTimeout"] = 60000 };
                    Reply(context.Response, new[] { "0" + open.ToString(Newtonsoft.Json.Formatting.None), "40" });
                    return;
                }
                if (!m_sessions.TryGetValue(sid, out session) || session.Closed)
                {
                    Write(context.Response, 400, Encoding.UTF8.GetBytes("Unknown session."), "text/plain");
                    return;
                }
            }
            if (request.HttpMethod == "POST")
            {
                foreach (var packet in Decode(ReadBody(request)))
                {
                    Receive(session, packet);
                }
                Write(context.Response, 200, Encoding.UTF8.GetBytes("ok"), "text/html");
                return;
            }
            var packets = new List<string>();
            lock (m_sessions)
            {
                var until = DateTime.UtcNow + PollTimeout;
                while (session.Outgoing.Count == 0 && !session.Closed && DateTime.UtcNow < until)
                {
                    Monitor.Wait(m_sessions, until - DateTime.UtcNow);
                }
                while (session.Outgoing.Count > 0)
                {
                    packets.Add(session.Outgoing.Dequeue());
                }
            }
            Reply(context.Response, packets.Count > 0 ? packets.ToArray() : new[] { "6" });
        }

        /// <summary>
        /// Only pings, close packets and plain event packets are acted on here. Acknowledgements
        /// the client sends ("43…") and binary event packets are dropped without effect, unlike a
        /// Socket.IO server, which passes them on to the application.
        /// </summary>
        private void Receive(Session session, string packet)
        {
            if (packet == "2")
            {
                Send("3", session);
            }
            else if (packet == "1" || packet == "41")
            {
                lock (m_sessions)
                {
                    session.Closed = true;
                    Monitor.PulseAll(m_sessions);
                }
            }
            else if (packet.StartsWith("42"))
            {
                var match = Regex.Match(packet, @"^42(\d*)(\[.*)$", RegexOptions.Singleline);
                var data = JArray.Parse(match.Groups[2].Value);
                var arguments = new JArray(data.Skip(1));
                lock (ReceivedEvents)
                {
                    ReceivedEvents.Add(Tuple.Create((string)data[0], arguments));
                }
                // The acknowledgement always carries the event's first argument, whatever the
                // event is. A Socket.IO server instead answers with whatever the application's
                // handler passes to its callback.
                if (match.Groups[1].Value.Length > 0)
                {
                    Send("43" + match.Groups[1].Value + new JArray(arguments.FirstOrDefault()).ToString(Newtonsoft.Json.Formatting.None), session);
                }
            }
        }

        /// <summary>Engine.IO 3 text payload: "length:packet" for each packet.</summary>
        private static void Reply(HttpListenerResponse response, string[] packets)
        {
            var payload = string.Concat(packets.Select(p => p.Length + ":" + p));
            Write(response, 200, Encoding.UTF8.GetBytes(payload), "text/plain; charset=UTF-8");
        }

        private static IEnumerable<string> Decode(string payload)
        {
            for (int i = 0; i < payload.Length;)
            {
                int colon = payload.IndexOf(':', i);
                int length = int.Parse(payload.Substring(i, colon - i));
                yield return payload.Substring(colon + 1, length);
                i = colon + 1 + length;
            }
        }
    }
}
