/*
 * Level commands numbered from zero: Down 0, Up 1, through AutoCalcOff 6.
 */
namespace Elnerex.MmExcel.UI
{
    enum LevelCommands
    {
        Down = 0,
        Up,
        Remove,
        Add,
        Settings,
        AutoCalcOn,
        AutoCalcOff
    }
}
