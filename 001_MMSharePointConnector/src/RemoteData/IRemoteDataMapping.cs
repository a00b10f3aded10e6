namespace Elnerex.RemoteData
{
    /// <summary>One field mapping of a remote data source: the remote field and the topic field it maps to.</summary>
    public interface IRemoteDataMapping
    {
        bool IsValid { get; }
        string FieldId { get; }
        TopicField TopicField { get; }
    }
}
