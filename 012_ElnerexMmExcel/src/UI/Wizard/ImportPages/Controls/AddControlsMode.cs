/*
 * Modes for adding controls: Add 0, Replace 1, Recycling 2.
 */
namespace Elnerex.MmExcel.UI.Wizard.ImportPages.Controls
{
    internal enum AddControlsMode
    {
        Add = 0,
        Replace,
        Recycling
    }
}
