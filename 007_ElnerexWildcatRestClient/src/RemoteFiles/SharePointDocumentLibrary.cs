/*
 * Recognises and takes apart SharePoint addresses. SharePointShareLinkUri splits a sharing link
 * path of the form /:letter:/access/[sites|personal]/rest into a resource kind, an access kind, a
 * location and a remaining path, and rebuilds a resource URI from the host. SharePointInternalUri
 * reads and builds internal item addresses whose last three path parts are the list id, item id
 * and file name, with '#' (written as %23) marking an absent part. SharePointUtilities wraps both
 * parsers as yes/no checks, hands site checks to General, and holds small helpers for identity
 * claims, share link encoding and braced ids.
 */
using System;
using System.Linq;

using Elnerex.IO.Utilities;

using O365Comm.ApiHelpers;
using O365Comm.Utilities;

// ReSharper disable InconsistentNaming
namespace Elnerex.Wildcat.RestClient.RemoteFiles
{
  internal class SharePointShareLinkUri
  {
    /// <summary>
    /// A string that IsValidHttpOrHttps rejects becomes a null Uri, so Parse returns early and
    /// leaves IsValid false with the default fields.
    /// </summary>
    internal SharePointShareLinkUri(string address) : this(address.IsValidHttpOrHttps() ? new Uri(address) : null)
    {
    }

    internal enum ResourceType
    {
      Undefined,
      Word,
      Excel,
      PowerPoint,
      OneNote,
      PDF,
      Txt,
      Image,
      Video,
      Folder
    }

    internal enum AccessType
    {
      Resticted,
      Shared,
      Global,
      Personal
    }

    internal enum LocationType
    {
      Unknown,
      Site,
      Personal
    }

    internal SharePointShareLinkUri(Uri address)
    {
      Parse(address);
    }

    internal Uri OriginalUri { get; private set; }

    internal Uri ResourceUri { get; private set; }

    internal string Path { get; private set; } = string.Empty;

    internal ResourceType Resource { get; private set; }

    internal AccessType Access { get; private set; }

    internal LocationType Location { get; private set; }

    /// <summary>
    /// Only Resticted links count as not encoded; Shared, Global and Personal links all report
    /// true, and IsShareLinkItemAddress checks this when asked for encoded links.
    /// </summary>
    internal bool IsEncoded
    {
      get { return Access != AccessType.Resticted; }
    }

    internal bool IsValid { get; private set; }

    void Parse(Uri address)
    {
      IsValid = false;
      OriginalUri = address;
      ResourceUri = address;
      Resource = ResourceType.Undefined;
      Access = AccessType.Resticted;
      Location = LocationType.Unknown;
      Path = string.Empty;

      if (address == null ||
         (address.Scheme != Uri.UriSchemeHttp && address.Scheme != Uri.UriSchemeHttps) ||
         address.IsAbsoluteUri == false)
      {
        return;
      }

      // Outer slashes are trimmed so that the first segment is the :letter: marker. At least three
      // segments are needed: the marker, the access letter and one more.
      var segments = address.AbsolutePath.Trim('/').Split('/').ToList();
      if (segments.Count < 3 || segments[0].Length == 0 || segments[1].Length == 0)
        return;

      var resourceTypeMatch = c_resourceTypePattern.Match(segments[0]);
      if (resourceTypeMatch.Success == false)
        return;

      var resource = ResourceType.Undefined;
      // The marker must be letters between two colons. A letter missing from c_resourceTypes
      // leaves Resource Undefined, but parsing goes on.
      if (c_resourceTypes.TryGetValue(resourceTypeMatch.Groups[1].Value, out resource))
        Resource = resource;
      segments.RemoveAt(0);

      var access = AccessType.Resticted;
      // An access letter outside c_accessTypes rejects the whole link.
      if (c_accessTypes.TryGetValue(segments[0], out access) == false)
        return;
      Access = access;
      segments.RemoveAt(0);

      var baseUri = UriPath.GetDomainUri(address);

      // Shared links get an extra sites segment between the host and the rest of the path. The
      // other access kinds put the rest directly under the host.
      if (Access == AccessType.Shared)
        baseUri = UriPath.Combine(baseUri, "sites");

      // ResourceUri is built before the location segment is removed, so a leading sites or
      // personal stays in it.
      ResourceUri = UriPath.Combine(baseUri, segments);

      var location = LocationType.Unknown;
      // segments[0] exists here because the length check left at least one segment. An
      // unrecognised first segment stays in the path, and Location stays Unknown.
      if (c_locationTypes.TryGetValue(segments[0], out location))
      {
        Location = location;
        segments.RemoveAt(0);
      }

      // A link that ends at its location segment, such as /:f:/r/sites, stays invalid because
      // nothing is left for Path.
      if (segments.Count == 0)
        return;

      if (segments.Count > 0)
        Path = string.Join("/", segments);

      IsValid = true;
    }

    private static readonly System.Text.RegularExpressions.Regex c_resourceTypePattern = new System.Text.RegularExpressions.Regex(@"^:([A-Za-z]+):$");

    private static readonly System.Collections.Generic.Dictionary<string, ResourceType> c_resourceTypes = new System.Collections.Generic.Dictionary<string, ResourceType>()
    {
      { "u", ResourceType.Undefined },
      { "w", ResourceType.Word },
      { "x", ResourceType.Excel },
      { "p", ResourceType.PowerPoint },
      { "o", ResourceType.OneNote },
      { "b", ResourceType.PDF },
      { "t", ResourceType.Txt },
      { "i", ResourceType.Image },
      { "v", ResourceType.Video },
      { "f", ResourceType.Folder }
    };

    private static readonly System.Collections.Generic.Dictionary<string, AccessType> c_accessTypes = new System.Collections.Generic.Dictionary<string, AccessType>()
    {
      { "r", AccessType.Resticted },
      { "s", AccessType.Shared },
      { "g", AccessType.Global },
      { "p", AccessType.Personal }
    };

    private static readonly System.Collections.Generic.Dictionary<string, LocationType> c_locationTypes = new System.Collections.Generic.Dictionary<string, LocationType>()
    {
      { "sites", LocationType.Site },
      { "personal", LocationType.Personal }
    };
  }

  public class SharePointUtilities
  {
    /// <summary>
    /// Both the leading i:0#. prefix and a '|' are required. A null claim throws, because
    /// StartsWith is called on it.
    /// </summary>
    public static bool IsEncodedIdentityClaim(string claim)
    {
      return claim.StartsWith(@"i:0#.") && claim.Contains(@"|");
    }

    /// <summary>
    /// Claims that fail the check are returned unchanged. Otherwise the text after the last '|' is
    /// returned, so i:0#.x|a|b gives b.
    /// </summary>
    public static string GetLoginFromEncodedClaim(string claim)
    {
      if (IsEncodedIdentityClaim(claim) == false)
        return claim;

      return claim.Split('|').Last();
    }

    /// <summary>
    /// Strings that are not valid http or https addresses return false before any Uri is built or
    /// General is asked.
    /// </summary>
    public static bool IsOnlineDomainAddress(string address)
    {
      return address.IsValidHttpOrHttps() &&
             General.IsSharepointOnlineUri(new Uri(address));
    }

    /// <summary>
    /// The scheme test is case-insensitive and runs before parsing. The parse then requires a
    /// braced GUID list id in the third-from-last path part.
    /// </summary>
    public static bool IsInternalItemAddress(string address)
    {
      var result = !string.IsNullOrEmpty(address) &&
        (address.StartsWith(Uri.UriSchemeHttps + "://", StringComparison.OrdinalIgnoreCase) ||
         address.StartsWith(Uri.UriSchemeHttp + "://", StringComparison.OrdinalIgnoreCase));
      if (result)
      {
        var sharePointUrl = new SharePointInternalUri(address);
        result = sharePointUrl.IsValid;
      }

      return result;
    }

    /// <summary>
    /// Null or empty input returns false. With isEncoded true, a valid link must also have an
    /// access letter other than Resticted.
    /// </summary>
    public static bool IsShareLinkItemAddress(string address, bool isEncoded = false)
    {
      bool result = !string.IsNullOrEmpty(address);
      if (result)
      {
        SharePointShareLinkUri uri = new SharePointShareLinkUri(address);
        result = uri.IsValid;

        if (result && isEncoded)
          result = uri.IsEncoded;
      }

      return result;
    }

    /// <summary>
    /// Invalid addresses return false without any call. Otherwise the timeout and token go
    /// unchanged to General.IsSharepointSiteUriAsync.
    /// </summary>
    public static async System.Threading.Tasks.Task<bool> IsSiteAddressAsync(string address, int timeout = 0, System.Threading.CancellationToken? cancellationToken = null)
    {
      var result = address.IsValidHttpOrHttps();
      if (result)
        result = await General.IsSharepointSiteUriAsync(new Uri(address), timeout, cancellationToken);
      return result;
    }

    /// <summary>
    /// Blocking counterpart of IsSiteAddressAsync, with the same early false for invalid addresses.
    /// </summary>
    public static bool IsSiteAddress(string address, int timeout = 0, System.Threading.CancellationToken? cancellationToken = null)
    {
      return address.IsValidHttpOrHttps() &&
             General.IsSharepointSiteUri(new Uri(address), timeout, cancellationToken);
    }

    /// <summary>
    /// Produces a base64url form: the UTF-8 bytes are converted to base64, trailing '=' is removed,
    /// '/' becomes '_' and '+' becomes '-', and u! is put in front. For example, ab gives YWI= and
    /// so u!YWI.
    /// </summary>
    internal static string EncodeShareLinkUri(string sharingUri)
    {
      var b64 = System.Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(sharingUri));
      return  "u!" + b64.TrimEnd('=').Replace('/', '_').Replace('+', '-');
    }

    /// <summary>
    /// Adds whichever brace is missing: abc and {abc both become {abc}, and an empty string becomes
    /// {}.
    /// </summary>
    internal static string EnsureCurlyBrackets(string id)
    {
      if (id.StartsWith("{") == false)
        id = "{" + id;
      if (id.EndsWith("}") == false)
        id += "}";
      return id;
    }
  }

  /// <summary>
  /// Holds the parts of an internal item address; Build writes the form that Parse reads back.
  /// </summary>
  internal class SharePointInternalUri
  {
    internal SharePointInternalUri(string fileAddress)
    {
      Parse(fileAddress);
    }

    internal string OriginalUrl { get; private set; }
    internal string SiteUri { get; private set; }
    internal string ListId { get; private set; }
    internal string ItemId { get; private set; }
    internal string FileName { get; private set; }
    internal bool IsValid { get; private set; }
    internal bool HasListId { get { return !String.IsNullOrEmpty(ListId); } }
    internal bool HasItemId { get { return !String.IsNullOrEmpty(ItemId); } }

    /// <summary>
    /// An item id is written only when a list id is present, and a file name only when an item id
    /// is present too. Each skipped part stays '#'.
    /// </summary>
    internal static string Build(string siteUri, string listId, string fileId, string fileName = null)
    {
      var list = "#";
      var item = "#";
      var name = "#";
      if (!String.IsNullOrEmpty(listId))
      {
        list = SharePointUtilities.EnsureCurlyBrackets(listId);
        if (!String.IsNullOrEmpty(fileId))
        {
          item = fileId;
          if (!String.IsNullOrEmpty(fileName))
            name = fileName;
        }
      }
      // The replace runs over the whole combined string, so a '#' inside siteUri or fileName also
      // becomes %23. Parse later turns a part that unescapes to exactly '#' back into null.
      return UriPath.Combine(siteUri, list, item, name).Replace("#", "%23");
    }

    void Parse(string fileAddress)
    {
      OriginalUrl = fileAddress;
      SiteUri = null;
      ListId = null;
      ItemId = null;
      FileName = null;
      IsValid = false;

      // Everything is lowercased before splitting, so ListId, ItemId, FileName and SiteUri come
      // out in lower case while OriginalUrl keeps the input.
      fileAddress = fileAddress.ToLower();

      if (!fileAddress.Equals(k_spRoot))
      {
        var lastElems = fileAddress.Split('/');
        if (lastElems.Length > 0)
        {
          var val = Uri.UnescapeDataString(lastElems[lastElems.Length - 1]);
          FileName = (val.Equals(k_noItemSymbol)) ? null : val;
        }
        if (lastElems.Length > 1)
        {
          var val = Uri.UnescapeDataString(lastElems[lastElems.Length - 2]);
          ItemId = (val.Equals(k_noItemSymbol)) ? null : val;
        }
        if (lastElems.Length > 2)
        {
          var urlListElem = lastElems[lastElems.Length - 3];
          var val = Uri.UnescapeDataString(urlListElem);
          ListId = (val.Equals(k_noItemSymbol)) ? null : val;
          // SiteUri ends where the text of the list part first appears in the address, keeping the
          // trailing slash. If that position is 0, SiteUri is the whole address.
          var indexToCut = fileAddress.IndexOf(urlListElem);
          if (indexToCut > 0)
            SiteUri = fileAddress.Substring(0, indexToCut);
          else
            SiteUri = fileAddress;
        }

        var empty = Guid.Empty;
        // Only the list id decides validity: it must be wrapped in braces and parse as a GUID. A
        // missing item id or file name does not matter.
        IsValid = !String.IsNullOrEmpty(ListId) &&
                   ListId[0] == '{' && ListId[ListId.Length - 1] == '}' &&
                   Guid.TryParse(ListId, out empty);
      }
    }

    /// <summary>
    /// An address equal to this value skips parsing and stays invalid, with all parts null.
    /// </summary>
    private const string k_spRoot = "0";
    private const string k_noItemSymbol = "#";
  }
}
