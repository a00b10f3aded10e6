// Stand-in for the cloud's REST service under "/api/v1/" that 004 Elnerex.Cloud calls (me, status, logout,
// newtoken, subscription-verify, capture, capture-share, capture-team). It listens on 127.0.0.1 at the given
// port and keeps users, tokens, captures, share partners and teams in memory. Its licence answer always refuses.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using System.Text.RegularExpressions;
using Newtonsoft.Json.Linq;
using StandIns;

namespace CloudServer
{
    /// <summary>
    /// Answers each API request while holding the lock on m_users, which every store method also
    /// takes, and writes the response after releasing it; any exception becomes a 500 answer
    /// carrying its message. Handle matches the HTTP method plus the path after "/api/v1/". Every
    /// route except newtoken first needs a live "ID-Token" header, which leads through its IdToken
    /// to a user. AddUser and then SignIn must run before any request can pass. Expire and
    /// TokenLifetime can force a 401, while AddSharePartner and AddTeam set the rules that
    /// AddCapture checks before it files a parsed multipart body in Captures.
    /// </summary>
    public class CloudApiServer : StandInServer
    {
        public class User { public string Id, Username, Name, Email; }
        public class Team { public string Id, Name; public User Owner; public Dictionary<string, string> Members = new Dictionary<string, string>(); }
        public class Capture { public string OwnerId, UserId, TeamId; public byte[] File; public JObject Json; }
        class IdToken { public string UserId, RefreshToken; public DateTime Expires; }
        class Share { public User Sender, Recipient; public string Status, RequestKey; }

        private readonly List<User> m_users = new List<User>();
        private readonly Dictionary<string, string> m_refreshTokens = new Dictionary<string, string>();
        private readonly Dictionary<string, IdToken> m_idTokens = new Dictionary<string, IdToken>();
        private readonly List<Share> m_shares = new List<Share>();
        private readonly List<Team> m_teams = new List<Team>();
        private int m_nextId;

        public CloudApiServer(int port) : base(port)
        {
        }

        public TimeSpan TokenLifetime { get; set; } = TimeSpan.FromHours(1);
        /// <summary>Captures by id, as received.</summary>
        public Dictionary<string, Capture> Captures { get; } = new Dictionary<string, Capture>();

        public static void Main(string[] args)
        {
            using (var server = new CloudApiServer(args.Length > 0 ? int.Parse(args[0]) : 5080))
            {
                server.Start();
                var tokens = server.SignIn(server.AddUser("demo", "Demo User", "demo@example.com"));
                Console.WriteLine($"{server.Address}api/v1/  refresh token {tokens.RefreshToken}  id token {tokens.IdToken}");
                Console.WriteLine("Press Enter to stop.");
                Console.ReadLine();
            }
        }

        #region Store

        public User AddUser(string username, string name, string email)
        {
            lock (m_users)
            {
                var user = new User { Id = NewId(), Username = username, Name = name, Email = email };
                m_users.Add(user);
                return user;
            }
        }

        /// <summary>The sign-in service's part: hands out a refresh token and a first identity token.</summary>
        public (string RefreshToken, string IdToken) SignIn(User user)
        {
            lock (m_users)
            {
                string refreshToken = Guid.NewGuid().ToString("N");
                m_refreshTokens[refreshToken] = user.Id;
                return (refreshToken, IssueIdToken(refreshToken));
            }
        }

        public void Expire(string idToken)
        {
            lock (m_users)
            {
                m_idTokens[idToken].Expires = DateTime.MinValue;
            }
        }

        /// <summary>The sender may send captures to the recipient once the share is accepted.</summary>
        public void AddSharePartner(User sender, User recipient, string status = "accepted")
        {
            lock (m_users)
            {
                m_shares.Add(new Share { Sender = sender, Recipient = recipient, Status = status, RequestKey = Guid.NewGuid().ToString("N") });
            }
        }

        public Team AddTeam(string name, User owner)
        {
            lock (m_users)
            {
                var team = new Team { Id = NewId(), Name = name, Owner = owner };
                team.Members[owner.Id] = "accepted";
                m_teams.Add(team);
                return team;
            }
        }

        string NewId()
        {
            return (++m_nextId).ToString();
        }

        string IssueIdToken(string refreshToken)
        {
            string idToken = Guid.NewGuid().ToString("N");
            m_idTokens[idToken] = new IdToken { UserId = m_refreshTokens[refreshToken], RefreshToken = refreshToken, Expires = DateTime.UtcNow + TokenLifetime };
            return idToken;
        }

        #endregion Store

        #region Requests

        protected override void Handle(HttpListenerContext context)
        {
            try
            {
                int status;
                JObject answer;
                lock (m_users)
                {
                    status = Handle(context.Request, out answer);
                }
                Write(context.Response, status, answer);
            }
            catch (Exception e)
            {
                Write(context.Response, 500, new JObject { ["error"] = e.Message });
            }
        }

        int Handle(HttpListenerRequest request, out JObject answer)
        {
            answer = new JObject();
            string path = request.Url.AbsolutePath;
            if (!path.StartsWith("/api/v1/"))
            {
                return Error(404, "unknown endpoint", out answer);
            }
            string endPoint = request.HttpMethod + " " + path.Substring("/api/v1/".Length);

            if (endPoint == "POST newtoken")
            {
                string refreshToken = (string)ReadJson(request)["refresh_token"];
                if (refreshToken == null || !m_refreshTokens.ContainsKey(refreshToken))
                {
                    return Error(401, "invalid refresh token", out answer);
                }
                answer["id_token"] = IssueIdToken(refreshToken);
                return 200;
            }

            string auth = request.Headers["Authorization"] ?? string.Empty;
            IdToken token;
            if (!auth.StartsWith("ID-Token ") || !m_idTokens.TryGetValue(auth.Substring("ID-Token ".Length).Trim(), out token)
                || token.Expires < DateTime.UtcNow)
            {
                return Error(401, "missing, unknown or expired id token", out answer);
            }
            User user = m_users.First(u => u.Id == token.UserId);

            if (endPoint == "GET me")
            {
                answer = new JObject { ["id"] = user.Id, ["email"] = user.Email, ["name"] = user.Name, ["username"] = user.Username };
            }
            else if (endPoint == "GET status")
            {
                answer["status"] = "ok";
            }
            else if (endPoint == "POST logout")
            {
                string refreshToken = (string)ReadJson(request)["refresh_token"] ?? token.RefreshToken;
                if (m_refreshTokens.TryGetValue(refreshToken, out string owner) && owner == user.Id)
                {
                    m_refreshTokens.Remove(refreshToken);
                    foreach (var idToken in m_idTokens.Where(t => t.Value.RefreshToken == refreshToken).ToList())
                    {
                        m_idTokens.Remove(idToken.Key);
                    }
                }
            }
            else if (endPoint == "POST subscription-verify")
            {
                // The licence server refuses every product for every user.
                answer["productVersion"] = ReadJson(request)["productVersion"];
                answer["eligible"] = false;
            }
            else if (endPoint == "POST capture")
            {
                return AddCapture(request, user, out answer);
            }
            else if (endPoint.StartsWith("GET capture/"))
            {
                Captures.TryGetValue(endPoint.Substring("GET capture/".Length), out Capture capture);
                if (capture == null || !(capture.OwnerId == user.Id || capture.UserId == user.Id
                    || (capture.TeamId != null && IsMember(m_teams.First(t => t.Id == capture.TeamId), user))))
                {
                    return Error(404, "no such capture", out answer);
                }
                answer = capture.Json;
            }
            else if (endPoint == "GET capture-share")
            {
                answer["senders"] = new JArray(m_shares.Where(s => s.Recipient == user).Select(s => ShareJson(s, s.Sender)));
                answer["recipients"] = new JArray(m_shares.Where(s => s.Sender == user).Select(s => ShareJson(s, s.Recipient)));
            }
            else if (endPoint == "GET capture-team")
            {
                // "pending=true" adds the teams whose invitation this user has not accepted yet.
                bool withPending = request.QueryString["pending"] == "true";
                answer["teams"] = new JArray(m_teams.Where(t => t.Members.ContainsKey(user.Id) && (withPending || IsMember(t, user)))
                    .Select(t => new JObject
                    {
                        ["team_id"] = t.Id, ["name"] = t.Name, ["status"] = t.Members[user.Id],
                        ["owner_user_id"] = t.Owner.Id, ["owner_name"] = t.Owner.Name, ["owner_email"] = t.Owner.Email
                    }));
            }
            else
            {
                return Error(404, "unknown endpoint", out answer);
            }
            return 200;
        }

        int AddCapture(HttpListenerRequest request, User user, out JObject answer)
        {
            Dictionary<string, (string FileName, byte[] Data)> fields = ReadMultipart(request);
            string Field(string name) => fields.TryGetValue(name, out var field) ? Encoding.UTF8.GetString(field.Data) : null;

            var capture = new Capture { OwnerId = user.Id, UserId = Field("user_id"), TeamId = Field("team_id") };
            if (capture.UserId != null && !m_shares.Any(s => s.Sender == user && s.Recipient.Id == capture.UserId && s.Status == "accepted"))
            {
                return Error(403, "the user is no accepted share recipient", out answer);
            }
            if (capture.TeamId != null && !m_teams.Any(t => t.Id == capture.TeamId && IsMember(t, user)))
            {
                return Error(403, "not a member of the team", out answer);
            }
            fields.TryGetValue("attachment", out var attachment);
            capture.File = attachment.Data;
            capture.Json = new JObject
            {
                ["id"] = NewId(), ["type"] = Field("type"), ["source"] = Field("source"), ["text"] = Field("text"),
                ["note"] = Field("note"), ["link"] = Field("link"), ["attachment"] = attachment.FileName,
                ["created_at"] = DateTime.UtcNow
            };
            Captures[(string)capture.Json["id"]] = capture;
            answer = capture.Json;
            return 201;
        }

        static bool IsMember(Team team, User user)
        {
            return team.Members.TryGetValue(user.Id, out string status) && status == "accepted";
        }

        static JObject ShareJson(Share share, User partner)
        {
            return new JObject
            {
                ["user_id"] = partner.Id, ["name"] = partner.Name, ["email"] = partner.Email,
                ["status"] = share.Status, ["request_key"] = share.RequestKey
            };
        }

        static int Error(int status, string message, out JObject answer)
        {
            answer = new JObject { ["error"] = message };
            return status;
        }

        static JObject ReadJson(HttpListenerRequest request)
        {
            using (var reader = new StreamReader(request.InputStream, Encoding.UTF8))
            {
                string text = reader.ReadToEnd();
                return text.Length == 0 ? new JObject() : JObject.Parse(text);
            }
        }

        /// <summary>
        /// Splits a multipart/form-data body into its fields by name. Part headers are read as UTF-8, so a
        /// file name sent as raw UTF-8 bytes comes out whole.
        /// </summary>
        static Dictionary<string, (string FileName, byte[] Data)> ReadMultipart(HttpListenerRequest request)
        {
            var fields = new Dictionary<string, (string, byte[])>();
            string boundary = Regex.Match(request.ContentType ?? string.Empty, "boundary=\"?([^\";]+)").Groups[1].Value;
            var buffer = new MemoryStream();
            buffer.Write(new byte[] { 13, 10 }, 0, 2);
            request.InputStream.CopyTo(buffer);
            byte[] body = buffer.ToArray();
            byte[] delimiter = Encoding.ASCII.GetBytes("\r\n--" + boundary);

            int start = IndexOf(body, delimiter, 0);
            while (start >= 0 && boundary.Length > 0)
            {
                int partStart = start + delimiter.Length + 2; // past "\r\n" or the closing "--"
                int next = IndexOf(body, delimiter, partStart);
                int headerEnd = IndexOf(body, Encoding.ASCII.GetBytes("\r\n\r\n"), partStart);
                if (next < 0 || headerEnd < 0 || headerEnd > next)
                {
                    break;
                }
                string headers = Encoding.UTF8.GetString(body, partStart, headerEnd - partStart);
                string name = Regex.Match(headers, "[;\\s]name=\"?([^\";\\r]+)").Groups[1].Value;
                Match fileName = Regex.Match(headers, "filename=\"?([^\";\\r]+)");
                fields[name] = (fileName.Success ? fileName.Groups[1].Value : null,
                    body.Skip(headerEnd + 4).Take(next - headerEnd - 4).ToArray());
                start = next;
            }
            return fields;
        }

        static int IndexOf(byte[] data, byte[] pattern, int from)
        {
            for (int i = from; i <= data.Length - pattern.Length; i++)
            {
                int j = 0;
                while (j < pattern.Length && data[i + j] == pattern[j])
                {
                    j++;
                }
                if (j == pattern.Length)
                {
                    return i;
                }
            }
            return -1;
        }

        #endregion Requests
    }
}
