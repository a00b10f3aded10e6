// Stand-in for the desktop server and its cloud storage that 007's MindManagerCloudPlace calls through
// DesktopServerClient, under "/api/v1/": "me", "newToken", "subscription-verify" (the licence answer
// always refuses) and "storage/" (info, list, check, init, create, rename, move, copy, delete, share
// info), with files kept in memory and up/downloaded through presigned addresses "/files/{key}" that
// this server serves itself. Sign-in is a plain stand-in: SignIn hands out the tokens.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Security.Cryptography;
using Newtonsoft.Json.Linq;
using StandIns;

namespace CloudStorageServer
{
    /// <summary>
    /// Keeps users, the item tree (Parent links, null being a user's root), tokens and presigned
    /// keys in memory, guarded by m_lock. Handle sends "/files/" paths to HandleFile. Every
    /// "/api/v1/" call except newToken passes Authenticate and then Route, which takes the target
    /// as an item uuid or a folder path, checks read access and picks a handler from the method,
    /// whether an item was found and the action query value. A StorageException at any step becomes
    /// an answer with its status and code. File bytes never appear in API answers: Presign stores a
    /// key for one GET or PUT, and HandleFile removes that key before it serves or replaces the
    /// content. Main also starts InnovationCloudServer and SocketIoServer on the next two ports.
    /// </summary>
    public class CloudStorageServer : StandInServer
    {
        public class User { public string Id, Username, Email, FirstName, LastName; }

        public class Item
        {
            public string Uuid, Name, Type;
            public Item Parent;
            public User Owner;
            public byte[] Content = new byte[0];
            public DateTime CreatedAt, UpdatedAt;
            public bool LinkRead, LinkWrite;
            public Dictionary<User, bool> SharedWith = new Dictionary<User, bool>();
            public bool IsFolder => Type == "folder";
        }

        class Token { public User User; public string RefreshToken; public DateTime Expires; }
        class Presigned { public Item Item; public string Method; }

        private readonly object m_lock = new object();
        private readonly List<User> m_users = new List<User>();
        private readonly List<Item> m_items = new List<Item>();
        private readonly Dictionary<string, User> m_refreshTokens = new Dictionary<string, User>();
        private readonly Dictionary<string, Token> m_idTokens = new Dictionary<string, Token>();
        private readonly Dictionary<string, Presigned> m_presigned = new Dictionary<string, Presigned>();

        public CloudStorageServer(int port) : base(port)
        {
        }

        public TimeSpan TokenLifetime { get; set; } = TimeSpan.FromHours(1);

        /// <summary>The users whose storage was prepared by "init".</summary>
        public HashSet<string> InitializedEmails { get; } = new HashSet<string>();

        public static void Main(string[] args)
        {
            int port = args.Length > 0 ? int.Parse(args[0]) : 5090;
            using (var storage = new CloudStorageServer(port))
            using (var services = new InnovationCloudServer(port + 1))
            using (var socket = new SocketIoServer(port + 2))
            {
                storage.Start();
                services.Start();
                socket.Start();
                var tokens = storage.SignIn(storage.AddUser("demo", "demo@example.com", "Demo", "User"));
                Console.WriteLine($"desktop server {storage.Address}  id token {tokens.IdToken}  refresh token {tokens.RefreshToken}");
                Console.WriteLine($"Auth0/Crowdcast/Intercom {services.Address}  Socket.IO {socket.Address}");
                Console.WriteLine("Press Enter to stop.");
                Console.ReadLine();
            }
        }

        #region Store

        public User AddUser(string username, string email, string firstName, string lastName)
        {
            lock (m_lock)
            {
                var user = new User { Id = Guid.NewGuid().ToString("N"), Username = username, Email = email, FirstName = firstName, LastName = lastName };
                m_users.Add(user);
                return user;
            }
        }

        /// <summary>The sign-in service's part: a refresh token and a first id token.</summary>
        public (string IdToken, string RefreshToken) SignIn(User user)
        {
            lock (m_lock)
            {
                var refreshToken = Guid.NewGuid().ToString("N");
                m_refreshTokens[refreshToken] = user;
                return (IssueIdToken(user, refreshToken), refreshToken);
            }
        }

        public void ExpireIdTokens()
        {
            lock (m_lock)
            {
                foreach (var token in m_idTokens.Values)
                {
                    token.Expires = DateTime.MinValue;
                }
            }
        }

        /// <summary>A file of the owner at the folder path ("/" or "/a/b/"), as the web client would store it.</summary>
        public Item AddFile(User owner, string folderPath, string name, byte[] content)
        {
            lock (m_lock)
            {
                var item = NewItem(owner, FindFolder(owner, folderPath), name, "file");
                item.Content = content;
                return item;
            }
        }

        /// <summary>Shares the item with the user, as the share page does.</summary>
        public void Share(Item item, User user, bool canWrite)
        {
            lock (m_lock)
            {
                item.SharedWith[user] = canWrite;
            }
        }

        public Item Find(User owner, string folderPath, string name)
        {
            lock (m_lock)
            {
                var folder = FindFolder(owner, folderPath);
                return m_items.FirstOrDefault(i => i.Owner == owner && i.Parent == folder && i.Name == name);
            }
        }

        private string IssueIdToken(User user, string refreshToken)
        {
            var idToken = Guid.NewGuid().ToString("N");
            m_idTokens[idToken] = new Token { User = user, RefreshToken = refreshToken, Expires = DateTime.UtcNow + TokenLifetime };
            return idToken;
        }

        private Item NewItem(User owner, Item parent, string name, string type)
        {
            var item = new Item { Uuid = Guid.NewGuid().ToString(), Name = name, Type = type, Parent = parent, Owner = owner, CreatedAt = DateTime.UtcNow, UpdatedAt = DateTime.UtcNow };
            m_items.Add(item);
            return item;
        }

        /// <summary>The folder at "/a/b/" (null for the root "/"); a missing folder throws.</summary>
        private Item FindFolder(User owner, string path)
        {
            Item folder = null;
            foreach (var name in path.Split(new[] { '/' }, StringSplitOptions.RemoveEmptyEntries))
            {
                folder = m_items.FirstOrDefault(i => i.Owner == owner && i.IsFolder && i.Parent == folder && i.Name == name)
                    ?? throw new StorageException(404, "not_found", $"No folder {path}.");
            }
            return folder;
        }

        private static string PathOf(Item folder)
        {
            return folder == null ? "/" : PathOf(folder.Parent) + folder.Name + "/";
        }

        private IEnumerable<Item> Children(User owner, Item folder)
        {
            return m_items.Where(i => i.Owner == owner && i.Parent == folder);
        }

        private static bool CanRead(Item item, User user) => item.Owner == user || item.SharedWith.ContainsKey(user) || (item.Parent != null && CanRead(item.Parent, user));
        private static bool CanWrite(Item item, User user) => item.Owner == user || (item.SharedWith.TryGetValue(user, out var write) && write);

        private static string Hash(byte[] content)
        {
            using (var md5 = MD5.Create())
            {
                return BitConverter.ToString(md5.ComputeHash(content)).Replace("-", "").ToLowerInvariant();
            }
        }

        /// <summary>A name not yet used in the folder: "name", else "name (1)", "name (2)", ... before the extension.</summary>
        private string FreeName(User owner, Item folder, string name, bool isFile)
        {
            var used = new HashSet<string>(Children(owner, folder).Select(i => i.Name), StringComparer.OrdinalIgnoreCase);
            var extension = isFile ? System.IO.Path.GetExtension(name) : string.Empty;
            var stem = name.Substring(0, name.Length - extension.Length);
            var free = name;
            for (int i = 1; used.Contains(free); i++)
            {
                free = $"{stem} ({i}){extension}";
            }
            return free;
        }

        #endregion Store

        #region Requests

        class StorageException : Exception
        {
            public StorageException(int status, string code, string message) : base(message) { Status = status; Code = code; }
            public int Status { get; }
            public string Code { get; }
        }

        protected override void Handle(HttpListenerContext context)
        {
            var request = context.Request;
            var path = Uri.UnescapeDataString(request.Url.AbsolutePath);
            try
            {
                if (path.StartsWith("/files/"))
                {
                    HandleFile(context, path.Substring("/files/".Length));
                    return;
                }
                if (!path.StartsWith("/api/v1/"))
                {
                    throw new StorageException(404, "not_found", "Unknown address.");
                }
                var endPoint = path.Substring("/api/v1/".Length);
                var body = request.HttpMethod == "GET" || request.HttpMethod == "DELETE" ? null : ReadBody(request);
                JToken answer;
                lock (m_lock)
                {
                    answer = endPoint == "newToken" ? NewToken(body) : Route(request, endPoint, Authenticate(request));
                }
                Write(context.Response, 200, answer);
            }
            catch (StorageException e)
            {
                Write(context.Response, e.Status, Error(e.Code, e.Message));
            }
        }

        private User Authenticate(HttpListenerRequest request)
        {
            var header = request.Headers["Authorization"] ?? string.Empty;
            if (!header.StartsWith("ID-Token ") || !m_idTokens.TryGetValue(header.Substring("ID-Token ".Length), out var token) || token.Expires < DateTime.UtcNow)
            {
                throw new StorageException(401, "unauthenticated", "The id token is missing or expired.");
            }
            return token.User;
        }

        private JToken NewToken(string body)
        {
            var refreshToken = (string)JObject.Parse(body)["refresh_token"] ?? string.Empty;
            if (!m_refreshTokens.TryGetValue(refreshToken, out var user))
            {
                throw new StorageException(401, "invalid_grant", "Unknown refresh token.");
            }
            return new JObject { ["id_token"] = IssueIdToken(user, refreshToken) };
        }

        private JToken Route(HttpListenerRequest request, string endPoint, User user)
        {
            if (endPoint == "me" && request.HttpMethod == "GET")
            {
                return new JObject { ["id"] = user.Id, ["username"] = user.Username, ["email"] = user.Email };
            }
            if (endPoint == "subscription-verify")
            {
                return new JObject { ["eligible"] = false, ["reason"] = "No cloud licence for this account." };
            }
            if (endPoint != "storage" && !endPoint.StartsWith("storage/"))
            {
                throw new StorageException(404, "not_found", "Unknown address.");
            }
            var query = request.QueryString;
            var target = endPoint.Substring("storage".Length);
            var item = m_items.FirstOrDefault(i => i.Uuid == target.Trim('/'));
            if (item == null && Guid.TryParse(target.Trim('/'), out _))
            {
                throw new StorageException(404, "not_found", $"No item {target.Trim('/')}.");
            }
            if (item != null && !CanRead(item, user))
            {
                throw new StorageException(403, "access_denied", "The item is not shared with you.");
            }
            var action = query["action"];
            switch (request.HttpMethod + " " + (item != null ? "item" : "path") + " " + action)
            {
                case "GET item info": return new JObject { ["info"] = Info(item, user, query["type"]) };
                case "GET item ": return new JObject { ["url"] = Presign(item, "GET") };
                case "PUT item ": return new JObject { ["url"] = Presign(Writable(item, user), "PUT") };
                case "PUT item rename": return Rename(Writable(item, user), query["name"]);
                case "PUT item move": return Move(Writable(item, user), user, query["destinationPath"]);
                case "POST item copy": return Copy(item, user);
                case "DELETE item ": return Delete(Writable(item, user));
                case "POST path init":
                    InitializedEmails.Add(query["email"]);
                    return new JObject();
                case "GET path list": return List(user, target, query["type"], int.Parse(query["limit"] ?? "500"));
                case "GET path check": return new JObject { ["fileNameBase"] = FreeName(user, FindFolder(user, target), query["desiredBaseName"], query["type"] == "file") };
                case "POST path ": return Create(user, target, query["type"]);
                default: throw new StorageException(400, "invalid_request", $"{request.HttpMethod} {endPoint} action={action} is not known.");
            }
        }

        private static Item Writable(Item item, User user)
        {
            return CanWrite(item, user) ? item : throw new StorageException(403, "access_denied", "You may only read this item.");
        }

        private JObject Info(Item item, User user, string type)
        {
            if (type == "share")
            {
                return new JObject
                {
                    ["emails"] = new JArray(item.SharedWith.Select(s => new JObject
                    {
                        ["email"] = s.Key.Email, ["firstName"] = s.Key.FirstName, ["lastName"] = s.Key.LastName,
                        ["permissions"] = new JObject { ["canRead"] = true, ["canWrite"] = s.Value }
                    })),
                    ["link"] = new JObject { ["permission"] = new JObject { ["canRead"] = item.LinkRead, ["canWrite"] = item.LinkWrite } }
                };
            }
            var permissions = new JObject { ["canRead"] = true, ["canWrite"] = CanWrite(item, user), ["isOwner"] = item.Owner == user };
            if (type == "permissions")
            {
                return permissions;
            }
            var info = ItemJson(item);
            info.Merge(permissions);
            return info;
        }

        private static JObject ItemJson(Item item)
        {
            return new JObject
            {
                ["uuid"] = item.Uuid, ["name"] = item.Name, ["path"] = PathOf(item.Parent), ["type"] = item.Type,
                ["size"] = item.Content.Length, ["hash"] = Hash(item.Content),
                ["createdAt"] = item.CreatedAt.ToString("o"), ["updatedAt"] = item.UpdatedAt.ToString("o"),
                ["sharedByEmail"] = item.SharedWith.Count > 0, ["sharedByLink"] = item.LinkRead || item.LinkWrite,
                ["owner"] = new JObject { ["email"] = item.Owner.Email, ["firstName"] = item.Owner.FirstName, ["lastName"] = item.Owner.LastName }
            };
        }

        private JToken List(User user, string path, string type, int limit)
        {
            var children = type == "shared"
                ? m_items.Where(i => !i.IsFolder && i.Owner != user && i.SharedWith.ContainsKey(user))
                : Children(user, FindFolder(user, path));
            return new JObject
            {
                [type] = new JObject { ["path"] = path, ["type"] = type, ["children"] = new JArray(children.Take(limit).Select(ItemJson)) }
            };
        }

        private JToken Create(User user, string path, string type)
        {
            var isFolder = type == "folder";
            var trimmed = path.TrimEnd('/');
            var slash = trimmed.LastIndexOf('/');
            var folder = FindFolder(user, trimmed.Substring(0, slash + 1));
            var name = trimmed.Substring(slash + 1);
            if (name.Length == 0 || Children(user, folder).Any(i => string.Equals(i.Name, name, StringComparison.OrdinalIgnoreCase)))
            {
                throw new StorageException(409, "name_conflict", $"An item named {name} already exists.");
            }
            var item = NewItem(user, folder, name, isFolder ? "folder" : "file");
            var answer = ItemJson(item);
            if (!isFolder)
            {
                answer["url"] = Presign(item, "PUT");
            }
            return answer;
        }

        private JToken Rename(Item item, string name)
        {
            if (Children(item.Owner, item.Parent).Any(i => i != item && string.Equals(i.Name, name, StringComparison.OrdinalIgnoreCase)))
            {
                throw new StorageException(409, "name_conflict", $"An item named {name} already exists.");
            }
            item.Name = name;
            item.UpdatedAt = DateTime.UtcNow;
            return ItemJson(item);
        }

        private JToken Move(Item item, User user, string destinationPath)
        {
            var folder = FindFolder(user, destinationPath);
            for (var f = folder; f != null; f = f.Parent)
            {
                if (f == item)
                {
                    throw new StorageException(400, "invalid_move", "A folder cannot go into itself.");
                }
            }
            item.Parent = folder;
            item.UpdatedAt = DateTime.UtcNow;
            return ItemJson(item);
        }

        /// <summary>A copy "name_Copy.ext" beside the file; {} when that name is taken.</summary>
        private JToken Copy(Item item, User user)
        {
            var extension = System.IO.Path.GetExtension(item.Name);
            var name = item.Name.Substring(0, item.Name.Length - extension.Length) + "_Copy" + extension;
            var folder = item.Owner == user ? item.Parent : null;
            if (Children(user, folder).Any(i => string.Equals(i.Name, name, StringComparison.OrdinalIgnoreCase)))
            {
                return new JObject();
            }
            var copy = NewItem(user, folder, name, item.Type);
            copy.Content = item.Content;
            return ItemJson(copy);
        }

        private JToken Delete(Item item)
        {
            foreach (var child in m_items.Where(i => i.Parent == item).ToList())
            {
                Delete(child);
            }
            m_items.Remove(item);
            return new JObject();
        }

        private string Presign(Item item, string method)
        {
            if (item.IsFolder)
            {
                throw new StorageException(400, "invalid_type", "A folder has no content.");
            }
            var key = Guid.NewGuid().ToString("N");
            m_presigned[key] = new Presigned { Item = item, Method = method };
            return new Uri(Address, "files/" + key).ToString();
        }

        /// <summary>The presigned address: GET the content, or PUT new content; each address serves once.</summary>
        private void HandleFile(HttpListenerContext context, string key)
        {
            Presigned presigned;
            lock (m_lock)
            {
                if (!m_presigned.TryGetValue(key, out presigned) || presigned.Method != context.Request.HttpMethod)
                {
                    throw new StorageException(403, "access_denied", "The address is not valid.");
                }
                m_presigned.Remove(key);
            }
            if (presigned.Method == "GET")
            {
                Write(context.Response, 200, presigned.Item.Content, "application/octet-stream");
                return;
            }
            var content = ReadBytes(context.Request);
            lock (m_lock)
            {
                presigned.Item.Content = content;
                presigned.Item.UpdatedAt = DateTime.UtcNow;
            }
            Write(context.Response, 200, new byte[0], "text/plain");
        }

        #endregion Requests
    }
}
