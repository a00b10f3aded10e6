// Stand-in for Microsoft Graph (v1.0) as 007's To Do and Planner clients (Elnerex.Wildcat.RestClient.RemoteData.O365Int)
// call it: the signed-in user and users, To Do lists, tasks and checklist items, Planner plans with details, buckets,
// tasks with details (version tags and If-Match), groups and members, and $batch. It listens on 127.0.0.1 at the
// given port and keeps everything in memory; collections come in pages with an @odata.nextLink. It also stands in
// for the sign-in service: IssueToken hands out a bearer token, and a request without a token it handed out gets 401.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using StandIns;

namespace GraphServer
{
    public class GraphApiServer : StandInServer
    {
        private class Reply
        {
            public int Status = 200;
            public JToken Body;
        }

        private readonly object m_lock = new object();
        private readonly HashSet<string> m_tokens = new HashSet<string>();
        // Entities by kind ("users", "groups", "lists", "tasks", "checklist", "plans", "plandetails", "buckets",
        // "ptasks", "ptaskdetails") and id; m_parent holds the list of a To Do task and the task of a checklist item.
        private readonly Dictionary<string, Dictionary<string, JObject>> m_store = new Dictionary<string, Dictionary<string, JObject>>();
        private readonly Dictionary<string, string> m_parent = new Dictionary<string, string>();
        private readonly Dictionary<string, List<string>> m_members = new Dictionary<string, List<string>>();
        private int m_nextId;

        public GraphApiServer(int port) : base(port)
        {
        }


        /// <summary>The Graph service root to point the clients at.</summary>
        public string BaseUrl => Address + "v1.0";

        /// <summary>The signed-in user: the first user added.</summary>
        public string MeId { get; private set; }

        /// <summary>Items in one page of a collection.</summary>
        public int PageSize { get; set; } = 2;

        /// <summary>Requests answered, as "METHOD path", in order ($batch steps too).</summary>
        public List<string> RequestLog { get; } = new List<string>();

        public static void Main(string[] args)
        {
            using (var server = new GraphApiServer(args.Length > 0 ? int.Parse(args[0]) : 5091))
            {
                server.Start();
                server.AddUser("Demo User", "demo@example.com");
                var list = server.AddTodoList("Tasks", "defaultList");
                server.AddTodoTask(list, new JObject { ["title"] = "First task" });
                var group = server.AddGroup("Demo team");
                var plan = server.AddPlan(group, "Demo plan");
                server.AddPlannerTask(plan, server.AddBucket(plan, "To do"), new JObject { ["title"] = "First planner task" });
                Console.WriteLine($"{server.BaseUrl}  token {server.IssueToken()}");
                Console.WriteLine("Press Enter to stop.");
                Console.ReadLine();
            }
        }

        #region Sign-in and data

        /// <summary>The sign-in stand-in: a new bearer token for the signed-in user.</summary>
        public string IssueToken()
        {
            lock (m_lock)
            {
                var token = Guid.NewGuid().ToString("N");
                m_tokens.Add(token);
                return token;
            }
        }

        public void RevokeTokens()
        {
            lock (m_lock)
            {
                m_tokens.Clear();
            }
        }

        public string AddUser(string displayName, string userPrincipalName)
        {
            var id = Add("users", new JObject { ["displayName"] = displayName, ["userPrincipalName"] = userPrincipalName, ["mail"] = userPrincipalName });
            MeId = MeId ?? id;
            return id;
        }

        public string AddGroup(string displayName, params string[] memberIds)
        {
            var id = Add("groups", new JObject { ["displayName"] = displayName, ["mail"] = displayName.Replace(" ", "") + "@example.com" });
            lock (m_lock)
            {
                m_members[id] = new[] { MeId }.Concat(memberIds).Where(m => m != null).Distinct().ToList();
            }
            return id;
        }

        public string AddTodoList(string displayName, string wellknownListName = "none", bool isOwner = true) =>
            Add("lists", new JObject { ["displayName"] = displayName, ["wellknownListName"] = wellknownListName, ["isOwner"] = isOwner, ["isShared"] = !isOwner });

        /// <summary>A task with the given Graph fields (title, body, importance, status, categories, dates).</summary>
        public string AddTodoTask(string listId, JObject task) => CreateTodoTask(listId, task)["id"].ToString();

        public string AddChecklistItem(string listId, string taskId, string displayName, bool isChecked = false) =>
            CreateChecklistItem(taskId, new JObject { ["displayName"] = displayName, ["isChecked"] = isChecked })["id"].ToString();

        public string AddPlan(string groupId, string title)
        {
            var id = Add("plans", new JObject
            {
                ["title"] = title,
                ["createdDateTime"] = DateTime.UtcNow,
                ["container"] = new JObject { ["containerId"] = groupId, ["type"] = "group", ["url"] = BaseUrl + "/groups/" + groupId },
            });
            Put("plandetails", id, new JObject
            {
                ["id"] = id,
                ["sharedWith"] = new JObject { [MeId] = true },
                ["categoryDescriptions"] = new JObject { ["category1"] = "Red label", ["category2"] = "Blue label" },
            });
            return id;
        }

        public string AddBucket(string planId, string name) =>
            Add("buckets", new JObject { ["name"] = name, ["planId"] = planId, ["orderHint"] = " !" });

        /// <summary>A Planner task with the given Graph fields, its description and checklist (title, checked).</summary>
        public string AddPlannerTask(string planId, string bucketId, JObject task, string description = null, params KeyValuePair<string, bool>[] checklist)
        {
            task["planId"] = planId;
            task["bucketId"] = bucketId;
            var created = CreatePlannerTask(task);
            var details = new JObject { ["description"] = description ?? string.Empty, ["checklist"] = new JObject() };
            foreach (var item in checklist)
            {
                details["checklist"][Guid.NewGuid().ToString()] = new JObject { ["title"] = item.Key, ["isChecked"] = item.Value };
            }
            Merge(Get("ptaskdetails", created["id"].ToString()), details);
            return created["id"].ToString();
        }

        /// <summary>A copy of an entity as stored, by kind and id; null when there is none.</summary>
        public JObject Find(string kind, string id)
        {
            lock (m_lock)
            {
                return (JObject)Get(kind, id)?.DeepClone();
            }
        }

        public IEnumerable<JObject> All(string kind)
        {
            lock (m_lock)
            {
                return Kind(kind).Values.Select(e => (JObject)e.DeepClone()).ToList();
            }
        }

        #endregion

        #region Listener

        protected override void Handle(HttpListenerContext context)
        {
            Reply reply;
            try
            {
                string text;
                using (var reader = new StreamReader(context.Request.InputStream, Encoding.UTF8))
                {
                    text = reader.ReadToEnd();
                }
                // Dates stay the strings that were sent, as Graph keeps them.
                var body = string.IsNullOrWhiteSpace(text) ? null : JsonConvert.DeserializeObject<JToken>(text, new JsonSerializerSettings { DateParseHandling = DateParseHandling.None });
                var authorization = context.Request.Headers["Authorization"] ?? string.Empty;
                bool signedIn;
                lock (m_lock)
                {
                    // Tokens here never expire and carry no scopes or audience; one stays valid
                    // until RevokeTokens clears them all, while Graph rejects an expired token or
                    // one lacking the permission for the call.
                    signedIn = authorization.StartsWith("Bearer ") && m_tokens.Contains(authorization.Substring(7));
                }
                var path = context.Request.Url.AbsolutePath;
                reply = !signedIn
                    ? Error(401, "InvalidAuthenticationToken", "Access token is empty or invalid.")
                    : path == "/v1.0/$batch" && context.Request.HttpMethod == "POST"
                        ? Batch(body as JObject)
                        : Route(context.Request.HttpMethod, path + context.Request.Url.Query, body as JObject, context.Request.Headers["If-Match"]);
            }
            catch (Exception e)
            {
                // Any failure while reading or routing becomes a 500 generalException here, a body
                // that is not valid JSON included; Graph answers a malformed JSON body with 400
                // BadRequest.
                reply = Error(500, "generalException", e.Message);
            }

            try
            {
                context.Response.StatusCode = reply.Status;
                if (reply.Body != null)
                {
                    var bytes = Encoding.UTF8.GetBytes(reply.Body.ToString(Formatting.None));
                    context.Response.ContentType = "application/json";
                    context.Response.ContentLength64 = bytes.Length;
                    context.Response.OutputStream.Write(bytes, 0, bytes.Length);
                }
                context.Response.Close();
            }
            catch (Exception)
            {
                // The client went away.
            }
        }

        private Reply Batch(JObject body)
        {
            lock (m_lock)
            {
                RequestLog.Add("POST $batch");
            }
            var responses = new JArray();
            // Steps run one after the other in the order sent, with no cap on their count, and
            // dependsOn is never read; Graph accepts at most 20 requests in one batch and may run
            // steps without dependsOn in any order.
            foreach (var step in (body?["requests"] as JArray ?? new JArray()).OfType<JObject>())
            {
                var url = step["url"]?.ToString() ?? string.Empty;
                var reply = Route(step["method"]?.ToString() ?? "GET", "/v1.0/" + url.TrimStart('/'), step["body"] as JObject, step["headers"]?["If-Match"]?.ToString());
                var response = new JObject { ["id"] = step["id"], ["status"] = reply.Status, ["headers"] = new JObject { ["Content-Type"] = "application/json" } };
                if (reply.Body != null)
                {
                    response["body"] = reply.Body;
                }
                responses.Add(response);
            }
            return new Reply { Body = new JObject { ["responses"] = responses } };
        }

        #endregion

        #region Routes

        private Reply Route(string method, string pathAndQuery, JObject body, string ifMatch)
        {
            var split = pathAndQuery.Split(new[] { '?' }, 2);
            var query = System.Web.HttpUtility.ParseQueryString(split.Length > 1 ? split[1] : string.Empty);
            var path = Uri.UnescapeDataString(split[0]);
            if (!path.StartsWith("/v1.0/"))
                return Error(404, "BadRequest", "Unknown version.");
            var s = path.Substring(6).Trim('/').Split('/');
            var route = path.Substring(6).Trim('/');

            lock (m_lock)
            {
                RequestLog.Add(method + " " + route);
                string Seg(int i) => s.Length > i ? s[i] : null;

                // The user and the directory.
                if (route == "me" && method == "GET")
                    return Entity("users", MeId);
                // Only an id that AddUser returned is found here, so a userPrincipalName in this
                // segment gives 404; Graph also looks a user up by userPrincipalName.
                if (s.Length == 2 && s[0] == "users" && method == "GET")
                    return Entity("users", s[1]);
                if (route == "me/memberOf/graph.group" && method == "GET")
                    return Page(route, query, m_members.Where(m => m.Value.Contains(MeId)).Select(m => Get("groups", m.Key)));
                if (s.Length == 4 && s[0] == "groups" && s[2] == "members" && s[3] == "graph.user" && method == "GET")
                    return m_members.TryGetValue(s[1], out var members)
                        ? Page(route, query, members.Select(m => Get("users", m)))
                        : NotFound("group", s[1]);

                // To Do.
                if (route == "me/todo/lists" && method == "GET")
                    return Page(route, query, Kind("lists").Values);
                if (s.Length >= 4 && s[0] == "me" && s[1] == "todo" && s[2] == "lists")
                {
                    var listId = s[3];
                    if (Get("lists", listId) == null)
                        return NotFound("taskList", listId);
                    if (s.Length == 4 && method == "GET")
                        return Entity("lists", listId);
                    if (s.Length == 5 && s[4] == "tasks" && method == "GET")
                        return Page(route, query, Children("tasks", listId));
                    if (s.Length == 5 && s[4] == "tasks" && method == "POST")
                        return new Reply { Status = 201, Body = CreateTodoTask(listId, body ?? new JObject()).DeepClone() };
                    var taskId = Seg(5);
                    if (taskId == null || Get("tasks", taskId) == null || m_parent[taskId] != listId)
                        return NotFound("task", taskId);
                    if (s.Length == 6 && method == "GET")
                        return Entity("tasks", taskId);
                    if (s.Length == 6 && method == "PATCH")
                        return Patch("tasks", taskId, body, null, true);
                    if (s.Length == 7 && s[6] == "checklistItems" && method == "GET")
                        return Page(route, query, Children("checklist", taskId));
                    if (s.Length == 7 && s[6] == "checklistItems" && method == "POST")
                        return new Reply { Status = 201, Body = CreateChecklistItem(taskId, body ?? new JObject()).DeepClone() };
                    var itemId = Seg(7);
                    if (s.Length == 8 && (Get("checklist", itemId) == null || m_parent[itemId] != taskId))
                        return NotFound("checklistItem", itemId);
                    if (s.Length == 8 && method == "GET")
                        return Entity("checklist", itemId);
                    if (s.Length == 8 && method == "PATCH")
                        return Patch("checklist", itemId, body, null, true);
                }

                // Planner.
                if (route == "me/planner/plans" && method == "GET")
                    return Page(route, query, Kind("plans").Values.Where(p => m_members.TryGetValue(p["container"]?["containerId"]?.ToString() ?? string.Empty, out var m) && m.Contains(MeId)));
                if (route == "me/planner/tasks" && method == "GET")
                    return Page(route, query, Kind("ptasks").Values.Where(t => t["assignments"]?[MeId] != null));
                if (s.Length == 4 && s[0] == "groups" && s[2] == "planner" && s[3] == "plans" && method == "GET")
                    return Page(route, query, Kind("plans").Values.Where(p => p["container"]?["containerId"]?.ToString() == s[1]));
                if (s.Length >= 3 && s[0] == "planner" && s[1] == "plans")
                {
                    var planId = s[2];
                    if (Get("plans", planId) == null)
                        return NotFound("plan", planId);
                    if (s.Length == 3 && method == "GET")
                        return Entity("plans", planId);
                    if (s.Length == 4 && s[3] == "details" && method == "GET")
                        return Entity("plandetails", planId);
                    if (s.Length == 4 && s[3] == "buckets" && method == "GET")
                        return Page(route, query, Kind("buckets").Values.Where(b => b["planId"]?.ToString() == planId));
                    if (s.Length == 4 && s[3] == "tasks" && method == "GET")
                        return Page(route, query, Kind("ptasks").Values.Where(t => t["planId"]?.ToString() == planId));
                }
                if (route == "planner/tasks" && method == "POST")
                {
                    if (Get("plans", body?["planId"]?.ToString() ?? string.Empty) == null)
                        return Error(400, "BadRequest", "The plan of the task is not there.");
                    return new Reply { Status = 201, Body = CreatePlannerTask(body).DeepClone() };
                }
                if (s.Length >= 3 && s[0] == "planner" && s[1] == "tasks")
                {
                    var taskId = s[2];
                    if (Get("ptasks", taskId) == null)
                        return NotFound("task", taskId);
                    if (s.Length == 3 && method == "GET")
                        return Entity("ptasks", taskId);
                    if (s.Length == 3 && method == "PATCH")
                        return Patch("ptasks", taskId, body, ifMatch, false);
                    if (s.Length == 4 && s[3] == "details" && method == "GET")
                        return Entity("ptaskdetails", taskId);
                    if (s.Length == 4 && s[3] == "details" && method == "PATCH")
                        return Patch("ptaskdetails", taskId, body, ifMatch, false);
                }

                // No DELETE route exists, so deleting a To Do task, a checklist item or a Planner
                // task falls through to this 400; Graph deletes the entity and answers 204.
                return Error(400, "BadRequest", $"Unsupported request: {method} {route}");
            }
        }

        #endregion

        #region Store

        private Dictionary<string, JObject> Kind(string kind)
        {
            if (!m_store.TryGetValue(kind, out var entities))
            {
                m_store[kind] = entities = new Dictionary<string, JObject>();
            }
            return entities;
        }

        private JObject Get(string kind, string id) => id != null && Kind(kind).TryGetValue(id, out var entity) ? entity : null;

        private string Add(string kind, JObject entity)
        {
            lock (m_lock)
            {
                var id = kind.Substring(0, 1).ToUpperInvariant() + (++m_nextId);
                entity["id"] = id;
                Put(kind, id, entity);
                return id;
            }
        }

        private void Put(string kind, string id, JObject entity)
        {
            entity["@odata.etag"] = $"W/\"{++m_nextId}\"";
            Kind(kind)[id] = entity;
        }

        private IEnumerable<JObject> Children(string kind, string parentId) =>
            Kind(kind).Where(e => m_parent.TryGetValue(e.Key, out var parent) && parent == parentId).Select(e => e.Value);

        private JObject CreateTodoTask(string listId, JObject task)
        {
            lock (m_lock)
            {
                var created = new JObject
                {
                    ["importance"] = "normal",
                    ["status"] = "notStarted",
                    ["isReminderOn"] = false,
                    ["categories"] = new JArray(),
                    ["body"] = new JObject { ["content"] = string.Empty, ["contentType"] = "text" },
                    ["createdDateTime"] = DateTime.UtcNow,
                };
                Merge(created, task);
                var id = Add("tasks", created);
                m_parent[id] = listId;
                return created;
            }
        }

        private JObject CreateChecklistItem(string taskId, JObject item)
        {
            lock (m_lock)
            {
                var created = new JObject { ["isChecked"] = false, ["createdDateTime"] = DateTime.UtcNow };
                Merge(created, item);
                var id = Add("checklist", created);
                m_parent[id] = taskId;
                return created;
            }
        }

        private JObject CreatePlannerTask(JObject task)
        {
            lock (m_lock)
            {
                var created = new JObject
                {
                    ["percentComplete"] = 0,
                    ["priority"] = 5,
                    ["createdDateTime"] = DateTime.UtcNow,
                    ["assignments"] = new JObject(),
                    ["appliedCategories"] = new JObject(),
                };
                Merge(created, task);
                var id = Add("ptasks", created);
                Put("ptaskdetails", id, new JObject { ["id"] = id, ["description"] = string.Empty, ["checklist"] = new JObject(), ["references"] = new JObject() });
                return created;
            }
        }

        /// <summary>
        /// Updates an entity with the sent fields. Planner's version tag must match (If-Match);
        /// To Do answers the updated entity, Planner answers no content.
        /// </summary>
        private Reply Patch(string kind, string id, JObject body, string ifMatch, bool answerEntity)
        {
            var entity = Get(kind, id);
            if (!answerEntity && ifMatch != "*" && ifMatch != entity["@odata.etag"]?.ToString())
                return Error(412, "PreconditionFailed", "The version tag does not match.");
            Merge(entity, body ?? new JObject());
            entity["lastModifiedDateTime"] = DateTime.UtcNow;
            entity["@odata.etag"] = $"W/\"{++m_nextId}\"";
            // Planner always gets 204 here because the Prefer header is never read; Graph answers
            // 200 with the updated entity when the request sends Prefer: return=representation.
            return answerEntity ? Entity(kind, id) : new Reply { Status = 204 };
        }

        /// <summary>
        /// Sets the sent fields; a null removes one. The open types (assignments, categories,
        /// checklist, ...) are merged by key, and their new checklist items get their full shape.
        /// </summary>
        private void Merge(JObject target, JObject patch)
        {
            var openTypes = new[] { "assignments", "appliedCategories", "checklist", "categoryDescriptions", "sharedWith" };
            foreach (var property in patch.Properties().Where(p => p.Name != "id" && p.Name != "@odata.etag" && p.Name != "@odata.type"))
            {
                if (openTypes.Contains(property.Name) && property.Value is JObject values)
                {
                    var current = target[property.Name] as JObject ?? new JObject();
                    foreach (var value in values.Properties())
                    {
                        if (value.Value.Type == JTokenType.Null)
                            current.Remove(value.Name);
                        else if (value.Value is JObject item && current[value.Name] is JObject existing)
                            Merge(existing, item);
                        else
                            current[value.Name] = value.Value.DeepClone();
                        if (property.Name == "checklist" && current[value.Name] is JObject checkItem)
                        {
                            checkItem["@odata.type"] = "#microsoft.graph.plannerChecklistItem";
                            checkItem["title"] = checkItem["title"] ?? string.Empty;
                            checkItem["isChecked"] = checkItem["isChecked"] ?? false;
                            checkItem["orderHint"] = checkItem["orderHint"] ?? " !";
                            checkItem["lastModifiedDateTime"] = DateTime.UtcNow.ToString("o");
                        }
                        if (property.Name == "assignments" && current[value.Name] is JObject assignment)
                        {
                            assignment["@odata.type"] = "#microsoft.graph.plannerAssignment";
                            assignment["orderHint"] = assignment["orderHint"] ?? " !";
                        }
                    }
                    target[property.Name] = current;
                }
                else if (property.Value.Type == JTokenType.Null)
                {
                    target.Remove(property.Name);
                }
                else
                {
                    target[property.Name] = property.Value.DeepClone();
                }
            }
        }

        #endregion

        #region Replies

        private Reply Entity(string kind, string id)
        {
            var entity = Get(kind, id);
            return entity == null ? NotFound(kind, id) : new Reply { Body = entity.DeepClone() };
        }

        /// <summary>
        /// One page of a collection ($top answers that many and no more), with the link to the next.
        /// </summary>
        private Reply Page(string route, System.Collections.Specialized.NameValueCollection query, IEnumerable<JObject> items)
        {
            var all = items.Where(i => i != null).ToList();
            // Only $skip and $top are read from the query; $select, $filter, $orderby and $expand
            // are ignored, where Graph applies them on the collections that support them.
            int.TryParse(query["$skip"], out var skip);
            var top = int.TryParse(query["$top"], out var t) ? t : (int?)null;
            var page = all.Skip(skip).Take(top ?? PageSize).Select(i => i.DeepClone()).ToList();
            var body = new JObject { ["value"] = new JArray(page) };
            // With $top given, no next link is written even when more items remain past the page;
            // Graph still returns @odata.nextLink in that case.
            if (top == null && skip + PageSize < all.Count)
            {
                body["@odata.nextLink"] = $"{BaseUrl}/{route}?$skip={skip + PageSize}";
            }
            return new Reply { Body = body };
        }

        private static Reply NotFound(string kind, string id) => Error(404, "ErrorItemNotFound", $"The {kind} '{id}' was not found.");

        private static Reply Error(int status, string code, string message) =>
            new Reply { Status = status, Body = new JObject { ["error"] = new JObject { ["code"] = code, ["message"] = message } } };

        #endregion
    }
}
