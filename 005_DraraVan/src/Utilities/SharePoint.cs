/*
 * Builds item-creation URIs for a list container and splits member strings of the form id;#name,
 * plus date formatting that hands off to ISODateTime. All methods are static and keep no state.
 */
using System;
using System.Web.Services.Protocols;
using System.Runtime.CompilerServices;

namespace DraraVan.Utilities
{
  public class SharePoint
  {
    private const string cLayouts					              = "_layouts";
    private const string cUploadForm				            = "Upload.aspx";
    private const string cRootFolder				            = "RootFolder";
    
    public const string cSharePointVersionHeader          = "MicrosoftSharePointTeamServices";

    public static Uri BuildCreateUri(Uri containerUri, string path, bool isFolder)
    {
      Uri createUri = null;
      // A null container gives null instead of an exception.
      if (containerUri == null) return createUri;

      // A null, empty or whitespace-only path means the container itself; a folder request then
      // only adds "?Type=1".
      if (path == null || path.Length == 0 || path.Trim().Length == 0)
      {
        if (isFolder == false)
        {
          createUri = containerUri;
        }
        else
        { // Is a Folder
          createUri = new Uri(containerUri.ToString() + "?Type=1");
        }
      }
      else
      {
        // Paths get a leading slash, so "Docs" as a folder yields the container followed by
        // "?RootFolder=/Docs&Type=1".
        if (!path.StartsWith("/"))
        {
          path = "/" + path;
        }
        if (isFolder == false)
        {
          createUri = new Uri(containerUri.ToString() + "?" + cRootFolder + "=" + path);
        }
        else
        { // Is a Folder
          createUri = new Uri(containerUri.ToString() + "?" + cRootFolder + "=" + path + "&Type=1");
        }
      }
      return createUri;
    }

    public static string ParseSPMemberToID(string spMember)
    {
      // Split always returns at least one element, so "12;#Team" gives "12" and a string without
      // ';' comes back whole; a null string throws.
      string[] splitMember = spMember.Split(';');
      if (splitMember != null && splitMember.Length > 0) return splitMember[0];
      return "";
    }

    public static string ParseSPMemberToDisplayName(string spMember)
    {
      string[] splitMember = spMember.Split(';');
      if (splitMember != null && splitMember.Length > 0)
      {
        // Takes the last segment and drops one leading '#', so "12;#Team" gives "Team".
        string displayName = splitMember[splitMember.Length - 1];
        if (displayName.StartsWith("#"))
        {
          displayName = displayName.Substring(1);
        }
        return displayName;
      }
      return "";
    }

    public static string ToDateFormat(DateTime dt)
    {
      ISODateTime isodt = new ISODateTime(dt);
      // ToZuluString converts to UTC first, while the date-only form below keeps the calendar date
      // as stored and fixes the time at T00:00:00Z.
      return isodt.ToZuluString();
    }

    public static string ToDateOnlyFormat(DateTime dt)
    {
      ISODateTime isodt = new ISODateTime(dt);
      return isodt.ToDateOnlyString();
    }
  }
}
