/*
 * A XAML markup extension that returns the Member string itself, after checking that Type has a
 * property or field of that name by runtime reflection. A misspelt name therefore fails when the
 * XAML loads, not silently at binding time.
 */
using System;
using System.Linq;
using System.Reflection;
using System.Windows.Markup;

namespace Elnerex.UI.WPF.Converters
{
	[ContentProperty("Member")]
	public class NameOfExtension : MarkupExtension
	{
		public Type Type { get; set; }

		public string Member { get; set; }

		public override object ProvideValue(IServiceProvider serviceProvider)
		{
			if (serviceProvider == null)
			{
				throw new ArgumentNullException("serviceProvider");
			}

			// Only a single member name is accepted, so a dotted path like "Address.City" is
			// rejected.
			if (Type == null || string.IsNullOrEmpty(Member) || Member.Contains("."))
			{
				throw new ArgumentException("Syntax for x:NameOf is Type={x:Type [className]} Member=[propertyName]");
			}

			// The name match is exact and case-sensitive, and a field is looked up only when no
			// property matches.
			if (Type.GetRuntimeProperties().FirstOrDefault((PropertyInfo pi) => pi.Name == Member) == null &&
			    Type.GetRuntimeFields().FirstOrDefault((FieldInfo fi) => fi.Name == Member) == null)
			{
				throw new ArgumentException($"No property or field found for {Member} in {Type}");
			}

			return Member;
		}
	}
}
