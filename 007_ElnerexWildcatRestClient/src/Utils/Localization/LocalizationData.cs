/*
 * Supplies localized strings to WPF XAML. LocExtension returns a one-way binding to a
 * LocalizationData object, whose Value looks up its ResourceKey in Properties.Resources through
 * one shared provider.
 */
using System;
using System.Resources;
using System.Windows;
using System.Windows.Data;
using System.Windows.Markup;

namespace Elnerex.Wildcat.RestClient.Utils.Localization
{
  public class LocalizationData
  {
    public object Value
    {
      get { return Provider.Current.GetValue(ResourceKey); }
    }

    public string ResourceKey { get; set; } = string.Empty;

    private class Provider
    {
      internal static Provider Current
      {
        get { return c_instance; }
      }

      internal object GetValue(string key)
      {
        // An empty or null key yields an empty string. A key with no resource yields the key in
        // square brackets, so a missing Save gives [Save].
        if (string.IsNullOrEmpty(key))
          return string.Empty;

        return ResourceManager.GetString(key) ?? "[" + key + "]";
      }

      private ResourceManager ResourceManager
      {
        get
        {
          // The ResourceManager is created on the first lookup and reused for every later key.
          if (m_resourceManager == null)
          {
            m_resourceManager = new ResourceManager("Elnerex.Wildcat.RestClient.Properties.Resources",
              typeof(global::Elnerex.Wildcat.RestClient.Properties.Resources).Assembly);
          }
          return m_resourceManager;
        }
      }

      private static Provider c_instance = new Provider();
      private ResourceManager m_resourceManager;
    }
  }

  [ContentProperty("ResourceKey")]
  [MarkupExtensionReturnType(typeof(object))]
  public class LocExtension : MarkupExtension
  {
    public string ResourceKey { get; set; } = string.Empty;

    public LocExtension() { }
    public LocExtension(string key) : this() { ResourceKey = key; }

    public override object ProvideValue(IServiceProvider serviceProvider)
    {
      var binding = new Binding("Value")
      {
        Mode = BindingMode.OneWay,
        Source = new LocalizationData { ResourceKey = ResourceKey }
      };
      // Binding.ProvideValue resolves the binding against the target object and property given by
      // serviceProvider.
      return binding.ProvideValue(serviceProvider);
    }
  }
}
