using System.Linq;
using System.Windows;
using System.Windows.Controls;

namespace MMSharePointConnector.UI_Components.Styles
{
    /// <summary>
    /// Chooses the value editor for a filter. The order of checks sets the priority: date, then
    /// number, then choice list, then free text.
    /// </summary>
    public class FilterControlTemplateSelector : DataTemplateSelector
    {
        public DataTemplate TextInputTemplate { get; set; }

        public DataTemplate DateInputTemplate { get; set; }

        public DataTemplate NumberInputTemplate { get; set; }

        /// <summary>
        /// Template to use when the input should be the choice value displayed within a combobox.
        /// </summary>
        public DataTemplate SelectValueTemplate { get; set; }

        /// <summary>
        /// Template to use when the input should be displayed within a combobox whose template includes the field title and value.
        /// </summary>
        public DataTemplate SelectValueWithTitleTemplate { get; set; }

        public override DataTemplate SelectTemplate(object item, DependencyObject container)
        {
            DataTemplate result = null;

            var filterViewModel = item as MMSharePointConnector.UI_Components.View_Models.FilterViewModel;

            // Anything other than a FilterViewModel gets no template.
            if (filterViewModel == null)
                return result;

            if (filterViewModel.UseDateValue)
            {
                result = DateInputTemplate;
            }
            else if (filterViewModel.UseNumberValue)
            {
                result = NumberInputTemplate;
            }
            else if (filterViewModel.FilterChoices.Any())
            {
                // A choice list with a title mapping uses the template that shows both field title
                // and value. An empty or null mapping falls back to the plain choice template.
                result = filterViewModel.ChoicesToTitles?.Any() == true
                    ? SelectValueWithTitleTemplate
                    : SelectValueTemplate;
            }
            else
            {
                result = TextInputTemplate;
            }

            return result;
        }
    }
}
