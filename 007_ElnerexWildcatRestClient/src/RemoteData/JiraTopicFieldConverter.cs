/*
 * Maps TopicField values to display strings from the project's resources, and back again. The
 * static Convert does the lookup, the IValueConverter Convert wraps it for bindings, and
 * ConvertBack searches the same table by text. ProvideValue returns the instance itself, so the
 * converter can be written inline as a markup extension instead of being declared as a resource.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Windows.Data;
using System.Windows.Markup;

namespace Elnerex.Wildcat.RestClient.RemoteData
{
	[ValueConversion(typeof(Elnerex.RemoteData.TopicField), typeof(bool))]
	public class JiraTopicFieldConverter : MarkupExtension, IValueConverter
	{
		/// <summary>
		/// Provides raw string for known TopicField instances
		/// </summary>
		public static string Convert(Elnerex.RemoteData.TopicField field)
		{
			string fieldString = string.Empty;
			// TryGetValue sets fieldString to null when the lookup misses, so an unmapped field
			// returns null, not the empty string assigned above.
			TopicFieldNames.TryGetValue(field, out fieldString);
			return fieldString;
		}

		/// <summary>
		/// String representations of the TopicFields
		/// </summary>
		private static Dictionary<Elnerex.RemoteData.TopicField, string> TopicFieldNames { get; }
			= new Dictionary<Elnerex.RemoteData.TopicField, string>
			{
				{ Elnerex.RemoteData.TopicField.Text, Elnerex.Wildcat.RestClient.Properties.Resources.JiraTopicText },
				{ Elnerex.RemoteData.TopicField.Tag, Elnerex.Wildcat.RestClient.Properties.Resources.JiraTopicTag },
				{ Elnerex.RemoteData.TopicField.Icon, Elnerex.Wildcat.RestClient.Properties.Resources.JiraTopicIcon },
				{ Elnerex.RemoteData.TopicField.Hyperlink, Elnerex.Wildcat.RestClient.Properties.Resources.JiraTopicHyperlink },

				{ Elnerex.RemoteData.TopicField.PropertyText, Elnerex.Wildcat.RestClient.Properties.Resources.JiraTopicPropertyText },
				{ Elnerex.RemoteData.TopicField.PropertyDate, Elnerex.Wildcat.RestClient.Properties.Resources.JiraTopicPropertyDate },
				{ Elnerex.RemoteData.TopicField.PropertyDateTime, Elnerex.Wildcat.RestClient.Properties.Resources.JiraTopicPropertyDateTime },
				{ Elnerex.RemoteData.TopicField.PropertyNumber, Elnerex.Wildcat.RestClient.Properties.Resources.JiraTopicPropertyNumber },

				{ Elnerex.RemoteData.TopicField.Priority, Elnerex.Wildcat.RestClient.Properties.Resources.JiraTopicPriority },
				{ Elnerex.RemoteData.TopicField.StartDate, Elnerex.Wildcat.RestClient.Properties.Resources.JiraTopicStartDate },
				{ Elnerex.RemoteData.TopicField.DueDate, Elnerex.Wildcat.RestClient.Properties.Resources.JiraTopicDueDate },

				{ Elnerex.RemoteData.TopicField.Resource, Elnerex.Wildcat.RestClient.Properties.Resources.JiraTopicResource },
				{ Elnerex.RemoteData.TopicField.Notes, Elnerex.Wildcat.RestClient.Properties.Resources.JiraTopicNotes },
				{ Elnerex.RemoteData.TopicField.Comments, Elnerex.Wildcat.RestClient.Properties.Resources.JiraTopicComments },
			};

		public virtual object Convert(object value, Type targetType, object parameter, CultureInfo culture)
		{
			string fieldString = string.Empty;
			// Inputs that are not a TopicField, including null, skip the lookup and return the
			// empty string.
			if (value is Elnerex.RemoteData.TopicField)
			{
				Elnerex.RemoteData.TopicField field = (Elnerex.RemoteData.TopicField)value;
				fieldString = Convert(field);
			}

			return fieldString;
		}

		public virtual object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
		{
			// value must be a string or null, since the cast throws on other types; the match is
			// against the stored resource text.
			int index = TopicFieldNames.FindIndex(kvp => kvp.Value == (string)value);
			// Text that matches no entry, including null, falls back to TopicField.PropertyText
			// instead of failing.
			return index >= 0 ? TopicFieldNames.ElementAt(index).Key : Elnerex.RemoteData.TopicField.PropertyText;
		}

		public override object ProvideValue(IServiceProvider serviceProvider)
		{
			return this;
		}
	}
}
