/*
 * Holds shared log text for errors after which execution continues.
 */
namespace Elnerex.AddInLibrary
{
    public static class LoggerConsts
    {
        public const string NonCritical = "Non critical error, execution continues.";
    }
}
