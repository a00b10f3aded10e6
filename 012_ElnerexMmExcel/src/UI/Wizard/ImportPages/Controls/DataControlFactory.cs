/*
 * Creates, rebinds and disposes the wizard's per-column editors. A Topic column maps to a
 * LevelControl, the seven other listed column types map to a DataColumnControl, and any other type
 * gets no control. A caller can ask IsRecyclingPossible whether an existing control fits a column
 * and then call Recycle, which only rebinds the control instead of building a new one. All members
 * are virtual.
 */
using Elnerex.MmExcel.Core;

namespace Elnerex.MmExcel.UI.Wizard.ImportPages.Controls
{
    internal class DataControlFactory : IDataControlFactory
    {
        /// <summary>
        /// Returns null for a type with no case.
        /// </summary>
        public virtual DataControl Build(Core.ImportLayout.DataColumn column)
        {
            DataControl control = null;

            switch (column.Type)
            {
                case ImportColumnType.Topic:
                    control = new LevelControl {Level = column as Core.ImportLayout.Level};
                    break;
                case ImportColumnType.Property:
                case ImportColumnType.Note:
                case ImportColumnType.TaskStartDate:
                case ImportColumnType.TaskDueDate:
                case ImportColumnType.Link:
                case ImportColumnType.Tag:
                case ImportColumnType.TaskResource:
                    control = new DataColumnControl {DataColumn = column};
                    break;
                default:
                    break;
            }

            return control;
        }

        /// <summary>
        /// Only sets the bound column or level; nothing is reloaded here. Call it only when
        /// IsRecyclingPossible returned true, since a mismatched control makes the as cast null and
        /// the assignment throws.
        /// </summary>
        public virtual void Recycle(DataControl control, Core.ImportLayout.DataColumn column)
        {
            switch (column.Type)
            {
                case ImportColumnType.Topic:
                    (control as LevelControl).Level = column as Core.ImportLayout.Level;
                    break;
                case ImportColumnType.Property:
                case ImportColumnType.Note:
                case ImportColumnType.TaskStartDate:
                case ImportColumnType.TaskDueDate:
                case ImportColumnType.Link:
                case ImportColumnType.Tag:
                case ImportColumnType.TaskResource:
                    (control as DataColumnControl).DataColumn = column;
                    break;
                default:
                    break;
            }
        }

        public virtual bool IsRecyclingPossible(DataControl control, Core.ImportLayout.DataColumn column)
        {
            // Unlisted types are never recyclable.
            var recycling = false;

            switch (column.Type)
            {
                case ImportColumnType.Topic:
                    recycling = control is LevelControl;
                    break;
                case ImportColumnType.Property:
                case ImportColumnType.Note:
                case ImportColumnType.TaskStartDate:
                case ImportColumnType.TaskDueDate:
                case ImportColumnType.Link:
                case ImportColumnType.Tag:
                case ImportColumnType.TaskResource:
                    recycling = control is DataColumnControl;
                    break;
                default:
                    break;
            }

            return recycling;
        }

        public virtual void Dispose(DataControl control)
        {
            // Disposes the control directly; nothing here removes it from a parent first.
            control.Dispose();
        }
    }
}
