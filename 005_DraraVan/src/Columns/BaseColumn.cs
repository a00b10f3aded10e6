namespace DraraVan.Columns
{
    /// <summary>A column (field) of a list: its internal name and its SharePoint field type.</summary>
    public class BaseColumn
    {
        public BaseColumn(string name, string type)
        {
            Name = name;
            Type = type;
        }

        public string Name { get; }
        public string Type { get; }
    }
}
