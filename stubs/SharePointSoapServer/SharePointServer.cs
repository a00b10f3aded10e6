// Stand-in for a SharePoint server's SOAP web services that 005 DraraVan calls: Lists.asmx (GetListCollection,
// GetList), Views.asmx (GetViewCollection), Webs.asmx (GetWeb, GetWebCollection) and UserGroup.asmx
// (GetUserLoginFromEmail, GetAllUserCollectionFromWeb, GetUserCollectionFromSite, GetGroupCollectionFromWeb), plus a
// plain GET of a site's page. It listens on 127.0.0.1 at the given port and answers from a site store filled through
// its methods (webs, lists with fields and views, users, groups). Every request needs the credentials (HTTP Basic,
// user as "DOMAIN\name") of a store user that has a password; others get 401.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using System.Threading;
using System.Xml.Linq;

namespace SharePointSoapServer
{
    /// <summary>
    /// Each request is handled under the lock on m_webs, which the Add methods also take. The
    /// sign-in check comes first, then the web is found from the path before "/_vti_bin/", and the
    /// SOAP body's first child is dispatched by service file and operation name. The result is
    /// wrapped in an operation "Response"/"Result" envelope. Exceptions become a 500 SOAP fault,
    /// and 401 replies carry a Basic challenge. Users and groups draw their IDs from the one shared
    /// counter.
    /// </summary>
    public class SharePointServer : StandIns.StandInServer
    {
        public class User { public int ID; public string LoginName, Name, Email, Password; public bool IsSiteAdmin; }
        public class Field { public string Name, DisplayName, Type; }
        public class SiteList
        {
            public string ID, Title, Description; public int ServerTemplate; public List<Field> Fields = new List<Field>();
            /// <summary>The views' display names, the default view first; a new list has SharePoint's "All Items".</summary>
            public List<string> Views = new List<string> { "All Items" };
        }
        public class SiteGroup { public int ID; public string Name, Description; public List<User> Members = new List<User>(); }
        public class Web
        {
            public string Path, Title, Description;
            public List<SiteList> Lists = new List<SiteList>();
            public List<User> Users = new List<User>();
            public List<SiteGroup> Groups = new List<SiteGroup>();
        }

        static readonly XNamespace Soap = "http://schemas.xmlsoap.org/soap/envelope/";
        static readonly XNamespace SP = "http://schemas.microsoft.com/sharepoint/soap/";
        static readonly XNamespace DirectoryNs = "http://schemas.microsoft.com/sharepoint/soap/directory/";

        private readonly List<Web> m_webs = new List<Web>();
        private readonly List<User> m_users = new List<User>();
        private int m_nextId;

        public SharePointServer(int port) : base(port)
        {
        }

        public static void Main(string[] args)
        {
            using (var server = new SharePointServer(args.Length > 0 ? int.Parse(args[0]) : 5081))
            {
                server.Start();
                Web root = server.AddWeb("/", "Demo", "Demo site");
                root.Users.Add(server.AddUser(@"DEMO\demo", "Demo User", "demo@example.com", "demo"));
                Console.WriteLine($"{server.Address}  user DEMO\\demo, password demo");
                Console.WriteLine("Press Enter to stop.");
                Console.ReadLine();
            }
        }

        #region Store

        /// <summary>Adds a web (site) at a server path such as "/" or "/sites/team/".</summary>
        public Web AddWeb(string path, string title, string description)
        {
            var web = new Web { Path = "/" + path.Trim('/') + (path.Trim('/').Length > 0 ? "/" : ""), Title = title, Description = description };
            lock (m_webs) m_webs.Add(web);
            return web;
        }

        /// <summary>Adds a user of the site collection; only one with a password can sign in.</summary>
        public User AddUser(string loginName, string name, string email, string password = null)
        {
            var user = new User { ID = Interlocked.Increment(ref m_nextId), LoginName = loginName, Name = name, Email = email, Password = password };
            lock (m_webs) m_users.Add(user);
            return user;
        }

        public SiteList AddList(Web web, string title, int serverTemplate, params Field[] fields)
        {
            var list = new SiteList { ID = "{" + Guid.NewGuid().ToString().ToUpperInvariant() + "}", Title = title, ServerTemplate = serverTemplate };
            list.Fields.AddRange(fields);
            lock (m_webs) web.Lists.Add(list);
            return list;
        }

        public SiteGroup AddGroup(Web web, string name, string description, params User[] members)
        {
            var group = new SiteGroup { ID = Interlocked.Increment(ref m_nextId), Name = name, Description = description };
            group.Members.AddRange(members);
            lock (m_webs) web.Groups.Add(group);
            return group;
        }

        #endregion

        protected override void Handle(HttpListenerContext context)
        {
            int status = 200;
            string body;
            try
            {
                lock (m_webs)
                {
                    body = Handle(context.Request, ref status);
                }
            }
            catch (Exception e)
            {
                status = 500;
                // The fault here holds only faultcode and faultstring, unlike SharePoint, whose
                // SOAP faults also carry a detail element with an errorstring and usually an
                // errorcode.
                body = Envelope(new XElement(Soap + "Fault", new XElement("faultcode", "soap:Server"), new XElement("faultstring", e.Message)));
            }
            if (status == 401)
            {
                context.Response.AddHeader("WWW-Authenticate", "Basic realm=\"SharePoint\"");
            }
            Write(context.Response, status, Encoding.UTF8.GetBytes(body), body.StartsWith("<html>") ? "text/html" : "text/xml; charset=utf-8");
        }

        User SignedIn(HttpListenerRequest request)
        {
            string header = request.Headers["Authorization"];
            if (header == null || !header.StartsWith("Basic ", StringComparison.OrdinalIgnoreCase))
            {
                return null;
            }
            string pair = Encoding.UTF8.GetString(Convert.FromBase64String(header.Substring(6).Trim()));
            int colon = pair.IndexOf(':');
            if (colon < 0)
            {
                return null;
            }
            string login = pair.Substring(0, colon), password = pair.Substring(colon + 1);
            return m_users.FirstOrDefault(u => u.Password != null && u.Password == password && string.Equals(u.LoginName, login, StringComparison.OrdinalIgnoreCase));
        }

        Web FindWeb(string path)
        {
            path = "/" + path.Trim('/') + (path.Trim('/').Length > 0 ? "/" : "");
            return m_webs.FirstOrDefault(w => string.Equals(w.Path, path, StringComparison.OrdinalIgnoreCase));
        }

        string Handle(HttpListenerRequest request, ref int status)
        {
            if (SignedIn(request) == null)
            {
                status = 401;
                return "<html>401 UNAUTHORIZED</html>";
            }
            string path = Uri.UnescapeDataString(request.Url.AbsolutePath);
            int vti = path.IndexOf("/_vti_bin/", StringComparison.OrdinalIgnoreCase);
            Web web = FindWeb(vti < 0 ? path : path.Substring(0, vti + 1));
            if (web == null)
            {
                status = 404;
                return "<html>404 NOT FOUND</html>";
            }
            if (vti < 0)
            {
                return $"<html><head><title>{web.Title}</title></head></html>";
            }

            string service = path.Substring(vti + "/_vti_bin/".Length).ToLowerInvariant();
            XElement call;
            using (var reader = new StreamReader(request.InputStream, Encoding.UTF8))
            {
                call = XDocument.Load(reader).Root.Element(Soap + "Body").Elements().First();
            }
            string operation = call.Name.LocalName;
            XNamespace ns = service == "usergroup.asmx" ? DirectoryNs : SP;
            XElement result;
            switch (service + " " + operation)
            {
                case "lists.asmx GetListCollection":
                    result = new XElement(ns + "Lists", web.Lists.Select(l => ListElement(web, l)));
                    break;
                case "lists.asmx GetList":
                    SiteList list = FindList(web, (string)call.Element(ns + "listName"));
                    result = ListElement(web, list);
                    result.Add(new XElement(ns + "Fields", list.Fields.Select(f => new XElement(ns + "Field",
                        new XAttribute("Name", f.Name), new XAttribute("DisplayName", f.DisplayName ?? f.Name), new XAttribute("Type", f.Type)))));
                    break;
                case "views.asmx GetViewCollection":
                    // Each View here has only DisplayName and DefaultView, unlike SharePoint's
                    // GetViewCollection, whose views also carry attributes such as the view's GUID
                    // Name and its Url.
                    result = new XElement(ns + "Views", FindList(web, (string)call.Element(ns + "listName")).Views.Select((v, i) =>
                        new XElement(ns + "View", new XAttribute("DisplayName", v), new XAttribute("DefaultView", i == 0 ? "TRUE" : "FALSE"))));
                    break;
                case "webs.asmx GetWeb":
                    Web asked = FindWeb(new Uri((string)call.Element(ns + "webUrl")).AbsolutePath);
                    if (asked == null)
                    {
                        throw new InvalidOperationException("Web does not exist: " + (string)call.Element(ns + "webUrl"));
                    }
                    result = WebElement(asked);
                    result.Add(new XAttribute("Description", asked.Description ?? ""));
                    break;
                case "webs.asmx GetWebCollection":
                    // the direct sub-sites: one path segment below this web
                    result = new XElement(ns + "Webs", m_webs
                        .Where(w => w.Path.Length > web.Path.Length && w.Path.StartsWith(web.Path, StringComparison.OrdinalIgnoreCase)
                                    && w.Path.Substring(web.Path.Length).TrimEnd('/').IndexOf('/') < 0)
                        .Select(WebElement));
                    break;
                case "usergroup.asmx GetUserLoginFromEmail":
                    result = new XElement(ns + operation, call.Element(ns + "emailXml").Descendants().Where(e => e.Name.LocalName == "User").Select(e =>
                    {
                        string email = (string)e.Attribute("Email");
                        User user = m_users.FirstOrDefault(u => string.Equals(u.Email, email, StringComparison.OrdinalIgnoreCase));
                        return new XElement(ns + "User", new XAttribute("Email", email ?? ""), new XAttribute("Login", user?.LoginName ?? ""),
                            new XAttribute("DisplayName", user?.Name ?? ""), new XAttribute("SiteUser", user != null ? "1" : "0"));
                    }));
                    break;
                case "usergroup.asmx GetAllUserCollectionFromWeb":
                    // the web's own users and the members of its groups
                    result = new XElement(ns + operation, new XElement(ns + "Users",
                        web.Users.Concat(web.Groups.SelectMany(g => g.Members)).Distinct().Select(u => UserElement(ns, u))));
                    break;
                case "usergroup.asmx GetUserCollectionFromSite":
                    result = new XElement(ns + operation, new XElement(ns + "Users", m_users.Select(u => UserElement(ns, u))));
                    break;
                case "usergroup.asmx GetGroupCollectionFromWeb":
                    result = new XElement(ns + operation, new XElement(ns + "Groups", web.Groups.Select(g => new XElement(ns + "Group",
                        new XAttribute("ID", g.ID), new XAttribute("Name", g.Name), new XAttribute("Description", g.Description ?? "")))));
                    break;
                default:
                    throw new InvalidOperationException("Unknown operation " + operation + " of " + service);
            }
            return Envelope(new XElement(ns + operation + "Response", new XElement(ns + operation + "Result", result)));
        }

        static SiteList FindList(Web web, string listName)
        {
            SiteList list = web.Lists.FirstOrDefault(l => string.Equals(l.ID, listName, StringComparison.OrdinalIgnoreCase) || string.Equals(l.Title, listName, StringComparison.OrdinalIgnoreCase));
            if (list == null)
            {
                throw new InvalidOperationException("List does not exist: " + listName);
            }
            return list;
        }

        XElement ListElement(Web web, SiteList l)
        {
            // Only template 101 gets BaseType 1 and a library-style URL here, unlike SharePoint,
            // where other library templates such as the picture library also have BaseType 1.
            // DefaultViewUrl is built from the Title, whereas SharePoint uses the list's URL
            // folder, which can differ from its title.
            return new XElement(SP + "List", new XAttribute("ID", l.ID), new XAttribute("Title", l.Title), new XAttribute("Description", l.Description ?? ""),
                new XAttribute("ServerTemplate", l.ServerTemplate), new XAttribute("BaseType", l.ServerTemplate == 101 ? 1 : 0),
                new XAttribute("DefaultViewUrl", web.Path + (l.ServerTemplate == 101 ? "" : "Lists/") + l.Title + "/AllItems.aspx"));
        }

        XElement WebElement(Web w)
        {
            return new XElement(SP + "Web", new XAttribute("Title", w.Title), new XAttribute("Url", new Uri(Address, w.Path).ToString().TrimEnd('/')));
        }

        static XElement UserElement(XNamespace ns, User u)
        {
            return new XElement(ns + "User", new XAttribute("ID", u.ID), new XAttribute("Name", u.Name), new XAttribute("LoginName", u.LoginName),
                new XAttribute("Email", u.Email ?? ""), new XAttribute("IsSiteAdmin", u.IsSiteAdmin ? "True" : "False"));
        }

        static string Envelope(XElement content)
        {
            return new XDocument(new XElement(Soap + "Envelope", new XAttribute(XNamespace.Xmlns + "soap", Soap), new XElement(Soap + "Body", content))).ToString(SaveOptions.DisableFormatting);
        }
    }
}
