// Stand-in for the outside services that 007's InnovationCloud clients call, each under its own path:
// "auth0/userinfo" (the Auth0 sign-in's profile; sign-in is a plain stand-in: SignIn hands out the access
// token), "crowdcast/license" (the licence status; it always refuses) and "crowdcast/support/api/conversations/"
// (signed HS256 JWT with the user's id), "intercom/conversations", "intercom/events" and "intercom/users"
// (Basic authentication). Conversations, events and user data are kept in memory.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Security.Cryptography;
using System.Text;
using Newtonsoft.Json.Linq;
using StandIns;

namespace CloudStorageServer
{
    public class InnovationCloudServer : StandInServer
    {
        public class Conversation { public string UserId, Text; public bool Read; }

        private readonly object m_lock = new object();
        private readonly Dictionary<string, JObject> m_profiles = new Dictionary<string, JObject>();

        public InnovationCloudServer(int port) : base(port)
        {
        }

        /// <summary>The key the conversation tokens are signed with (base64url), as the client knows it.</summary>
        public string JwtSigningKey { get; set; } = "YOUR_JWT_SIGNING_KEY";

        public List<Conversation> Conversations { get; } = new List<Conversation>();
        /// <summary>The events and user data posted to Intercom, in order.</summary>
        public List<JObject> IntercomEvents { get; } = new List<JObject>();
        public Dictionary<string, JObject> IntercomUsers { get; } = new Dictionary<string, JObject>();

        /// <summary>The sign-in's part: an access token whose profile userinfo answers.</summary>
        public string SignIn(string email, string name)
        {
            lock (m_lock)
            {
                var token = Guid.NewGuid().ToString("N");
                m_profiles[token] = new JObject { ["sub"] = "auth0|" + token.Substring(0, 8), ["email"] = email, ["name"] = name };
                return token;
            }
        }

        protected override void Handle(HttpListenerContext context)
        {
            var request = context.Request;
            var path = request.Url.AbsolutePath.TrimEnd('/');
            var body = request.HttpMethod == "POST" ? ReadBody(request) : null;
            lock (m_lock)
            {
                switch (request.HttpMethod + " " + path)
                {
                    case "GET /auth0/userinfo":
                        // Only the access_token query parameter is read here, so a request that
                        // carries the token solely in an "Authorization: Bearer" header gets 401
                        // from this stub, whereas Auth0's userinfo endpoint also accepts the token
                        // from that header.
                        if (m_profiles.TryGetValue(request.QueryString["access_token"] ?? string.Empty, out var profile))
                        {
                            Write(context.Response, 200, profile);
                        }
                        else
                        {
                            Write(context.Response, 401, Error("unauthorized", "Unknown access token."));
                        }
                        return;
                    case "GET /crowdcast/license":
                        Write(context.Response, 200, new JObject { ["eligible"] = false, ["reason"] = "No licence for this installation." });
                        return;
                    case "GET /crowdcast/support/api/conversations":
                        var userEid = VerifyJwt(request.Headers["Authorization"]);
                        if (userEid == null)
                        {
                            Write(context.Response, 401, Error("unauthorized", "The token is missing, expired or wrongly signed."));
                        }
                        else
                        {
                            WriteConversations(context.Response, Conversations.Where(c => c.UserId == userEid));
                        }
                        return;
                }
                // Any text after "Basic " passes: the credentials are neither decoded nor
                // compared, whereas Intercom checks them and refuses wrong ones.
                if (!path.StartsWith("/intercom/") || request.Headers["Authorization"]?.StartsWith("Basic ") != true)
                {
                    Write(context.Response, path.StartsWith("/intercom/") ? 401 : 404, Error("not_found", "Unknown address or no credentials."));
                    return;
                }
                switch (request.HttpMethod + " " + path)
                {
                    case "GET /intercom/conversations":
                        var unreadOnly = request.QueryString["unread"] == "true";
                        WriteConversations(context.Response, Conversations.Where(c => c.UserId == request.QueryString["user_id"] && (!unreadOnly || !c.Read)));
                        return;
                    case "POST /intercom/events":
                        IntercomEvents.Add(JObject.Parse(body));
                        Write(context.Response, 202, new JObject());
                        return;
                    case "POST /intercom/users":
                        var user = JObject.Parse(body);
                        IntercomUsers[(string)user["user_id"]] = user;
                        Write(context.Response, 200, user);
                        return;
                    default:
                        Write(context.Response, 404, Error("not_found", "Unknown address."));
                        return;
                }
            }
        }

        /// <summary>404 when the user has none, as the clients expect.</summary>
        private static void WriteConversations(HttpListenerResponse response, IEnumerable<Conversation> conversations)
        {
            var list = conversations.ToList();
            Write(response, list.Count == 0 ? 404 : 200, new JObject
            {
                ["conversations"] = new JArray(list.Select(c => new JObject { ["user_id"] = c.UserId, ["body"] = c.Text, ["read"] = c.Read }))
            });
        }

        /// <summary>The userEid of a "Bearer" HS256 token that is signed with the key and not expired, else null.</summary>
        private string VerifyJwt(string authorization)
        {
            var parts = authorization?.StartsWith("Bearer ") == true ? authorization.Substring(7).Split('.') : new string[0];
            if (parts.Length != 3)
            {
                return null;
            }
            using (var hmac = new HMACSHA256(Base64UrlDecode(JwtSigningKey)))
            {
                var signature = hmac.ComputeHash(Encoding.ASCII.GetBytes(parts[0] + "." + parts[1]));
                if (!signature.SequenceEqual(Base64UrlDecode(parts[2])))
                {
                    return null;
                }
            }
            var payload = JObject.Parse(Encoding.UTF8.GetString(Base64UrlDecode(parts[1])));
            var expires = DateTimeOffset.FromUnixTimeSeconds((long)payload["exp"]);
            return expires > DateTimeOffset.UtcNow ? (string)payload["userEid"] : null;
        }

        private static byte[] Base64UrlDecode(string text)
        {
            var base64 = text.Replace('-', '+').Replace('_', '/');
            return Convert.FromBase64String(base64.PadRight(base64.Length + (4 - base64.Length % 4) % 4, '='));
        }
    }
}
