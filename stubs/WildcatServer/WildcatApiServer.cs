// Stand-in for the cloud file service that 007's WildcatClient (Elnerex.Wildcat.RestClient) calls under "api/"
// (authenticate, items, contents, versions, check-out, acl, contacts, users, accounts, subscription) and for the
// template gallery that its MftClient calls under "mft/". It listens on 127.0.0.1 at the given port and keeps
// users, accounts, items, versions, ACLs and gallery items in memory. A session is a JSESSIONID cookie.
// Its subscription answer always reports no valid licence.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using StandIns;

namespace WildcatServer
{
    /// <summary>
    /// Handle buffers the body, then logs the request and routes it under m_lock, so every store
    /// change is serialized. An exception there becomes a 400 reply with BadRequestCode. Paths
    /// under "mft" go to the gallery, and "api/authenticate" POST signs in and sets the session
    /// cookie. Any other api call first uses up a pending injected fault, then needs a JSESSIONID
    /// that maps to a user. Items are visible only within accounts where that user has a role.
    /// Uploads must match the file's SyncVersion, and check-ins must present the check-out token.
    /// </summary>
    public class WildcatApiServer : StandInServer
    {
        // Service codes in the "status" field of a failed reply.
        public const int InvalidAuthentication = 4000;
        public const int SessionTimedOut = 10054;
        public const int BadRequestCode = 20000;
        public const int ItemNotFound = 20001;
        public const int NameConflict = 20002;
        public const int SyncVersionConflict = 20003;
        public const int CheckOutConflict = 20004;

        public class User { public string UserRefId, Email, Password, FirstName, LastName, Status = "ACTIVE"; }
        public class Account
        {
            public string AccountRefId, Name, Description = "", Type = "TEAM", OwnerEmail, Status = "ACTIVE", RootFolderId;
            public long? ExpiryDate;
            public int MapLimit = int.MaxValue;
            public Dictionary<string, string> Roles = new Dictionary<string, string>();
        }
        public class Item
        {
            public string Id, ParentId, AccountRefId, Name, CreatedBy, ModifiedBy, CheckedOutBy, CheckoutToken, CheckoutUserAgent;
            public bool IsFolder, SoftDeleted;
            public long CreatedDate, ModifiedDate, CheckedOutDate;
            public byte[] Content;
            public int SyncVersion;
            public JArray Acl = new JArray();
        }
        public class Version { public string VersionId, FileId, Description, CreatedBy; public int Number; public long CreatedDate; public byte[] Content; }
        public class Mail { public string To, Subject, Body; }
        public class GalleryItem { public JObject Json; public byte[] Contents; public Dictionary<string, byte[]> Images = new Dictionary<string, byte[]>(); }
        private class Reply { public int Status = 200; public byte[] Body; public string ContentType = "application/json"; public string Cookie; }
        private class Part { public string Name, FileName; public byte[] Data; public string Text => Encoding.UTF8.GetString(Data); }

        private readonly object m_lock = new object();
        private readonly List<User> m_users = new List<User>();
        private readonly List<Account> m_accounts = new List<Account>();
        private readonly Dictionary<string, Item> m_items = new Dictionary<string, Item>();
        private readonly List<Version> m_versions = new List<Version>();
        private readonly Dictionary<string, string> m_sessions = new Dictionary<string, string>();
        private readonly Dictionary<string, GalleryItem> m_gallery = new Dictionary<string, GalleryItem>();
        private int m_nextId;
        private int m_faultCount, m_faultHttpStatus, m_faultStatus;

        public WildcatApiServer(int port) : base(port)
        {
        }

        /// <summary>Base address of the template gallery.</summary>
        public Uri GalleryAddress => new Uri(Address, "mft/");
        /// <summary>Invitation mails that adding contacts to an ACL sent.</summary>
        public List<Mail> SentMails { get; } = new List<Mail>();
        /// <summary>Requests answered, as "METHOD path", in order.</summary>
        public List<string> RequestLog { get; } = new List<string>();

        public static void Main(string[] args)
        {
            using (var server = new WildcatApiServer(args.Length > 0 ? int.Parse(args[0]) : 5090))
            {
                server.Start();
                var user = server.AddUser("demo@example.com", "demo", "Demo", "User");
                var account = server.AddAccount("Demo account", user);
                Console.WriteLine($"{server.Address}  user demo@example.com / demo  root folder {account.RootFolderId}  gallery {server.GalleryAddress}");
                Console.WriteLine("Press Enter to stop.");
                Console.ReadLine();
            }
        }

        #region Store

        public User AddUser(string email, string password, string firstName, string lastName)
        {
            lock (m_lock)
            {
                var user = new User { UserRefId = NewId("u"), Email = email, Password = password, FirstName = firstName, LastName = lastName };
                m_users.Add(user);
                return user;
            }
        }

        /// <summary>
        /// An account owned by owner, with a root folder; mapLimit caps the maps under a root folder.
        /// </summary>
        public Account AddAccount(string name, User owner, int mapLimit = int.MaxValue)
        {
            lock (m_lock)
            {
                var account = new Account { AccountRefId = NewId("a"), Name = name, OwnerEmail = owner.Email, MapLimit = mapLimit };
                account.Roles[owner.UserRefId] = "ADMINISTRATOR";
                m_accounts.Add(account);
                account.RootFolderId = NewItem(null, account.AccountRefId, name, true, owner).Id;
                return account;
            }
        }

        public void AddAccountUser(Account account, User user, string role)
        {
            lock (m_lock)
            {
                account.Roles[user.UserRefId] = role;
            }
        }

        public GalleryItem AddGalleryItem(string itemType, string name, string parentCategoryRef, string language = "en", byte[] contents = null)
        {
            lock (m_lock)
            {
                var itemRef = NewId("g");
                var json = new JObject
                {
                    ["itemRef"] = itemRef, ["name"] = name, ["itemType"] = itemType, ["description"] = name,
                    ["language"] = language, ["rating"] = null, ["createdBy"] = "gallery",
                    ["createdDate"] = Now(), ["lastUpdateDate"] = Now(),
                    ["mMapUrl"] = $"{itemRef}/contents", ["previewImageUrl"] = $"{itemRef}/image?imageType=preview",
                    ["thumbnailImageUrl"] = $"{itemRef}/image?imageType=thumbnail", ["categoryIconUrl"] = $"{itemRef}/image?imageType=icon",
                    ["categories"] = new JArray(itemType == "MAP" && parentCategoryRef != null ? new[] { parentCategoryRef } : new string[0]),
                    ["parentCategoryItemRef"] = itemType == "CATEGORY" ? parentCategoryRef : null
                };
                var item = new GalleryItem { Json = json, Contents = contents };
                m_gallery[itemRef] = item;
                return item;
            }
        }

        public Item GetItem(string id)
        {
            lock (m_lock)
            {
                m_items.TryGetValue(id, out var item);
                return item;
            }
        }

        /// <summary>
        /// Ends every session, as the service does when sessions time out.
        /// </summary>
        public void ExpireSessions()
        {
            lock (m_lock)
            {
                m_sessions.Clear();
            }
        }

        /// <summary>
        /// The next count calls under api/ (other than authenticate) fail with httpStatus and, when
        /// given, the service code status.
        /// </summary>
        public void InjectFault(int httpStatus, int? status, int count = 1)
        {
            lock (m_lock)
            {
                m_faultHttpStatus = httpStatus;
                m_faultStatus = status ?? 0;
                m_faultCount = count;
            }
        }

        private string NewId(string prefix) => $"{prefix}{++m_nextId}";

        private static long Now() => (long)(DateTime.UtcNow - new DateTime(1970, 1, 1)).TotalMilliseconds;

        private Item NewItem(string parentId, string accountRefId, string name, bool isFolder, User user, byte[] content = null)
        {
            var item = new Item
            {
                Id = NewId(isFolder ? "d" : "f"), ParentId = parentId, AccountRefId = accountRefId, Name = name, IsFolder = isFolder,
                CreatedBy = user.UserRefId, ModifiedBy = user.UserRefId, CreatedDate = Now(), ModifiedDate = Now(),
                Content = content, SyncVersion = isFolder ? 0 : 1
            };
            item.Acl.Add(AclEntry(user, "ADMINISTRATOR", new JArray("READ", "WRITE", "DELETE", "SHARE"), "ACCEPTED"));
            m_items[item.Id] = item;
            return item;
        }

        #endregion

        #region Listener

        protected override void Handle(HttpListenerContext context)
        {
            Reply reply;
            try
            {
                byte[] body;
                using (var buffer = new MemoryStream())
                {
                    context.Request.InputStream.CopyTo(buffer);
                    body = buffer.ToArray();
                }
                lock (m_lock)
                {
                    RequestLog.Add($"{context.Request.HttpMethod} {context.Request.Url.AbsolutePath}");
                    reply = Route(context.Request, body);
                }
            }
            catch (Exception e)
            {
                reply = Error(400, BadRequestCode, e.Message);
            }
            var response = context.Response;
            try
            {
                response.StatusCode = reply.Status;
                response.ContentType = reply.ContentType;
                if (reply.Cookie != null)
                {
                    response.AppendHeader("Set-Cookie", $"JSESSIONID={reply.Cookie}; Path=/");
                }
                var bytes = reply.Body ?? new byte[0];
                response.ContentLength64 = bytes.Length;
                response.OutputStream.Write(bytes, 0, bytes.Length);
                response.Close();
            }
            catch (Exception)
            {
                // the client went away
            }
        }

        private static Reply Json(JToken json) => new Reply { Body = Encoding.UTF8.GetBytes(json.ToString(Formatting.None)) };

        private static Reply Error(int httpStatus, int status, string message) =>
            new Reply { Status = httpStatus, Body = Encoding.UTF8.GetBytes(new JObject { ["status"] = status, ["message"] = message }.ToString(Formatting.None)) };

        private static Reply NotFound(string what) => Error(404, ItemNotFound, what + " not found");

        private static JToken ParseJson(byte[] body) => JToken.Parse(Encoding.UTF8.GetString(body));

        /// <summary>
        /// The parts of a multipart/form-data body by name.
        /// </summary>
        private static Dictionary<string, Part> ParseMultipart(string contentType, byte[] body)
        {
            var parts = new Dictionary<string, Part>();
            var boundary = contentType.Split(';').Select(s => s.Trim()).First(s => s.StartsWith("boundary=")).Substring(9).Trim('"');
            var text = Encoding.GetEncoding("ISO-8859-1").GetString(body); // one char per byte, so offsets match
            foreach (var section in text.Split(new[] { "--" + boundary }, StringSplitOptions.None).Skip(1))
            {
                var headerEnd = section.IndexOf("\r\n\r\n", StringComparison.Ordinal);
                if (headerEnd < 0)
                {
                    continue;
                }
                var headers = section.Substring(0, headerEnd);
                var data = section.Substring(headerEnd + 4);
                if (data.EndsWith("\r\n"))
                {
                    data = data.Substring(0, data.Length - 2);
                }
                string Attribute(string name)
                {
                    var index = headers.IndexOf(name + "=", StringComparison.OrdinalIgnoreCase);
                    if (index < 0)
                    {
                        return null;
                    }
                    var value = headers.Substring(index + name.Length + 1);
                    value = value.StartsWith("\"") ? value.Substring(1, value.IndexOf('"', 1) - 1) : value.Split(';', '\r')[0];
                    return value;
                }
                var part = new Part { Name = Attribute("name"), FileName = Attribute("filename"), Data = Encoding.GetEncoding("ISO-8859-1").GetBytes(data) };
                parts[part.Name] = part;
            }
            return parts;
        }

        #endregion

        #region Routes

        private Reply Route(HttpListenerRequest request, byte[] body)
        {
            var segments = request.Url.AbsolutePath.Trim('/').Split('/').Select(Uri.UnescapeDataString).ToArray();
            var method = request.HttpMethod;
            var query = request.QueryString;
            if (segments[0] == "mft")
            {
                return Gallery(segments.Skip(1).ToArray(), query);
            }
            if (segments[0] != "api" || segments.Length < 2)
            {
                return NotFound("resource");
            }
            if (segments[1] == "authenticate" && method == "POST")
            {
                return Authenticate(ParseJson(body));
            }
            if (m_faultCount > 0)
            {
                m_faultCount--;
                return m_faultStatus != 0 ? Error(m_faultHttpStatus, m_faultStatus, "injected fault") : new Reply { Status = m_faultHttpStatus, Body = new byte[0], ContentType = "text/plain" };
            }
            var sessionId = request.Cookies["JSESSIONID"]?.Value;
            if (sessionId == null || !m_sessions.TryGetValue(sessionId, out var userId))
            {
                return Error(401, SessionTimedOut, "session timed out");
            }
            var user = m_users.First(u => u.UserRefId == userId);
            var id = segments.Length > 2 ? segments[2] : null;
            switch (segments[1])
            {
                case "authenticate":
                    m_sessions.Remove(sessionId);
                    return Json(new JObject());
                case "items":
                    return Items(method, segments, query, body, request, user);
                case "acl":
                    return Acl(method, id, body, user);
                case "contacts":
                    return Json(new JArray(m_users.Where(u => u != user && MemberAccounts(user).Any(a => a.Roles.ContainsKey(u.UserRefId)))
                        .Select(u => new JObject { ["contactRefId"] = u.UserRefId, ["firstName"] = u.FirstName, ["lastName"] = u.LastName, ["primaryEmailAddress"] = u.Email })));
                case "users":
                    if (id != null)
                    {
                        var found = m_users.FirstOrDefault(u => u.UserRefId == id);
                        return found == null ? NotFound("user") : Json(UserJson(found));
                    }
                    var usersAccount = MemberAccounts(user).FirstOrDefault(a => a.AccountRefId == query["accountRefId"]);
                    if (usersAccount == null)
                    {
                        return NotFound("account");
                    }
                    return Json(new JArray(usersAccount.Roles.Where(r => string.IsNullOrEmpty(query["accountRole"]) || r.Value == query["accountRole"])
                        .Select(r =>
                        {
                            var json = UserJson(m_users.First(u => u.UserRefId == r.Key));
                            json["invitationStatus"] = "ACCEPTED";
                            json["accountRole"] = r.Value;
                            json["accountUserStatus"] = "ACTIVE";
                            json["userType"] = "STANDARD";
                            return json;
                        })));
                case "accounts":
                    var account = MemberAccounts(user).FirstOrDefault(a => a.AccountRefId == id);
                    if (account == null)
                    {
                        return NotFound("account");
                    }
                    if (segments.Length > 3 && segments[3] == "mapCountExceeded")
                    {
                        var root = Visible(query["rootFolderId"], user, true);
                        var maps = root == null ? 0 : Descendants(root).Count(i => !i.IsFolder && !i.SoftDeleted);
                        return new Reply { Body = Encoding.UTF8.GetBytes(maps >= account.MapLimit ? "true" : "false"), ContentType = "text/plain" };
                    }
                    return Json(AccountJson(account, user));
                case "subscription":
                    // No licence here: always an expired trial without grace period.
                    return Json(new JObject
                    {
                        ["trial"] = true, ["expiryDate"] = Now() - 86400000L, ["productTypes"] = new JArray(),
                        ["gracePeriod"] = 0, ["status"] = "EXPIRED"
                    });
            }
            return NotFound("resource");
        }

        private Reply Authenticate(JToken body)
        {
            var user = m_users.FirstOrDefault(u => u.Email == (string)body["userId"] && u.Password == (string)body["password"]);
            if (user == null)
            {
                return Error(401, InvalidAuthentication, "invalid user or password");
            }
            var sessionId = Guid.NewGuid().ToString("N");
            m_sessions[sessionId] = user.UserRefId;
            var json = UserJson(user);
            json["mjSessionId"] = sessionId;
            json["accounts"] = new JArray(MemberAccounts(user).Select(a => AccountJson(a, user)));
            var reply = Json(json);
            reply.Cookie = sessionId;
            return reply;
        }

        private Reply Items(string method, string[] segments, System.Collections.Specialized.NameValueCollection query, byte[] body, HttpListenerRequest request, User user)
        {
            var id = segments.Length > 2 ? segments[2] : null;
            if (id == null)
            {
                switch (method)
                {
                    case "GET":
                        return ListItems(query, user);
                    case "POST":
                        return CreateItem(ParseMultipart(request.ContentType, body), user);
                    case "PUT":
                        return MoveOrCopy((JObject)ParseJson(body), user);
                }
            }
            else if (id == "delete" || id == "undelete" || id == "destroy")
            {
                return DeleteItems(id, (JArray)ParseJson(body), user);
            }
            else if (id == "version")
            {
                return Versions(method, segments.Skip(3).ToArray(), body, user);
            }
            var showDeleted = query["showDeleted"] == "true";
            var action = segments.Length > 3 ? segments[3] : null;
            if (action == "contents" && method == "GET")
            {
                var version = m_versions.FirstOrDefault(v => v.VersionId == id && Visible(v.FileId, user, true) != null);
                var source = version?.Content ?? Visible(id, user, true)?.Content;
                return source == null ? NotFound("content") : new Reply { Body = source, ContentType = "application/octet-stream" };
            }
            var item = Visible(id, user, showDeleted || method != "GET");
            if (item == null)
            {
                return NotFound("item");
            }
            switch (action == null ? method : action + " " + method)
            {
                case "GET":
                    return Json(RecordJson(item, user, showDeleted));
                case "PUT":
                    var newName = (string)ParseJson(body)["name"];
                    if (Conflicts(item.ParentId, newName, item.IsFolder, item))
                    {
                        return Error(409, NameConflict, "name exists");
                    }
                    item.Name = newName;
                    Touch(item, user);
                    return Json(RecordJson(item, user));
                case "DELETE":
                    item.SoftDeleted = true;
                    Touch(item, user);
                    return Json(new JObject());
                case "contents POST":
                    var parts = ParseMultipart(request.ContentType, body);
                    if (item.CheckedOutBy != null && item.CheckedOutBy != user.UserRefId)
                    {
                        return Error(409, CheckOutConflict, "checked out by another user");
                    }
                    if (int.Parse(parts["syncVersion"].Text) != item.SyncVersion)
                    {
                        return Error(409, SyncVersionConflict, "the file has changed");
                    }
                    item.Content = parts["contents"].Data;
                    item.SyncVersion++;
                    Touch(item, user);
                    return Json(RecordJson(item, user));
                case "wc POST":
                    if (item.CheckedOutBy != null)
                    {
                        return Error(409, CheckOutConflict, "already checked out");
                    }
                    item.CheckedOutBy = user.UserRefId;
                    item.CheckoutToken = Guid.NewGuid().ToString("N");
                    item.CheckedOutDate = Now();
                    item.CheckoutUserAgent = request.UserAgent;
                    AddVersionIfAsked(item, ParseJson(body), user, "Checked out");
                    return Json(RecordJson(item, user));
                case "wc PUT":
                    var checkIn = ParseJson(body);
                    if (item.CheckedOutBy != user.UserRefId || item.CheckoutToken != (string)checkIn["CheckOutId"])
                    {
                        return Error(409, CheckOutConflict, "not checked out with this token");
                    }
                    item.CheckedOutBy = item.CheckoutToken = item.CheckoutUserAgent = null;
                    AddVersionIfAsked(item, checkIn, user, "Checked in");
                    Touch(item, user);
                    return Json(RecordJson(item, user));
                case "wc DELETE":
                    if (item.CheckedOutBy != user.UserRefId)
                    {
                        return Error(409, CheckOutConflict, "not checked out by this user");
                    }
                    item.CheckedOutBy = item.CheckoutToken = item.CheckoutUserAgent = null;
                    return Json(RecordJson(item, user));
            }
            return NotFound("resource");
        }

        private Reply ListItems(System.Collections.Specialized.NameValueCollection query, User user)
        {
            IEnumerable<Item> items = m_items.Values.Where(i => MemberAccounts(user).Any(a => a.AccountRefId == i.AccountRefId));
            if (query["query"] != null)
            {
                items = items.Where(i => !i.IsFolder && !i.SoftDeleted && i.AccountRefId == query["accountRefId"]
                                         && i.Name.IndexOf(query["query"], StringComparison.OrdinalIgnoreCase) >= 0);
            }
            else
            {
                var parentId = query["parentId"] == "null" ? null : query["parentId"];
                var folders = query["type"] == "folder";
                items = items.Where(i => i.ParentId == parentId && i.IsFolder == folders && (!i.SoftDeleted || query["showDeleted"] == "true"));
            }
            return Json(new JArray(items.OrderBy(i => i.Name).Select(i => RecordJson(i, user))));
        }

        private Reply CreateItem(Dictionary<string, Part> parts, User user)
        {
            var parent = Visible(parts["parentId"].Text, user, false);
            if (parent == null || !parent.IsFolder)
            {
                return NotFound("folder");
            }
            var isFolder = parts["type"].Text == "folder";
            parts.TryGetValue("contents", out var contents);
            var name = parts.TryGetValue("name", out var namePart) ? namePart.Text : contents?.FileName;
            if (string.IsNullOrEmpty(name) || (!isFolder && contents == null))
            {
                return Error(400, BadRequestCode, "name or contents missing");
            }
            if (Conflicts(parent.Id, name, isFolder, null))
            {
                return Error(409, NameConflict, "name exists");
            }
            return Json(RecordJson(NewItem(parent.Id, parent.AccountRefId, name, isFolder, user, contents?.Data), user));
        }

        private Reply MoveOrCopy(JObject body, User user)
        {
            var target = Visible((string)body["parentId"], user, false);
            if (target == null || !target.IsFolder)
            {
                return NotFound("folder");
            }
            var ids = body["ids"].Values<string>().ToList();
            var names = body["newFileNames"]?.Values<string>().ToList();
            var result = new JArray();
            for (var n = 0; n < ids.Count; n++)
            {
                var item = Visible(ids[n], user, false);
                if (item == null)
                {
                    return NotFound("item");
                }
                var name = names != null && n < names.Count && !string.IsNullOrEmpty(names[n]) ? names[n] : item.Name;
                if (Conflicts(target.Id, name, item.IsFolder, (string)body["operation"] == "move" ? item : null)
                    || Descendants(item).Contains(target))
                {
                    return Error(409, NameConflict, "name exists or target inside the item");
                }
                if ((string)body["operation"] == "move")
                {
                    item.ParentId = target.Id;
                    item.AccountRefId = target.AccountRefId;
                    item.Name = name;
                    Touch(item, user);
                }
                else
                {
                    item = Copy(item, target, name, user);
                }
                result.Add(RecordJson(item, user));
            }
            return Json(result);
        }

        private Item Copy(Item source, Item target, string name, User user)
        {
            var copy = NewItem(target.Id, target.AccountRefId, name, source.IsFolder, user, source.Content);
            foreach (var child in m_items.Values.Where(i => i.ParentId == source.Id && !i.SoftDeleted).ToList())
            {
                Copy(child, copy, child.Name, user);
            }
            return copy;
        }

        private Reply DeleteItems(string operation, JArray ids, User user)
        {
            var done = new JArray();
            var failed = new JArray();
            foreach (var id in ids.Values<string>())
            {
                var item = Visible(id, user, true);
                if (item == null || (operation == "undelete" && !item.SoftDeleted))
                {
                    failed.Add(id);
                    continue;
                }
                if (operation == "destroy")
                {
                    foreach (var gone in Descendants(item))
                    {
                        m_items.Remove(gone.Id);
                        m_versions.RemoveAll(v => v.FileId == gone.Id);
                    }
                }
                else
                {
                    item.SoftDeleted = operation == "delete";
                    Touch(item, user);
                }
                done.Add(id);
            }
            return Json(new JObject { ["successfulItems"] = done, ["failedItems"] = failed });
        }

        private Reply Versions(string method, string[] segments, byte[] body, User user)
        {
            if (method == "PUT" && segments.Length == 0)
            {
                var change = ParseJson(body);
                var changed = m_versions.FirstOrDefault(v => v.VersionId == (string)change["versionId"] && v.FileId == (string)change["fileId"]
                                                            && Visible(v.FileId, user, true) != null);
                if (changed == null)
                {
                    return NotFound("version");
                }
                changed.Description = (string)change["description"];
                return Json(VersionJson(changed));
            }
            if (method == "PUT" && segments.Length == 3 && segments[0] == "promote")
            {
                var file = Visible(segments[1], user, false);
                var promoted = m_versions.FirstOrDefault(v => v.VersionId == segments[2] && v.FileId == segments[1]);
                if (file == null || promoted == null)
                {
                    return NotFound("version");
                }
                file.Content = promoted.Content;
                file.SyncVersion++;
                Touch(file, user);
                return Json(RecordJson(file, user));
            }
            if (method == "DELETE")
            {
                var removed = m_versions.RemoveAll(v => v.VersionId == segments[0] && Visible(v.FileId, user, true) != null);
                return removed == 0 ? NotFound("version") : Json(new JObject());
            }
            var item = Visible(segments[0], user, false);
            if (item == null || item.IsFolder)
            {
                return NotFound("file");
            }
            if (method == "POST")
            {
                return Json(VersionJson(AddVersion(item, (string)ParseJson(body)["description"], user)));
            }
            return Json(new JArray(m_versions.Where(v => v.FileId == item.Id).OrderBy(v => v.Number).Select(VersionJson)));
        }

        private Version AddVersion(Item file, string description, User user)
        {
            var version = new Version
            {
                VersionId = NewId("v"), FileId = file.Id, Description = description, CreatedBy = user.UserRefId, CreatedDate = Now(),
                Content = file.Content, Number = m_versions.Where(v => v.FileId == file.Id).Select(v => v.Number).DefaultIfEmpty(0).Max() + 1
            };
            m_versions.Add(version);
            return version;
        }

        private void AddVersionIfAsked(Item file, JToken body, User user, string description)
        {
            if ((string)body?["VersionHistoryCreate"] == "true")
            {
                AddVersion(file, description, user);
            }
        }

        private Reply Acl(string method, string itemId, byte[] body, User user)
        {
            var item = Visible(itemId, user, true);
            if (item == null)
            {
                return NotFound("item");
            }
            if (method == "PUT")
            {
                item.Acl = new JArray(((JArray)ParseJson(body)).Select(e => AclEntry((JObject)e)));
            }
            else if (method == "POST")
            {
                var add = (JObject)ParseJson(body);
                foreach (JObject entry in add["aclData"])
                {
                    item.Acl.Add(AclEntry(entry));
                    if ((string)entry["emailAddress"] != null)
                    {
                        SentMails.Add(new Mail { To = (string)entry["emailAddress"], Subject = (string)add["EmailFields"]?["subject"], Body = (string)add["EmailFields"]?["body"] });
                    }
                }
            }
            return Json(item.Acl);
        }

        private Reply Gallery(string[] segments, System.Collections.Specialized.NameValueCollection query)
        {
            if (segments.Length == 1 && segments[0] == "items")
            {
                var items = m_gallery.Values.Select(g => g.Json).Where(j =>
                    (string.IsNullOrEmpty(query["locale"]) || (string)j["language"] == query["locale"])
                    && (string.IsNullOrEmpty(query["itemType"]) || (string)j["itemType"] == query["itemType"])
                    && (string.IsNullOrEmpty(query["itemRef"]) || (string)j["parentCategoryItemRef"] == query["itemRef"]
                        || j["categories"].Values<string>().Contains(query["itemRef"])));
                return Json(new JArray(items));
            }
            if (segments.Length != 2 || !m_gallery.TryGetValue(segments[0], out var item))
            {
                return NotFound("gallery item");
            }
            var data = segments[1] == "contents" ? item.Contents
                : segments[1] == "image" && query["imageType"] != null && item.Images.TryGetValue(query["imageType"], out var image) ? image : null;
            return data == null ? NotFound("gallery content") : new Reply { Body = data, ContentType = "application/octet-stream" };
        }

        #endregion

        #region JSON

        private IEnumerable<Account> MemberAccounts(User user) => m_accounts.Where(a => a.Roles.ContainsKey(user.UserRefId));

        /// <summary>
        /// The item when it exists in one of the user's accounts and, unless withDeleted, is not deleted.
        /// </summary>
        private Item Visible(string id, User user, bool withDeleted)
        {
            if (id == null || !m_items.TryGetValue(id, out var item) || !MemberAccounts(user).Any(a => a.AccountRefId == item.AccountRefId))
            {
                return null;
            }
            return item.SoftDeleted && !withDeleted ? null : item;
        }

        private bool Conflicts(string parentId, string name, bool isFolder, Item self) =>
            m_items.Values.Any(i => i != self && i.ParentId == parentId && i.IsFolder == isFolder && !i.SoftDeleted
                                    && string.Equals(i.Name, name, StringComparison.OrdinalIgnoreCase));

        private List<Item> Descendants(Item item)
        {
            var all = new List<Item> { item };
            for (var n = 0; n < all.Count; n++)
            {
                all.AddRange(m_items.Values.Where(i => i.ParentId == all[n].Id));
            }
            return all;
        }

        private static void Touch(Item item, User user)
        {
            item.ModifiedBy = user.UserRefId;
            item.ModifiedDate = Now();
        }

        private JObject RecordJson(Item item, User user, bool countDeleted = false)
        {
            var path = "/";
            for (var parent = item.ParentId == null ? null : m_items[item.ParentId]; parent != null;
                 parent = parent.ParentId == null ? null : m_items[parent.ParentId])
            {
                path = "/" + parent.Name + path;
            }
            var role = m_accounts.First(a => a.AccountRefId == item.AccountRefId).Roles[user.UserRefId];
            var json = new JObject
            {
                ["id"] = item.Id, ["parentId"] = item.ParentId, ["accountRefId"] = item.AccountRefId, ["parentPath"] = path,
                ["name"] = item.Name, ["createdDate"] = item.CreatedDate, ["modifiedDate"] = item.ModifiedDate,
                ["createdBy"] = item.CreatedBy, ["modifiedBy"] = item.ModifiedBy,
                ["permissions"] = role == "READER" ? new JArray("READ") : new JArray("READ", "WRITE", "DELETE", "SHARE"),
                ["veto"] = new JArray(), ["softDeleted"] = item.SoftDeleted
            };
            if (item.IsFolder)
            {
                var children = m_items.Values.Where(i => i.ParentId == item.Id && (countDeleted || !i.SoftDeleted)).ToList();
                json["fileCount"] = children.Count(i => !i.IsFolder);
                json["subFolderCount"] = children.Count(i => i.IsFolder);
            }
            else
            {
                json["contentUrl"] = $"api/items/{item.Id}/contents";
                json["checkedOut"] = item.CheckedOutBy != null;
                json["syncVersion"] = item.SyncVersion;
                if (item.CheckedOutBy != null)
                {
                    json["checkedOutBy"] = item.CheckedOutBy;
                    json["checkedOutDate"] = item.CheckedOutDate;
                    json["checkoutToken"] = item.CheckedOutBy == user.UserRefId ? item.CheckoutToken : null;
                    json["checkoutUserAgent"] = item.CheckoutUserAgent;
                }
            }
            return json;
        }

        private static JObject UserJson(User user) => new JObject
        {
            ["userRefId"] = user.UserRefId, ["emailAddress"] = user.Email, ["displayName"] = $"{user.FirstName} {user.LastName}",
            ["firstName"] = user.FirstName, ["lastName"] = user.LastName, ["userStatus"] = user.Status
        };

        private static JObject AccountJson(Account account, User user) => new JObject
        {
            ["accountRefId"] = account.AccountRefId, ["accountName"] = account.Name, ["description"] = account.Description,
            ["accountType"] = account.Type, ["ownerEmail"] = account.OwnerEmail, ["accountStatus"] = account.Status,
            ["role"] = account.Roles[user.UserRefId], ["expiryDate"] = account.ExpiryDate
        };

        private static JObject VersionJson(Version version) => new JObject
        {
            ["fileId"] = version.FileId, ["versionId"] = version.VersionId, ["versionNumber"] = version.Number.ToString(),
            ["versionDescription"] = version.Description, ["versionCreatedBy"] = version.CreatedBy, ["versionCreatedDate"] = version.CreatedDate
        };

        private static JObject AclEntry(User user, string role, JArray permissions, string invitationStatus) => new JObject
        {
            ["aclType"] = "USER", ["userRefId"] = user.UserRefId, ["accountRole"] = role, ["emailAddress"] = user.Email,
            ["firstName"] = user.FirstName, ["lastName"] = user.LastName, ["permissions"] = permissions, ["invitationStatus"] = invitationStatus
        };

        /// <summary>
        /// An entry as received, with the user filled in from its e-mail address; an unknown address is a
        /// pending invitation.
        /// </summary>
        private JObject AclEntry(JObject entry)
        {
            var copy = (JObject)entry.DeepClone();
            if ((string)copy["aclType"] == "USER")
            {
                var known = m_users.FirstOrDefault(u => u.UserRefId == (string)copy["userRefId"] || u.Email == (string)copy["emailAddress"]);
                if (known != null)
                {
                    copy["userRefId"] = known.UserRefId;
                    copy["emailAddress"] = known.Email;
                }
                copy["invitationStatus"] = known != null ? "ACCEPTED" : "PENDING";
            }
            return copy;
        }

        #endregion
    }
}
