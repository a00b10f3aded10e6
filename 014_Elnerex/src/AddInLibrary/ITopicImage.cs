using System.IO;

namespace Elnerex.AddInLibrary
{
    /// <summary>
    /// The image shown in a topic.
    /// </summary>
    public interface ITopicImage
    {
        bool CreateImage(Stream image);
    }
}
