/*
 * Horizontal alignments take values 0 to 2, and vertical alignments take 3 to 5.
 */
namespace Elnerex.MmExcel.UI
{
    enum TextAlignments
    {
        HorizontalLeft,
        HorizontalCenter,
        HorizontalRight,
        VerticalTop,
        VerticalCenter,
        VerticalBottom
    }
}
