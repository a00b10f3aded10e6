/*
 * Base type giving subclasses a 31-character maximum sheet-name length constant.
 */
namespace Elnerex.IO.Grid.Excel
{
    internal class ExcelBase
    {
        protected const int c_maxSheetNameLength = 31;
    }
}
