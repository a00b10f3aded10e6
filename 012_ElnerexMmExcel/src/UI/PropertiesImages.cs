/*
 * Properties images hold one index, General, set to zero.
 */
namespace Elnerex.MmExcel.UI
{
    enum PropertiesImages
    {
        General = 0
    }
}
