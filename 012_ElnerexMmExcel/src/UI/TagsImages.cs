/*
 * Tags images hold one index, General, explicitly set to zero.
 */
namespace Elnerex.MmExcel.UI
{
    enum TagsImages
    {
        General = 0
    }
}
