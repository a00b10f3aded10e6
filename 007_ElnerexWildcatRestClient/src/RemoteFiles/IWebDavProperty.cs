/*
 * Declares a WebDAV property contract: name, namespace and value setters, plus plain and decoded
 * value getters.
 */
namespace Elnerex.Wildcat.RestClient.RemoteFiles
{
    public interface IWebDavProperty
    {
        string GetDecodedValue();

        string GetName();
        void SetName(string name);
        void SetNamespace(string nameSpace);

        string GetValue();
        void SetValue(string value);
    }
}
