// Stand-in for WPF-UI's older namespaces: Wpf.Ui.Common (symbols, as the 2.x library placed them)
// and Wpf.Ui.Appearance (themes).
namespace Wpf.Ui.Common
{
    /// <summary>Icons of the regular symbol font, as the older namespace names them.</summary>
    public enum SymbolRegular { Empty = 0 }
}

namespace Wpf.Ui.Appearance
{
    public enum ApplicationTheme { Unknown, Dark, Light, HighContrast }
}
