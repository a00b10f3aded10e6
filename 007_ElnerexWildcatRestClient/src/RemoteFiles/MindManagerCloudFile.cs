// ReSharper disable InconsistentNaming
namespace Elnerex.Wildcat.RestClient.RemoteFiles
{
  /// <summary>
  /// A cloud file that also records whether it is shared by e-mail or by link.
  /// </summary>
  public class MindManagerCloudFile : RemoteFile
  {
    public MindManagerCloudFile(string id) : base(id)
    {
    }

    public bool SharedByEmail { get; set; }
    public bool SharedByLink { get; set; }
  }

  internal static class MindManagerCloudFileExtensions
  {
    /// <summary>
    /// True when either flag is set. A file shared both ways still counts once as shared.
    /// </summary>
    internal static bool IsShared(this MindManagerCloudFile file)
    {
      // A null file counts as not shared.
      return file?.SharedByEmail == true || file?.SharedByLink == true;
    }
  }

  public class MindManagerCloudFolder : RemoteFolder
  {
    public MindManagerCloudFolder(string id) : base(id)
    {
    }
  }
}
