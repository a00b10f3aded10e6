/*
 * Base type that holds only a protected 31-character maximum length for worksheet names.
 */
using Aspose.Cells;
using Elnerex.AddInLibrary.Data;
using Elnerex.MmExcel.Core;
using SD = System.Drawing;

namespace Elnerex.MmExcel.Excel
{
    internal class ExcelBase
    {
        protected const int c_maxSheetNameLength = 31;

        public ExcelBase()
        {

        }
    }
}
