/*
 * Navigation commands take implicit values from zero: Back 0, PresetSave 1, Options 2.
 */
namespace Elnerex.MmExcel.UI
{
    enum NavigationCommands
    {
        Back,
        PresetSave,
        Options
    }
}
