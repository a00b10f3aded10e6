/*
 * Holds a shared log message for errors after which execution continues.
 */
namespace Elnerex.MmExcel.Core {
    static class LoggerConsts {
        internal const string NonCritical = "Non critical error, execution continues.";
    }
}
