namespace MMSharePointConnector.UI_Components.View_Models
{
    using Elnerex.UI.WPF.ViewModels;
    using O365Comm.Columns;

    /// <summary>
    /// A column as the filter shows it: internal name, title and SharePoint type. Two infos with the same
    /// name, title and type are equal, so a filter that keeps a removed column's info still matches it.
    /// </summary>
    public class ColumnInfoViewModel : ObservableModel
    {
        public ColumnInfoViewModel()
            : this(string.Empty, string.Empty, string.Empty)
        {
        }

        public ColumnInfoViewModel(string internalName, string title, string type)
        {
            InternalName = internalName ?? string.Empty;
            Title = title ?? string.Empty;
            Type = type ?? string.Empty;
        }

        public ColumnInfoViewModel(BaseColumn column)
            : this(column?.Name, column?.DisplayName, column?.Type)
        {
        }

        public string InternalName { get; }

        public string Title { get; }

        public string Type { get; }

        public bool HasNameAndType()
        {
            return !string.IsNullOrEmpty(InternalName) && !string.IsNullOrEmpty(Type);
        }

        public override bool Equals(object obj)
        {
            return obj is ColumnInfoViewModel other
                && other.InternalName == InternalName && other.Title == Title && other.Type == Type;
        }

        public override int GetHashCode()
        {
            return System.HashCode.Combine(InternalName, Title, Type);
        }

        public override string ToString()
        {
            return Title;
        }
    }
}
