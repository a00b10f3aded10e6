/*
 * Exposes a single read-only flag, IsValid, that each implementer computes.
 */
namespace Elnerex.MmExcel.Core {
    interface IDataModelValidator {
        bool IsValid { get; }
    }
}
