// Stand-in for a Jira Data Center site that 007's JiraDataClient (Elnerex.Wildcat.RestClient) calls: the OAuth 2
// endpoints under rest/oauth2/latest/ (authorize, token) and the REST API under rest/api/2/ (myself, serverInfo,
// field, project, filter, search, issue get/edit, transitions, user and group lists, attachment thumbnails), plus the
// icons its issues point to. It listens on 127.0.0.1 at the given port and keeps users, OAuth applications, tokens,
// projects, fields, filters, issues and groups in memory, seeded with a small demo site. Search understands a small
// JQL subset: clauses "field = value", "!=", "in (...)", "is EMPTY" and currentUser(), joined by AND.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using System.Text.RegularExpressions;
using System.Web;
using StandIns;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace JiraServer
{
    public class JiraApiServer : StandInServer
    {
        public class User { public string Key, Name, DisplayName, Email; public bool Active = true; }
        public class Issue { public string Id, Key; public JObject Fields = new JObject(); }
        public class Filter { public string Id, Name, Jql, OwnerKey; public List<string> Columns = new List<string>(); public HashSet<string> FavouriteOf = new HashSet<string>(); }
        public class Transition { public string Id, Name, ToStatusId; }
        private class Grant { public string UserKey, ClientId; public DateTime Expires; }
        private class Reply { public int Status = 200; public byte[] Body = new byte[0]; public string ContentType = "application/json"; public string Location; }

        // Fields the site can set on an issue (editmeta), with the JSON type of their value.
        private static readonly string[] c_editableFields = { "summary", "description", "priority", "assignee", "labels", "duedate", "customfield_10200" };

        private readonly object m_lock = new object();
        private readonly Dictionary<string, string> m_codes = new Dictionary<string, string>();
        private readonly Dictionary<string, Grant> m_accessTokens = new Dictionary<string, Grant>();
        private readonly Dictionary<string, Grant> m_refreshTokens = new Dictionary<string, Grant>();

        public JiraApiServer(int port) : base(port)
        {
            SeedDemoSite();
        }

        /// <summary>Requests answered, as "METHOD path?query", in order.</summary>
        public List<string> RequestLog { get; } = new List<string>();
        /// <summary>The user who signs in (and consents) on the authorization page.</summary>
        public string SignedInUserKey { get; set; } = "admin";
        public int TokenLifetimeSeconds { get; set; } = 3600;
        public int RefreshCount { get; private set; }
        /// <summary>OAuth applications (application links): client id to secret.</summary>
        public Dictionary<string, string> Applications { get; } = new Dictionary<string, string> { { "mm-client", "mm-secret" } };
        public List<User> Users { get; } = new List<User>();
        public List<JObject> Projects { get; } = new List<JObject>();
        public List<JObject> Fields { get; } = new List<JObject>();
        public List<JObject> Statuses { get; } = new List<JObject>();
        public List<JObject> Priorities { get; } = new List<JObject>();
        public List<Transition> Transitions { get; } = new List<Transition>();
        public List<Filter> Filters { get; } = new List<Filter>();
        public List<Issue> Issues { get; } = new List<Issue>();
        public Dictionary<string, List<string>> Groups { get; } = new Dictionary<string, List<string>>();
        public List<string> DefaultColumns { get; } = new List<string> { "issuekey", "summary", "status" };

        public static void Main(string[] args)
        {
            using (var server = new JiraApiServer(args.Length > 0 ? int.Parse(args[0]) : 5095))
            {
                server.Start();
                Console.WriteLine($"Jira stand-in at {server.Address} (application mm-client / mm-secret). Enter ends it.");
                Console.ReadLine();
            }
        }

        /// <summary>Withdraws every token, as an administrator revoking the application's access would.</summary>
        public void RevokeTokens()
        {
            lock (m_lock)
            {
                m_accessTokens.Clear();
                m_refreshTokens.Clear();
            }
        }

        public Issue FindIssue(string idOrKey)
        {
            lock (m_lock)
            {
                return Issues.FirstOrDefault(i => i.Id == idOrKey || string.Equals(i.Key, idOrKey, StringComparison.OrdinalIgnoreCase));
            }
        }

        private void SeedDemoSite()
        {
            Users.Add(new User { Key = "admin", Name = "admin", DisplayName = "Ada Admin", Email = "ada@example.test" });
            Users.Add(new User { Key = "bob", Name = "bob", DisplayName = "Bob Builder", Email = "bob@example.test" });
            Users.Add(new User { Key = "carol", Name = "carol", DisplayName = "Carol Former", Email = "carol@example.test", Active = false });
            Groups["jira-developers"] = new List<string> { "admin", "bob" };
            Projects.Add(new JObject { { "id", "10000" }, { "key", "DEMO" }, { "name", "Demo" } });
            foreach (var (id, name) in new[] { ("1", "To Do"), ("3", "In Progress"), ("10001", "Done") })
            {
                Statuses.Add(new JObject { { "id", id }, { "name", name }, { "iconUrl", Icon("status.png") } });
                Transitions.Add(new Transition { Id = (Transitions.Count * 10 + 11).ToString(), Name = name, ToStatusId = id });
            }
            foreach (var (id, name) in new[] { ("1", "Highest"), ("2", "High"), ("3", "Medium"), ("4", "Low"), ("5", "Lowest") })
            {
                Priorities.Add(new JObject { { "id", id }, { "name", name }, { "iconUrl", Icon("priorities/" + name.ToLowerInvariant() + ".svg") } });
            }
            foreach (var (id, name, type) in new[]
            {
                ("issuekey", "Key", (string)null), ("summary", "Summary", "string"), ("description", "Description", "string"),
                ("status", "Status", "status"), ("priority", "Priority", "priority"), ("issuetype", "Issue Type", "issuetype"),
                ("assignee", "Assignee", "user"), ("labels", "Labels", "array"), ("duedate", "Due date", "date"),
                ("created", "Created", "datetime"), ("comment", "Comment", "comments-page"), ("parent", "Parent", null),
                ("issuelinks", "Linked Issues", "array"), ("project", "Project", "project"),
                ("customfield_10100", "Epic Link", "any"), ("customfield_10200", "Start date", "date"),
            })
            {
                var field = new JObject { { "id", id }, { "key", id }, { "name", name }, { "custom", id.StartsWith("customfield_") }, { "navigable", true } };
                if (type != null)
                {
                    field["schema"] = new JObject { { "type", type } };
                }
                Fields.Add(field);
            }
            var epic = AddIssue("Website relaunch", "Epic", "3", "admin", "3");
            var story = AddIssue("Design the start page", "Story", "1", "bob", "2");
            story.Fields["customfield_10100"] = epic.Key;
            story.Fields["labels"] = new JArray("web", "design");
            story.Fields["duedate"] = "2031-03-15";
            story.Fields["customfield_10200"] = "2031-03-01";
            story.Fields["comment"] = new JObject { { "comments", new JArray(new JObject { { "author", "Ada Admin" }, { "body", "Use the new colours." }, { "created", "2031-02-01T10:00:00.000+0000" } }) } };
            var task = AddIssue("Draw the header", "Sub-task", "1", null, "3");
            task.Fields["parent"] = new JObject { { "id", story.Id }, { "key", story.Key } };
            var bug = AddIssue("Search page is blank", "Bug", "10001", "bob", "1");
            bug.Fields["issuelinks"] = new JArray(new JObject
            {
                { "id", "30000" },
                { "type", new JObject { { "name", "Blocks" }, { "inward", "is blocked by" }, { "outward", "blocks" } } },
                { "outwardIssue", new JObject { { "id", story.Id }, { "key", story.Key }, { "fields", new JObject { { "summary", story.Fields["summary"] } } } } },
            });
            Filters.Add(new Filter { Id = "10000", Name = "All demo issues", Jql = "project = DEMO ORDER BY key", OwnerKey = "admin", FavouriteOf = { "admin" }, Columns = { "issuekey", "summary", "status", "priority", "assignee", "duedate" } });
            Filters.Add(new Filter { Id = "10001", Name = "Open work of mine", Jql = "assignee = currentUser() AND status != Done", OwnerKey = "admin", FavouriteOf = { "admin" } });
            Filters.Add(new Filter { Id = "10002", Name = "Bob's bugs", Jql = "project = DEMO AND issuetype = Bug AND assignee in (bob)", OwnerKey = "bob" });
        }

        private Issue AddIssue(string summary, string type, string statusId, string assigneeKey, string priorityId)
        {
            var id = (10000 + Issues.Count + 1).ToString();
            var issue = new Issue { Id = id, Key = "DEMO-" + (Issues.Count + 1) };
            issue.Fields["summary"] = summary;
            issue.Fields["description"] = summary + ".";
            issue.Fields["issuetype"] = new JObject { { "id", type }, { "name", type }, { "iconUrl", Icon("types/" + type.ToLowerInvariant() + ".png") } };
            issue.Fields["status"] = Statuses.First(s => (string)s["id"] == statusId).DeepClone();
            issue.Fields["priority"] = Priorities.First(p => (string)p["id"] == priorityId).DeepClone();
            issue.Fields["assignee"] = assigneeKey == null ? JValue.CreateNull() : UserJson(Users.First(u => u.Key == assigneeKey));
            issue.Fields["labels"] = new JArray();
            issue.Fields["duedate"] = JValue.CreateNull();
            issue.Fields["customfield_10200"] = JValue.CreateNull();
            issue.Fields["created"] = "2031-01-0" + (Issues.Count + 1) + "T09:00:00.000+0000";
            issue.Fields["project"] = Projects[0].DeepClone();
            issue.Fields["comment"] = new JObject { { "comments", new JArray() } };
            Issues.Add(issue);
            return issue;
        }

        /// <summary>
        /// Every icon URL points back at this stub. Any PNG name under images/icons gets the same
        /// placeholder image, and any SVG name gets a square coloured from the name's hash. Jira
        /// serves the stored icon files instead, and answers 404 for a name it does not have.
        /// </summary>
        private string Icon(string path) => new Uri(Address, "images/icons/" + path).AbsoluteUri;

        private static JObject UserJson(User u) => new JObject
        {
            { "key", u.Key }, { "name", u.Name }, { "displayName", u.DisplayName }, { "emailAddress", u.Email }, { "active", u.Active },
        };

        protected override void Handle(HttpListenerContext context)
        {
            var request = context.Request;
            string body;
            using (var reader = new StreamReader(request.InputStream, Encoding.UTF8))
            {
                body = reader.ReadToEnd();
            }
            Reply reply;
            try
            {
                lock (m_lock)
                {
                    RequestLog.Add(request.HttpMethod + " " + request.Url.PathAndQuery);
                    reply = Route(request.HttpMethod, request.Url.AbsolutePath.TrimEnd('/'), HttpUtility.ParseQueryString(request.Url.Query), body, request.Headers["Authorization"]);
                }
            }
            catch (Exception e)
            {
                reply = Error(500, e.Message);
            }
            try
            {
                var response = context.Response;
                response.StatusCode = reply.Status;
                if (reply.Location != null)
                {
                    response.RedirectLocation = reply.Location;
                }
                response.ContentType = reply.ContentType;
                response.ContentLength64 = reply.Body.Length;
                response.OutputStream.Write(reply.Body, 0, reply.Body.Length);
                response.Close();
            }
            catch (Exception)
            {
                // The client went away.
            }
        }

        private Reply Route(string method, string path, System.Collections.Specialized.NameValueCollection query, string body, string authorization)
        {
            if (path.StartsWith("/images/icons/"))
            {
                return Image(path);
            }
            if (path.StartsWith("/rest/oauth2/latest/"))
            {
                return OAuth(method, path.Substring("/rest/oauth2/latest/".Length), query, body);
            }
            if (!path.StartsWith("/rest/api/2/"))
            {
                return Error(404, "Not found: " + path);
            }
            var user = Authenticate(authorization);
            if (user == null)
            {
                return Error(401, "You are not authenticated. Authentication required to perform this operation.");
            }
            var parts = path.Substring("/rest/api/2/".Length).Split('/');
            switch (method + " " + parts[0])
            {
                case "GET myself":
                    return Json(UserJson(user));
                case "GET serverInfo":
                    // The base URL comes from this stub's own address, but the version and
                    // deployment type are fixed. Jira reports those of the installed site.
                    return Json(new JObject { { "baseUrl", Address.AbsoluteUri.TrimEnd('/') }, { "version", "9.12.0" }, { "deploymentType", "Server" } });
                case "GET field":
                    return Json(new JArray(Fields));
                case "GET project":
                    return Json(new JArray(Projects));
                case "GET filter":
                    return FilterRequest(parts, user);
                case "GET user" when parts.Length > 1 && parts[1] == "columns":
                    return Json(Columns(DefaultColumns));
                case "GET user" when parts.Length > 1 && parts[1] == "search":
                    return Json(Page(Users.Where(u => query["username"] == "." || u.Name.Contains(query["username"] ?? "")).Select(UserJson), query));
                case "GET groups":
                    return Json(new JObject { { "total", Groups.Count }, { "groups", new JArray(Groups.Keys.Select(g => new JObject { { "name", g }, { "html", g } })) } });
                case "GET group" when parts.Length > 1 && parts[1] == "member":
                    if (!Groups.TryGetValue(query["groupname"] ?? "", out var members))
                    {
                        return Error(404, "The group does not exist.");
                    }
                    var values = Page(members.Select(k => UserJson(Users.First(u => u.Key == k))), query);
                    // The total is the group's full member count, and isLast is always true even
                    // when startAt and maxResults cut the list. On Jira, isLast is false while
                    // more members follow.
                    return Json(new JObject { { "values", values }, { "total", members.Count }, { "isLast", true } });
                case "POST search":
                    return Search(JObject.Parse(body), user);
                case "GET issue":
                    return GetIssue(parts[1], query);
                case "PUT issue":
                    return EditIssue(parts[1], JObject.Parse(body), user);
                case "POST issue" when parts.Length > 2 && parts[2] == "transitions":
                    return DoTransition(parts[1], JObject.Parse(body));
                case "GET attachment" when parts.Length > 2 && (parts[1] == "thumbnail" || parts[1] == "content"):
                    return Image("/images/icons/attachment-" + parts[2] + ".png");
            }
            return Error(404, "No such resource: " + method + " " + path);
        }

        private Reply OAuth(string method, string endpoint, System.Collections.Specialized.NameValueCollection query, string body)
        {
            if (method == "GET" && endpoint == "authorize")
            {
                var redirect = query["redirect_uri"] ?? "";
                var separator = redirect.Contains("?") ? "&" : "?";
                // Jira shows its login and consent page here. This stub grants the request at once
                // for SignedInUserKey and sends the browser straight back with a code. The
                // redirect_uri is never compared with an address registered for the application,
                // and an unknown client or wrong response_type is also redirected back, with an
                // error.
                if (!Applications.ContainsKey(query["client_id"] ?? "") || query["response_type"] != "code")
                {
                    return new Reply { Status = 302, Location = redirect + separator + "error=unauthorized_client&state=" + Uri.EscapeDataString(query["state"] ?? "") };
                }
                // The code carries only the client id and user key. It never expires, and the
                // token request below does not check a redirect_uri or a PKCE verifier. Under Jira
                // an authorization code is short-lived.
                var code = Guid.NewGuid().ToString("N");
                m_codes[code] = query["client_id"] + "\n" + SignedInUserKey;
                return new Reply { Status = 302, Location = redirect + separator + "code=" + code + "&state=" + Uri.EscapeDataString(query["state"] ?? "") };
            }
            if (method != "POST" || endpoint != "token")
            {
                return Error(404, "Not found");
            }
            var form = HttpUtility.ParseQueryString(body);
            var clientId = form["client_id"] ?? "";
            if (!Applications.TryGetValue(clientId, out var secret) || secret != form["client_secret"])
            {
                return OAuthError(401, "invalid_client", "The client is not known or its secret is wrong.");
            }
            string userKey;
            switch (form["grant_type"])
            {
                case "authorization_code":
                    if (!m_codes.TryGetValue(form["code"] ?? "", out var grant) || !grant.StartsWith(clientId + "\n"))
                    {
                        return OAuthError(400, "invalid_grant", "The authorization code is not valid.");
                    }
                    m_codes.Remove(form["code"]);
                    userKey = grant.Substring(clientId.Length + 1);
                    break;
                case "refresh_token":
                    if (!m_refreshTokens.TryGetValue(form["refresh_token"] ?? "", out var refresh) || refresh.ClientId != clientId)
                    {
                        return OAuthError(400, "invalid_grant", "The refresh token is not valid.");
                    }
                    m_refreshTokens.Remove(form["refresh_token"]);
                    userKey = refresh.UserKey;
                    RefreshCount++;
                    break;
                default:
                    return OAuthError(400, "unsupported_grant_type", "Grant type not supported.");
            }
            var accessToken = Guid.NewGuid().ToString("N");
            var refreshToken = Guid.NewGuid().ToString("N");
            m_accessTokens[accessToken] = new Grant { UserKey = userKey, ClientId = clientId, Expires = DateTime.UtcNow.AddSeconds(TokenLifetimeSeconds) };
            m_refreshTokens[refreshToken] = new Grant { UserKey = userKey, ClientId = clientId };
            return Json(new JObject { { "access_token", accessToken }, { "refresh_token", refreshToken }, { "token_type", "bearer" }, { "expires_in", TokenLifetimeSeconds } });
        }

        private User Authenticate(string authorization)
        {
            // Only a bearer access token issued by this stub's token endpoint signs a request in.
            // Jira Data Center also accepts other schemes such as Basic authentication, which get
            // 401 here.
            var token = authorization != null && authorization.StartsWith("Bearer ") ? authorization.Substring(7) : "";
            return m_accessTokens.TryGetValue(token, out var grant) && grant.Expires > DateTime.UtcNow ? Users.FirstOrDefault(u => u.Key == grant.UserKey) : null;
        }

        private Reply FilterRequest(string[] parts, User user)
        {
            if (parts.Length < 2)
            {
                return Error(404, "No filter id.");
            }
            if (parts[1] == "favourite")
            {
                return Json(new JArray(Filters.Where(f => f.FavouriteOf.Contains(user.Key)).Select(f => FilterJson(f, user))));
            }
            if (parts[1] == "my")
            {
                return Json(new JArray(Filters.Where(f => f.OwnerKey == user.Key).Select(f => FilterJson(f, user))));
            }
            var filter = Filters.FirstOrDefault(f => f.Id == parts[1]);
            if (filter == null)
            {
                return Error(404, $"The selected filter with id '{parts[1]}' does not exist.");
            }
            if (parts.Length > 2 && parts[2] == "columns")
            {
                return filter.Columns.Count == 0 ? Error(404, "The filter has no column configuration.") : Json(Columns(filter.Columns));
            }
            return Json(FilterJson(filter, user));
        }

        private JObject FilterJson(Filter f, User user) => new JObject
        {
            { "id", f.Id }, { "name", f.Name }, { "jql", f.Jql }, { "favourite", f.FavouriteOf.Contains(user.Key) },
            { "owner", UserJson(Users.First(u => u.Key == f.OwnerKey)) },
        };

        private JArray Columns(IEnumerable<string> fieldIds) =>
            new JArray(fieldIds.Select(id => new JObject { { "label", (string)Fields.First(f => (string)f["id"] == id)["name"] }, { "value", id } }));

        private static JArray Page(IEnumerable<JObject> items, System.Collections.Specialized.NameValueCollection query)
        {
            int.TryParse(query["startAt"], out var startAt);
            var maxResults = int.TryParse(query["maxResults"], out var max) ? max : 50;
            return new JArray(items.Skip(startAt).Take(maxResults));
        }

        private Reply Search(JObject request, User user)
        {
            List<Issue> matches;
            try
            {
                // Results are always ordered by numeric issue id, because Jql drops the ORDER BY
                // part. For example, "project = DEMO ORDER BY key DESC" still returns DEMO-1
                // first, whereas Jira sorts by the ORDER BY clause.
                matches = Issues.Where(Jql((string)request["jql"] ?? "", user)).OrderBy(i => int.Parse(i.Id)).ToList();
            }
            catch (FormatException e)
            {
                return Error(400, e.Message);
            }
            var startAt = (int?)request["startAt"] ?? 0;
            var maxResults = Math.Min((int?)request["maxResults"] ?? 50, 100);
            var fields = request["fields"]?.Select(f => (string)f).ToList();
            var expand = Expand(request["expand"]);
            var page = matches.Skip(startAt).Take(maxResults).Select(i => IssueJson(i, fields, expand)).ToList();
            return Json(new JObject
            {
                { "startAt", startAt }, { "maxResults", maxResults }, { "total", matches.Count },
                { "issues", new JArray(page) },
                { "names", Names(fields) },
            });
        }

        private static List<string> Expand(JToken expand)
        {
            var values = expand is JArray array ? array.Select(e => (string)e) : ((string)expand ?? "").Split(',');
            return values.Select(e => e.Trim()).Where(e => e.Length > 0).ToList();
        }

        private JObject Names(List<string> fields) =>
            new JObject(Fields.Where(f => IsRequested(fields, (string)f["id"])).Select(f => new JProperty((string)f["id"], f["name"])));

        private static bool IsRequested(List<string> fields, string id) =>
            fields == null || fields.Contains("*navigable") || fields.Contains("*all") || fields.Contains(id);

        private Reply GetIssue(string idOrKey, System.Collections.Specialized.NameValueCollection query)
        {
            var issue = FindIssue(idOrKey);
            if (issue == null)
            {
                return Error(404, "Issue Does Not Exist");
            }
            var fields = query["fields"]?.Split(',').ToList();
            var expand = Expand(query["expand"]);
            var json = IssueJson(issue, fields, expand);
            if (expand.Contains("names"))
            {
                json["names"] = Names(fields);
            }
            return Json(json);
        }

        private JObject IssueJson(Issue issue, List<string> fields, List<string> expand)
        {
            var json = new JObject { { "id", issue.Id }, { "key", issue.Key }, { "self", new Uri(Address, "rest/api/2/issue/" + issue.Id).AbsoluteUri } };
            var jFields = new JObject(issue.Fields.Properties().Where(p => IsRequested(fields, p.Name)).Select(p => new JProperty(p.Name, p.Value.DeepClone())));
            json["fields"] = jFields;
            if (expand.Contains("renderedFields"))
            {
                json["renderedFields"] = new JObject(jFields.Properties().Select(p => new JProperty(p.Name, Render(p.Name, p.Value))));
            }
            // The editable fields are the same fixed list for every issue and user, filtered only
            // by the requested fields. On Jira, editmeta follows the issue's edit screen and the
            // caller's permissions.
            if (expand.Contains("editmeta"))
            {
                var meta = new JObject();
                foreach (var id in c_editableFields.Where(id => IsRequested(fields, id)))
                {
                    var field = Fields.First(f => (string)f["id"] == id);
                    var entry = new JObject { { "required", id == "summary" }, { "schema", field["schema"] }, { "name", field["name"] }, { "key", id }, { "operations", new JArray("set") } };
                    if (id == "priority")
                    {
                        entry["allowedValues"] = new JArray(Priorities);
                    }
                    meta[id] = entry;
                }
                json["editmeta"] = new JObject { { "fields", meta } };
            }
            if (expand.Contains("transitions"))
            {
                var current = (string)issue.Fields["status"]["id"];
                // Every transition leading to a status other than the current one is offered, and
                // DoTransition accepts the same set. Jira offers only the transitions its workflow
                // defines from the current status.
                json["transitions"] = new JArray(Transitions.Where(t => t.ToStatusId != current).Select(t => new JObject
                {
                    { "id", t.Id }, { "name", t.Name }, { "to", Statuses.First(s => (string)s["id"] == t.ToStatusId).DeepClone() },
                }));
            }
            return json;
        }

        private static JToken Render(string id, JToken value)
        {
            if (value.Type == JTokenType.Null)
            {
                return JValue.CreateNull();
            }
            switch (id)
            {
                case "description":
                    return "<p>" + HttpUtility.HtmlEncode((string)value) + "</p>";
                case "duedate":
                case "customfield_10200":
                    return DateTime.ParseExact((string)value, "yyyy-MM-dd", CultureInfo.InvariantCulture).ToString("dd/MMM/yy", CultureInfo.InvariantCulture);
                default:
                    return value is JValue ? value.ToString() : (JToken)JValue.CreateNull();
            }
        }

        private Reply EditIssue(string idOrKey, JObject request, User user)
        {
            var issue = FindIssue(idOrKey);
            if (issue == null)
            {
                return Error(404, "Issue Does Not Exist");
            }
            var errors = new JObject();
            var changes = new List<Action>();
            foreach (var property in ((request["fields"] as JObject)?.Properties() ?? Enumerable.Empty<JProperty>())
                .Concat((request["update"] as JObject)?.Properties() ?? Enumerable.Empty<JProperty>()))
            {
                var id = property.Name;
                if (!c_editableFields.Contains(id))
                {
                    errors[id] = $"Field '{id}' cannot be set. It is not on the appropriate screen, or unknown.";
                    continue;
                }
                var value = property.Value;
                switch (id)
                {
                    case "summary":
                        if (string.IsNullOrWhiteSpace((string)value))
                        {
                            errors[id] = "You must specify a summary of the issue.";
                        }
                        else
                        {
                            changes.Add(() => issue.Fields[id] = value);
                        }
                        break;
                    case "priority":
                        var priority = Priorities.FirstOrDefault(p => value is JObject v && ((string)p["id"] == (string)v["id"] || (string)p["name"] == (string)v["name"]));
                        if (priority == null)
                        {
                            errors[id] = "The priority selected is invalid.";
                        }
                        else
                        {
                            changes.Add(() => issue.Fields[id] = priority.DeepClone());
                        }
                        break;
                    case "assignee":
                        var jUser = value as JObject;
                        var name = (string)jUser?["name"] ?? (string)jUser?["key"];
                        var assignee = name == null ? null : Users.FirstOrDefault(u => u.Name == name || u.Key == (string)jUser["key"]);
                        if (name != null && (assignee == null || !assignee.Active))
                        {
                            errors[id] = $"User '{name}' cannot be assigned issues.";
                        }
                        else
                        {
                            changes.Add(() => issue.Fields[id] = assignee == null ? JValue.CreateNull() : UserJson(assignee));
                        }
                        break;
                    case "labels":
                        // Only "add" and "remove" operations change labels here. An array of plain
                        // label strings sent under "fields", or a "set" operation under "update",
                        // leaves the labels as they were, whereas Jira replaces them with the
                        // given list.
                        changes.Add(() =>
                        {
                            var labels = ((JArray)issue.Fields[id]).Select(l => (string)l).ToList();
                            foreach (var operation in value is JArray ops ? ops.Children<JObject>() : Enumerable.Empty<JObject>())
                            {
                                var label = operation.Properties().First().Value;
                                var text = label is JObject o ? (string)o["name"] : (string)label;
                                if (operation["add"] != null) labels.Add(text);
                                if (operation["remove"] != null) labels.Remove(text);
                            }
                            issue.Fields[id] = new JArray(labels);
                        });
                        break;
                    case "duedate":
                    case "customfield_10200":
                        if (value.Type == JTokenType.Null)
                        {
                            changes.Add(() => issue.Fields[id] = JValue.CreateNull());
                        }
                        else if (DateTime.TryParse(value.Type == JTokenType.Date ? ((DateTime)value).ToString("s") : (string)value, CultureInfo.InvariantCulture, DateTimeStyles.None, out var date))
                        {
                            changes.Add(() => issue.Fields[id] = date.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture));
                        }
                        else
                        {
                            errors[id] = "Date value is invalid; use yyyy-MM-dd.";
                        }
                        break;
                    default:
                        changes.Add(() => issue.Fields[id] = value);
                        break;
                }
            }
            if (errors.HasValues)
            {
                return Json(new JObject { { "errorMessages", new JArray() }, { "errors", errors } }, 400);
            }
            changes.ForEach(c => c());
            return new Reply { Status = 204 };
        }

        private Reply DoTransition(string idOrKey, JObject request)
        {
            var issue = FindIssue(idOrKey);
            if (issue == null)
            {
                return Error(404, "Issue Does Not Exist");
            }
            var id = (string)request["transition"]?["id"];
            var transition = Transitions.FirstOrDefault(t => t.Id == id && t.ToStatusId != (string)issue.Fields["status"]["id"]);
            if (transition == null)
            {
                return Error(400, $"It seems that you have tried to perform a workflow operation ({id}) that is not valid for the current state of this issue ({issue.Key}).");
            }
            issue.Fields["status"] = Statuses.First(s => (string)s["id"] == transition.ToStatusId).DeepClone();
            return new Reply { Status = 204 };
        }

        /// <summary>
        /// The issues a JQL query selects: clauses joined by AND; ORDER BY is left to the caller.
        /// </summary>
        private Func<Issue, bool> Jql(string jql, User user)
        {
            // Only clauses joined by AND are understood. A clause's operator must be one of =, !=,
            // in, not in, is or is not, and its operand may be a value, a parenthesised list,
            // EMPTY or currentUser(). OR, NOT, parentheses around clauses and operators such as ~
            // or < make the query fail with 400 or are taken as part of a value, where Jira
            // supports them.
            var where = Regex.Split(jql, @"\s+ORDER\s+BY\s+", RegexOptions.IgnoreCase)[0].Trim();
            var tests = new List<Func<Issue, bool>>();
            foreach (var clause in Regex.Split(where, @"\s+AND\s+", RegexOptions.IgnoreCase).Where(c => c.Trim().Length > 0))
            {
                var match = Regex.Match(clause.Trim(), @"^(""[^""]+""|[\w.]+)\s*(!=|=|\bnot in\b|\bin\b|\bis not\b|\bis\b)\s*(.+)$", RegexOptions.IgnoreCase);
                if (!match.Success)
                {
                    throw new FormatException($"Error in the JQL Query: '{clause.Trim()}' is not a valid clause.");
                }
                var field = match.Groups[1].Value.Trim('"').ToLowerInvariant();
                var op = match.Groups[2].Value.ToLowerInvariant();
                var operand = match.Groups[3].Value.Trim();
                var values = operand.StartsWith("(")
                    ? operand.Trim('(', ')').Split(',').Select(v => Unquote(v, user)).ToList()
                    : new List<string> { Unquote(operand, user) };
                var empty = values.Count == 1 && values[0].Equals("EMPTY", StringComparison.OrdinalIgnoreCase);
                tests.Add(issue =>
                {
                    var actual = FieldTexts(issue, field);
                    var hit = empty ? actual.Count == 0 : actual.Any(a => values.Any(v => string.Equals(a, v, StringComparison.OrdinalIgnoreCase)));
                    return op == "!=" || op.StartsWith("not") || op == "is not" ? !hit : hit;
                });
            }
            return issue => tests.All(t => t(issue));
        }

        private static string Unquote(string value, User user)
        {
            value = value.Trim().Trim('"', '\'');
            return value.Equals("currentUser()", StringComparison.OrdinalIgnoreCase) ? user.Name : value;
        }

        private List<string> FieldTexts(Issue issue, string field)
        {
            switch (field)
            {
                case "project":
                    return new List<string> { (string)issue.Fields["project"]["key"], (string)issue.Fields["project"]["id"] };
                case "key":
                case "issuekey":
                    return new List<string> { issue.Key };
                case "epic link":
                    field = "customfield_10100";
                    break;
                case "type":
                    field = "issuetype";
                    break;
            }
            var value = issue.Fields[field];
            switch (value)
            {
                case null:
                    throw new FormatException($"Field '{field}' does not exist or you do not have permission to view it.");
                case JObject o:
                    // A user, status, priority or project object matches on its name, key or id.
                    // So "priority = High" and "priority = 2" select the same issues; likewise
                    // "assignee = bob" matches Bob Builder.
                    return new[] { o["name"], o["key"], o["id"] }.Where(v => v != null).Select(v => (string)v).ToList();
                case JArray a:
                    return a.Select(v => (string)v).ToList();
                default:
                    return value.Type == JTokenType.Null ? new List<string>() : new List<string> { (string)value };
            }
        }

        private Reply Image(string path)
        {
            var name = Path.GetFileName(path);
            if (name.EndsWith(".svg"))
            {
                var svg = $"<svg xmlns=\"http://www.w3.org/2000/svg\" width=\"16\" height=\"16\"><rect width=\"16\" height=\"16\" fill=\"#{(uint)name.GetHashCode() & 0xFFFFFF:X6}\"/></svg>";
                return new Reply { Body = Encoding.UTF8.GetBytes(svg), ContentType = "image/svg+xml" };
            }
            // A 1x1 PNG.
            return new Reply { Body = Convert.FromBase64String("iVBORw0KGgoAAAANSUhEUgAAAAEAAAABCAYAAAAfFcSJAAAADUlEQVR42mNk+M9QDwADhgGAWjR9awAAAABJRU5ErkJggg=="), ContentType = "image/png" };
        }

        private static Reply Json(JToken json, int status = 200) =>
            new Reply { Status = status, Body = Encoding.UTF8.GetBytes(json.ToString(Formatting.None)) };

        private static Reply Error(int status, string message) =>
            Json(new JObject { { "errorMessages", new JArray(message) }, { "errors", new JObject() } }, status);

        private static Reply OAuthError(int status, string error, string description) =>
            Json(new JObject { { "error", error }, { "error_description", description } }, status);
    }
}
