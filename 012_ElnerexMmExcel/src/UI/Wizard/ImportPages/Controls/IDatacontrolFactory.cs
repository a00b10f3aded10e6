using static Elnerex.MmExcel.Core.ImportLayout;

namespace Elnerex.MmExcel.UI.Wizard.ImportPages.Controls
{
    ///<summary>
    ///  Отвечает за создание объектов выбора источника данных
    ///</summary>
    internal interface IDataControlFactory
    {
        ///<summary>
        ///  Создание элемента выбора источника данных для указанного столбца
        ///</summary>
        ///<param name="column"> Колонка </param>
        ///<returns> Элемент выбора источника данных </returns>
        DataControl Build(DataColumn column);

        ///<summary>
        ///  Повторное использование элемента выбора источника данных для указанного столбца
        ///</summary>
        ///<param name="column"> Колонка </param>
        ///<param name="control"> For recycling </param>
        void Recycle(DataControl control, DataColumn column);

        ///<summary>
        ///  Возможно ли повторное использование контрола
        ///</summary>
        ///<param name="control"> Контрол </param>
        ///<param name="column"> Колонка </param>
        bool IsRecyclingPossible(DataControl control, DataColumn column);

        /// <summary>
        /// Освобождение элемента выбора источника данных
        /// </summary>
        /// <param name="control">DataControl</param>
        void Dispose(DataControl control);
    }
}
