namespace DraraVan.Connectors
{
    /// <summary>
    /// What the calling program hands to every connector to follow its activity; the connectors only pass it on
    /// to the objects they create.
    /// </summary>
    public interface IActivityReporter
    {
    }
}
