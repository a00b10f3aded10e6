/*
 * Declares steps that remove a business type or set one up for import, each returning a bool.
 */
namespace Elnerex.MmExcel.Core {
    interface IBusinessTopic {
        bool RemoveBusinessType();
        bool SetupImportBusinessType();
        bool SetupImportBusinessVariation(BusinessVariations variation);
    }
}
