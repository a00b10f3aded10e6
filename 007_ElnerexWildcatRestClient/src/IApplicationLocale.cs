/*
 * Exposes the host's UI language as a string.
 */
namespace Elnerex.Wildcat.RestClient
{
    public interface IApplicationLocale
    {
        string UiLanguage { get; }
    }
}
