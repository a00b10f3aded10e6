/*
 * Map element image indexes run from FloatingTopic 0 to Numbering 6.
 */
namespace Elnerex.MmExcel.UI
{
    enum MapElementsImages
    {
        FloatingTopic = 0,
        Callout,
        Relationship,
        Notes,
        Hyperlink,
        Comment,
        Numbering
    }
}
