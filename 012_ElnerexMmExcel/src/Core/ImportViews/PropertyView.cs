/*
 * Writes a topic's imported properties to a topic writer, pairing each property by position with
 * its import column setting. Before writing, a property may be renamed so it does not clash with
 * earlier names, and its date or time value is clamped. After a successful write, a column with an
 * AutoCalc function adds a formula property to each ancestor up to the topic's level. The static
 * helpers build the AutoCalc result name and formula text, and
 * EstimateAutoCalcPropertyCommonFormat merges the format of an existing AutoCalc property with
 * that of its source. Every ancestor fetched during the walk up is disposed once the walk ends.
 */
using System;
using System.Collections.Generic;
using System.Linq;

using Elnerex.AddInLibrary;
using Elnerex.AddInLibrary.Data;
using Elnerex.MmExcel.Properties;

namespace Elnerex.MmExcel.Core.ImportViews
{
  internal class PropertyView
    : TopicView
  {
    internal PropertyView(TopicData topicData, ITopicWriter writer, IEnumerable<ImportLayout.PropertyColumn> settings)
      : base(topicData, writer)
    {
      m_settings = settings;
    }

    #region ITopicView

    internal override bool Render()
    {
      bool res = true;
      //Iterating the Properties that were created by PropertyColumn instances.
      //  They got the indexes equal to Properties orders.
      var properties = m_topicData.Properties;
      res = properties.ForEach((p, index) =>
        {
          // Settings are matched by index: the Nth property uses the Nth column setting.
          var setting = m_settings.ElementAtOrDefault(index);

          if (setting.AutoRenameNameDuplicates == true)
          {
            string uniqueName = p.Name;
            // The name is compared case-insensitively with earlier properties only, whose names
            // were already changed in place. Each clash builds a new name from the original name
            // and the next counter, 1, 2 and so on. For example, with Price, price and PRICE, the
            // second gets counter 1, and the third moves on to counter 2 because counter 1 is
            // taken.
            int duplicateIndex = 0;

            //Get first free slot to add a property (within the set of already added properties).
            while (properties.Take(index).Any(c => string.Compare(c.Name, uniqueName, StringComparison.OrdinalIgnoreCase) == 0))
            {
              uniqueName = string.Format(Resources.PropertyName_Format, p.Name, ++duplicateIndex);
            }
            // Do change the Property 'Name' member!
            p.Name = uniqueName;
          }

          // Clamp date and time values for the date and time formats.
          if (p.Value is DateTime)
          {
            // Only DateTime values with a date, time or date-time format are clamped through
            // DataUtils; other formats keep the value as it is.
            switch (p.Format)
            {
              case PropertyFormat.Date:
                p.Value = DataUtils.ClampDate((DateTime) p.Value);
                break;

              case PropertyFormat.Time:
                p.Value = DataUtils.ClampTime((DateTime)p.Value);
                break;

              case PropertyFormat.Datetime:
                p.Value = DataUtils.ClampDateTime((DateTime)p.Value);
                break;
            }
          }

          // Adding property
          bool done = m_writer.AddProperty(p);

          // AutoCalc work happens only after the property itself was added, and only when the
          // column requests a function that DataUtils lists as available for this property's
          // format.
          if (done == true && setting.AutoCalc != AutoCalcFunction.Off)
          {
            bool haveAutoCalc = DataUtils.AccessibleAutoCalcFunctions(p.Format).Any(acf => acf == setting.AutoCalc);
            if (haveAutoCalc)
            {
              //Adding additional Property for AutoCalc FORMULA value display.
              // Its name: "SUM PriceCount", etc, and it will be placed below the source property.
              string formula = BuildAutoCalcFormula(setting.AutoCalc, p.Name);
              // BuildAutoCalcFormula returns an empty string for Off or an unlisted function, and
              // then nothing more is added.
              if (string.IsNullOrEmpty(formula) == false)
              {
                // The result property is named from the function and the source name and takes the
                // function's default format from DataUtils; the inherited path below can replace
                // that format per ancestor.
                TopicData.Property formulaProperty = new TopicData.Property
                {
                  Name = GetAutoCalcResultName(setting.AutoCalc, p.Name),
                  Format = DataUtils.DefaultPropertyFormat(setting.AutoCalc)
                };

                //Preparing parents - 'p.Level' equals Property level and it equals parents count, e.g. p.Level == 0
                // for parentless.
                var reader = m_writer as ITopicReader;
                // Ancestors are reached through the writer's reader side; a writer that is not
                // also a reader gets no AutoCalc properties.
                if (reader != null)
                {
                  //Non-inherited property (e.g. 'Count' or 'Average').
                  if (p.FormattingOptions == null && DataUtils.HasFormattingOptions(p.Format) == true)
                  {
                    // When the source format uses formatting options but none were supplied, the
                    // options stored on the topic under this name are copied onto the source
                    // property, where the inherited path below reads them.
                    var property = reader.FindProperty(p.Name);
                    p.FormattingOptions = property.FormattingOptions;
                  }

                  // Inherited property (e.g. 'Min', 'Max').
                  bool isInherited = DataUtils.IsInheritPropertyFormat(setting.AutoCalc);

                  //Loading tree (parents hierarchy) and creating the formulas.
                  ITopicReader child = reader;
                  var parents = new List<IMapObject>();
                  try
                  {
                    // The walk runs max(Level, 1) times, so a topic at level 0 or 1 reaches one
                    // parent and a topic at level 3 climbs three parents. Every parent fetched is
                    // recorded for disposal, and only parents that are topic readers receive a
                    // formula.
                    for (int level = Math.Max(m_topicData.Level, 1); level > 0; --level)
                    {
                      var parent = child.Parent;
                      parents.Add(parent);

                      // Try to build the Formula for the specified level (if parent exists).
                      if (parent is ITopicReader p1)
                      {
                        // Min and Max style functions take the source property's format; the
                        // others add the result property with its default format. res holds the
                        // outcome for the last ancestor processed.
                        res = isInherited
                          ? BuildInheritedAutoCalc(formula, formulaProperty, p, p1)
                          : BuildAutoCalc(formula, formulaProperty, p1);

                        child = p1; // Goto parent level.
                      }
                    }
                  }
                  finally
                  {
                    //Closing all the parents. The last one is Map. PA-112.
                    parents.ForEach(d =>
                    {
                      // Disposing in finally releases each fetched parent even when building a
                      // formula throws.
                      d?.Dispose();
                    });
                  }
                }
              }
            }
          }
          // The lambda's value reports whether the property itself was added.
          return done;
        });
      return res;
    }

    #endregion

    #region Implementation

    internal static bool HasData(TopicData topicData)
    {
      return (topicData?.Properties?.Any())?? false;
    }

    #region AutoCalc implementation.

    internal static string GetPropertyFormatTitle(PropertyFormat format)
    {
      // Uses the export column view's title mapping, so import and export share one title per
      // format.
      return Elnerex.MmExcel.Core.ExportViews.PropertyColumnView.GetPropertyFormatTitle(format);
    }

    internal static string GetAutoCalcFunctionName(AutoCalcFunction autoCalc)
    {
      string res = string.Empty;
      // Maps a function to its display name from resources; a value not listed gives an empty
      // string.
      switch (autoCalc)
      {
        case AutoCalcFunction.Off:
          res = Resources.AutoCalc_Off;
          break;
        case AutoCalcFunction.Sum:
          res = Resources.AutoCalc_Sum;
          break;
        case AutoCalcFunction.Average:
          res = Resources.AutoCalc_Average;
          break;
        case AutoCalcFunction.Count:
          res = Resources.AutoCalc_Count;
          break;
        case AutoCalcFunction.Min:
          res = Resources.AutoCalc_Min;
          break;
        case AutoCalcFunction.Max:
          res = Resources.AutoCalc_Max;
          break;
      }
      return res;
    }

    internal static string GetAutoCalcResultName(AutoCalcFunction autoCalc, string propertyName)
    {
      // The result name is the function's display name, a space and the source name; Off gives an
      // empty name.
      return (autoCalc == AutoCalcFunction.Off) ? string.Empty : (GetAutoCalcFunctionName(autoCalc) + " " + propertyName);
    }

    internal static string BuildAutoCalcFormula(AutoCalcFunction autoCalc, string propertyName)
    {
      string formula = string.Empty;
      // Each formula assigns to the result property the function applied to the source property
      // across the topic's descendants; for example, Sum on Price gives "[" + result name + "] =
      // SUM(Descendants[Price])".
      switch (autoCalc)
      {
        case AutoCalcFunction.Off:
          formula = string.Empty;
          break;
        //AutoCalc Formula format: [NAME]=OPERATION(CHILDREN[PropertyName])
        case AutoCalcFunction.Sum:
          formula = "[" + GetAutoCalcResultName(autoCalc, propertyName) + "] = SUM(Descendants[" + propertyName + "])";
          break;
        case AutoCalcFunction.Average:
          formula = "[" + GetAutoCalcResultName(autoCalc, propertyName) + "] = AVERAGE(Descendants[" + propertyName + "])";
          break;
        case AutoCalcFunction.Count:
          formula = "[" + GetAutoCalcResultName(autoCalc, propertyName) + "] = COUNT(Descendants[" + propertyName + "])";
          break;
        case AutoCalcFunction.Min:
          formula = "[" + GetAutoCalcResultName(autoCalc, propertyName) + "] = MIN(Descendants[" + propertyName + "])";
          break;
        case AutoCalcFunction.Max:
          formula = "[" + GetAutoCalcResultName(autoCalc, propertyName) + "] = MAX(Descendants[" + propertyName + "])";
          break;
      }
      return formula;
    }

    private bool BuildAutoCalc(string formula, TopicData.Property formulaProperty, ITopicReader topic)
    {
      // An ancestor that already has a formula under the result name counts as done, so siblings
      // climbing to the same ancestor add it only once. Otherwise the property and then the
      // formula are added, and both must succeed.
      bool done = topic.FindFormula(formulaProperty.Name) != null;
      if (done == false)
      {
        var writer = topic as ITopicWriter;
        if (writer != null)
        {
          done = writer.AddProperty(formulaProperty) && (writer.AddFormula(formula) != null);
        }
      }
      return done;
    }

    private bool BuildInheritedAutoCalc(string formula, TopicData.Property formulaProperty, TopicData.Property inheritedProperty, ITopicReader topic)
    {
      bool done = false;
      var writer = topic as ITopicWriter;
      if (writer != null)
      {
        // If the ancestor already holds this exact formula, only the result property's format is
        // updated from the merge of its current format and the source format. Otherwise a new
        // result property that copies the source format and options is added, together with the
        // formula.
        var mathFormula = topic.FindFormula(formula);
        if (mathFormula != null)
        {
          // here:
          // 'mathProperty' is so called 'AUTOCALC property'. It has 'name' only, so its format is not pointed out.
          // 'mathFormula.Property' is used as a source of the 'AUTOCALC property' format.
          // 'inheritedProperty' -> it is a source property descendants to be calculated (the source one). It is used
          // to detect the format for 'AUTOCALC property'.
          formulaProperty = EstimateAutoCalcPropertyCommonFormat(mathFormula.Property, inheritedProperty);
          if (formulaProperty != null)
          {
            done = writer.UpdatePropertyFormat(formulaProperty.Name, formulaProperty.Format, formulaProperty.FormattingOptions);
          }
        }
        else
        {
          formulaProperty = new TopicData.Property
          {
            Name = formulaProperty.Name,
            ReadOnly = formulaProperty.ReadOnly,
            Format = inheritedProperty.Format,
            FormattingOptions = inheritedProperty.FormattingOptions
          };
          done = writer.AddProperty(formulaProperty) && (writer.AddFormula(formula) != null);
        }
      }
      return done;
    }

    /// <summary>
    /// Equal formats keep that format and mark the result read-only; different formats fall back to
    /// ExcelFormula. Only currency and percentage merge their options; other shared formats get no
    /// options.
    /// </summary>
    private static TopicData.Property EstimateAutoCalcPropertyCommonFormat(TopicData.Property autoCalcProperty, TopicData.Property descendantProperty)
    {
      TopicData.Property resultProperty = null;
      if (autoCalcProperty.Format == descendantProperty.Format)
      {
        resultProperty = new TopicData.Property
        {
          Name = autoCalcProperty.Name,
          Format = autoCalcProperty.Format,
          ReadOnly = true
        };

        switch (autoCalcProperty.Format)
        {
          case PropertyFormat.Currency:
            {
              var autoCalcPropertyFormat = autoCalcProperty.FormattingOptions as TopicData.Property.CurrencyFormattingOptions;
              var descendantPropertyFormat = descendantProperty.FormattingOptions as TopicData.Property.CurrencyFormattingOptions;
              bool isAutoCalcSupported = autoCalcPropertyFormat != null;
              bool isDescendantSupported = descendantPropertyFormat != null;

              // Two sets of currency options merge only under the same symbol, keeping the larger
              // decimal places (2 and 0 give 2) and the AutoCalc side's sign representations.
              // Different symbols switch the result to ExcelFormula with no options. If just one
              // side has options, that side's object is reused.
              if (isAutoCalcSupported == true && isDescendantSupported == true)
              {
                if (autoCalcPropertyFormat.CurrencySymbol != descendantPropertyFormat.CurrencySymbol)
                {
                  resultProperty.Format = PropertyFormat.ExcelFormula;
                  break;
                }
                resultProperty.FormattingOptions = new TopicData.Property.CurrencyFormattingOptions
                {
                  CurrencySymbol = autoCalcPropertyFormat.CurrencySymbol,
                  DecimalPlaces = Math.Max(autoCalcPropertyFormat.DecimalPlaces, descendantPropertyFormat.DecimalPlaces),
                  PositiveRepresentation = autoCalcPropertyFormat.PositiveRepresentation,
                  NegativeRepresentation = autoCalcPropertyFormat.NegativeRepresentation
                };
              }
              else if (isAutoCalcSupported == true || isDescendantSupported == true)
              {
                resultProperty.FormattingOptions = isAutoCalcSupported ? autoCalcPropertyFormat : descendantPropertyFormat;
              }
            }
            break;

          case PropertyFormat.Percentage:
            {
              var autoCalcPropertyFormat = autoCalcProperty.FormattingOptions as TopicData.Property.PercentageFormattingOptions;
              var DecendantPropertyFormat = descendantProperty.FormattingOptions as TopicData.Property.PercentageFormattingOptions;
              bool isAutoCalcSupported = autoCalcPropertyFormat != null;
              bool isDescendantSupported = DecendantPropertyFormat != null;
              // Percentage keeps the larger decimal count of the two sides, or the options of the
              // one side that has them.
              if (isAutoCalcSupported == true && isDescendantSupported == true)
              {
                resultProperty.FormattingOptions = new TopicData.Property.PercentageFormattingOptions
                {
                  DecimalPlaces = Math.Max(autoCalcPropertyFormat.DecimalPlaces, DecendantPropertyFormat.DecimalPlaces)
                };
              }
              else if (isAutoCalcSupported == true || isDescendantSupported == true)
              {
                resultProperty.FormattingOptions = isAutoCalcSupported ? autoCalcPropertyFormat : DecendantPropertyFormat;
              }
            }
            break;
        }
      }
      else
      {
        resultProperty = new TopicData.Property
        {
          Name = autoCalcProperty.Name,
          Format = PropertyFormat.ExcelFormula,
          ReadOnly = true
        };
      }
      return resultProperty;
    }

    #endregion

    /// <summary>
    /// Column settings in the same order as the topic's properties, read by index in Render.
    /// </summary>
    private IEnumerable<ImportLayout.PropertyColumn> m_settings = null;

    #endregion Implementation
  }
}
