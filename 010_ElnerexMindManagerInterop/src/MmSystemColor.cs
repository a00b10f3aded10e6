using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace Elnerex.MindManager.Interop
{
    // Specifies system colors
    public enum MmSystemColor
    {
        // The starting color for dialog background gradient
        mmSystemColorDialogBackgroundBegin = 1,
        // The ending color for dialog background gradient
        mmSystemColorDialogBackgroundEnd = 2,
        // Property sheet background color
        mmSystemColorPropertySheetBackground = 3,
        // GroupBox border color
        mmSystemColorGroupBoxBorder = 4,
        // Mouse hover highlight border color
        mmSystemColorHotLite = 5,
        // Creamy background color
        mmSystemColorCreamy = 6,
        // Highlighted menu item background color
        mmSystemColorMenuHighlight = 7,
        // Inactive tab color
        mmSystemColorInactiveTab = 8,
        // Tab border color
        mmSystemColorTabBorder = 9,
        // Task Pane background color
        mmSystemColorTaskPaneBackground = 10,
        // Background of a pulldown menu or tab dropdown menu
        mmSystemColorMenuBackground = 11,
        // Background of tab in task pane
        mmSystemColorTaskPaneTabBackground = 12,
        // Background of branch level content present on both print and map
        mmSystemColorRibbonBrightBackground = 13,
        // Light background of Mini-toolbar
        mmSystemColorToolbarLightBackground = 14,
        // Dark background of Mini-toolbar
        mmSystemColorToolbarDarkBackground = 15,
        // Content appearing in black on print
        mmSystemColorRibbonText = 16,
        // Content that appears black on both map and print
        mmSystemColorRibbonDarkText = 17,
        // Red color to be used when form fields do not validate
        mmSysColorValidationAlert = 18,
        // Content for the background fill of the non-highlighted branch in the Ribbon Wizard when Navigation header is selected
        mmSysColorRibbonWizardSelectorBackground = 19,
        // Content for the text of the non-highlighted branch in the Ribbon Wizard  when Navigation header is selected
        mmSysColorRibbonWizardSelectorTextColor = 20,
        // Content for the background fill of the highlighted branch in the Ribbon Wizard when Navigation header has the focus
        mmSysColorRibbonWizardSelectorHighlightedBackground = 21,
        // Content for the text of the highlighted branch in the Ribbon Wizard when Navigation header has the focus
        mmSysColorRibbonWizardSelectorHighlightedTextColor = 22,
        // Content for the background fill of the selection area in the Ribbon Wizard where the user selects items
        mmSysColorRibbonWizardPageBackground = 23,
        // This constant cannot be used with any versioned interface.
        MM_SYSTEM_COLOR_LOWER_ENUM = 1,
        // This constant cannot be used with any versioned interface.
        MM_SYSTEM_COLOR_UPPER_ENUM = 23
    }
}
