/*
 * Translates values between the interop enums and the add-in's core data enums in both directions,
 * and wraps common reads and lookups on interop objects: custom properties, formulas, map marker
 * groups and markers, priority and progress, relationship labels and currency settings. Lookups
 * walk an interop collection, release each item they pass over through ComUtilities.Release, and
 * return the matching item unreleased, so releasing it falls to the caller. Intermediate objects
 * fetched inside a method are released in finally blocks, while the objects passed in stay the
 * caller's. Resource lists are split from and joined into one string so that the two methods
 * round-trip. Icons are turned into a bracketed text signature that IconUniversalSignature.Parse
 * can read back.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Text.RegularExpressions;

using ElnerexCore            = Elnerex.AddInLibrary.Data;
using ElnerexInterop         = Elnerex.MindManager.Interop;

// MmUtils class contains all the conversion methods and different kind of utilities.
namespace Elnerex.AddInLibrary
{
  internal static class MmUtils
  {
    internal static readonly ElnerexInterop.MmDurationUnit[] c_allUnits;

    #region Conversions
    /// <summary>
    /// Only the X86 and Amd64 architecture types have a counterpart; any other interop value yields
    /// Unknown.
    /// </summary>
    internal static ElnerexCore.ApplicationArchitecture ToApplicationArchitecture(ElnerexInterop.MmArchitectureType architectureType)
    {
      ElnerexCore.ApplicationArchitecture architecture = ElnerexCore.ApplicationArchitecture.Unknown;
      switch (architectureType)
      {
        case ElnerexInterop.MmArchitectureType.mmArchitectureTypeX86:
          architecture = ElnerexCore.ApplicationArchitecture.X86;
          break;

        case ElnerexInterop.MmArchitectureType.mmArchitectureTypeAmd64:
          architecture = ElnerexCore.ApplicationArchitecture.Amd64;
          break;
      }

      return architecture;
    }

    /// <summary>
    /// Extension form of the interop-to-core priority mapping; the other ToPriority overload goes
    /// the other way and is picked by argument type. Any value outside the ten listed cases falls
    /// back to Priority.None.
    /// </summary>
    internal static ElnerexCore.Priority ToPriority(this ElnerexInterop.MmTaskPriority priority)
    {
      ElnerexCore.Priority p = ElnerexCore.Priority.None;
      switch (priority)
      {
        case ElnerexInterop.MmTaskPriority.mmTaskPriorityNone:     p = ElnerexCore.Priority.None;       break;
        case ElnerexInterop.MmTaskPriority.mmTaskPriority1:        p = ElnerexCore.Priority.Priority1;  break;
        case ElnerexInterop.MmTaskPriority.mmTaskPriority2:        p = ElnerexCore.Priority.Priority2;  break;
        case ElnerexInterop.MmTaskPriority.mmTaskPriority3:        p = ElnerexCore.Priority.Priority3;  break;
        case ElnerexInterop.MmTaskPriority.mmTaskPriority4:        p = ElnerexCore.Priority.Priority4;  break;
        case ElnerexInterop.MmTaskPriority.mmTaskPriority5:        p = ElnerexCore.Priority.Priority5;  break;
        case ElnerexInterop.MmTaskPriority.mmTaskPriority6:        p = ElnerexCore.Priority.Priority6;  break;
        case ElnerexInterop.MmTaskPriority.mmTaskPriority7:        p = ElnerexCore.Priority.Priority7;  break;
        case ElnerexInterop.MmTaskPriority.mmTaskPriority8:        p = ElnerexCore.Priority.Priority8;  break;
        case ElnerexInterop.MmTaskPriority.mmTaskPriority9:        p = ElnerexCore.Priority.Priority9;  break;
      }

      return p;
    }

    /// <summary>
    /// Core-to-interop priority mapping; any core value outside the listed cases yields
    /// mmTaskPriorityNone.
    /// </summary>
    internal static ElnerexInterop.MmTaskPriority ToPriority(ElnerexCore.Priority priority)
    {
      ElnerexInterop.MmTaskPriority p = ElnerexInterop.MmTaskPriority.mmTaskPriorityNone;
      switch (priority)
      {
        case ElnerexCore.Priority.None:        p = ElnerexInterop.MmTaskPriority.mmTaskPriorityNone;  break;
        case ElnerexCore.Priority.Priority1:   p = ElnerexInterop.MmTaskPriority.mmTaskPriority1;     break;
        case ElnerexCore.Priority.Priority2:   p = ElnerexInterop.MmTaskPriority.mmTaskPriority2;     break;
        case ElnerexCore.Priority.Priority3:   p = ElnerexInterop.MmTaskPriority.mmTaskPriority3;     break;
        case ElnerexCore.Priority.Priority4:   p = ElnerexInterop.MmTaskPriority.mmTaskPriority4;     break;
        case ElnerexCore.Priority.Priority5:   p = ElnerexInterop.MmTaskPriority.mmTaskPriority5;     break;
        case ElnerexCore.Priority.Priority6:   p = ElnerexInterop.MmTaskPriority.mmTaskPriority6;     break;
        case ElnerexCore.Priority.Priority7:   p = ElnerexInterop.MmTaskPriority.mmTaskPriority7;     break;
        case ElnerexCore.Priority.Priority8:   p = ElnerexInterop.MmTaskPriority.mmTaskPriority8;     break;
        case ElnerexCore.Priority.Priority9:   p = ElnerexInterop.MmTaskPriority.mmTaskPriority9;     break;
      }

      return p;
    }

    /// <summary>
    /// Interop-to-core custom property format mapping; an unlisted interop value falls back to
    /// Text.
    /// </summary>
    internal static ElnerexCore.PropertyFormat ToPropertyFormat(ElnerexInterop.MmCustomPropertyFormatType type)
    {
      ElnerexCore.PropertyFormat f = ElnerexCore.PropertyFormat.Text;
      switch (type)
      {
        case ElnerexInterop.MmCustomPropertyFormatType.mmPropertyFormatText:             f = ElnerexCore.PropertyFormat.Text;              break;
        case ElnerexInterop.MmCustomPropertyFormatType.mmPropertyFormatColor:            f = ElnerexCore.PropertyFormat.Color;             break;
        case ElnerexInterop.MmCustomPropertyFormatType.mmPropertyFormatDate:             f = ElnerexCore.PropertyFormat.Date;              break;
        case ElnerexInterop.MmCustomPropertyFormatType.mmPropertyFormatTime:             f = ElnerexCore.PropertyFormat.Time;              break;
        case ElnerexInterop.MmCustomPropertyFormatType.mmPropertyFormatDateAndTime:      f = ElnerexCore.PropertyFormat.DateAndTime;       break;
        case ElnerexInterop.MmCustomPropertyFormatType.mmPropertyFormatMaskedField:      f = ElnerexCore.PropertyFormat.MaskedField;       break;
        case ElnerexInterop.MmCustomPropertyFormatType.mmPropertyFormatMultiLineText:    f = ElnerexCore.PropertyFormat.MultiLineText;     break;
        case ElnerexInterop.MmCustomPropertyFormatType.mmPropertyFormatBoolean:          f = ElnerexCore.PropertyFormat.Boolean;           break;
        case ElnerexInterop.MmCustomPropertyFormatType.mmPropertyFormatInteger:          f = ElnerexCore.PropertyFormat.Integer;           break;
        case ElnerexInterop.MmCustomPropertyFormatType.mmPropertyFormatCurrency:         f = ElnerexCore.PropertyFormat.Currency;          break;
        case ElnerexInterop.MmCustomPropertyFormatType.mmPropertyFormatPercentage:       f = ElnerexCore.PropertyFormat.Percentage;        break;
        case ElnerexInterop.MmCustomPropertyFormatType.mmPropertyFormatFileOrFolderLink: f = ElnerexCore.PropertyFormat.FileOrFolderLink;  break;
        // The interop List format pairs with the core PickList format, and the reverse method
        // pairs them the same way, so a rename on either side must change both switches.
        case ElnerexInterop.MmCustomPropertyFormatType.mmPropertyFormatList:             f = ElnerexCore.PropertyFormat.PickList;              break;
        case ElnerexInterop.MmCustomPropertyFormatType.mmPropertyFormatReal:             f = ElnerexCore.PropertyFormat.Real;              break;
        case ElnerexInterop.MmCustomPropertyFormatType.mmPropertyFormatCustom:           f = ElnerexCore.PropertyFormat.Custom;            break;
      }

      return f;
    }

    /// <summary>
    /// Core-to-interop format mapping; an unlisted core value falls back to mmPropertyFormatText.
    /// </summary>
    internal static ElnerexInterop.MmCustomPropertyFormatType ToPropertyFormat(ElnerexCore.PropertyFormat type)
    {
      ElnerexInterop.MmCustomPropertyFormatType f = ElnerexInterop.MmCustomPropertyFormatType.mmPropertyFormatText;
      switch (type)
      {
        case ElnerexCore.PropertyFormat.Text:               f = ElnerexInterop.MmCustomPropertyFormatType.mmPropertyFormatText;              break;
        case ElnerexCore.PropertyFormat.Color:              f = ElnerexInterop.MmCustomPropertyFormatType.mmPropertyFormatColor;             break;
        case ElnerexCore.PropertyFormat.Date:               f = ElnerexInterop.MmCustomPropertyFormatType.mmPropertyFormatDate;              break;
        case ElnerexCore.PropertyFormat.Time:               f = ElnerexInterop.MmCustomPropertyFormatType.mmPropertyFormatTime;              break;
        case ElnerexCore.PropertyFormat.DateAndTime:        f = ElnerexInterop.MmCustomPropertyFormatType.mmPropertyFormatDateAndTime;       break;
        case ElnerexCore.PropertyFormat.MaskedField:        f = ElnerexInterop.MmCustomPropertyFormatType.mmPropertyFormatMaskedField;       break;
        case ElnerexCore.PropertyFormat.MultiLineText:      f = ElnerexInterop.MmCustomPropertyFormatType.mmPropertyFormatMultiLineText;     break;
        case ElnerexCore.PropertyFormat.Boolean:            f = ElnerexInterop.MmCustomPropertyFormatType.mmPropertyFormatBoolean;           break;
        case ElnerexCore.PropertyFormat.Integer:            f = ElnerexInterop.MmCustomPropertyFormatType.mmPropertyFormatInteger;           break;
        case ElnerexCore.PropertyFormat.Currency:           f = ElnerexInterop.MmCustomPropertyFormatType.mmPropertyFormatCurrency;          break;
        case ElnerexCore.PropertyFormat.Percentage:         f = ElnerexInterop.MmCustomPropertyFormatType.mmPropertyFormatPercentage;        break;
        case ElnerexCore.PropertyFormat.FileOrFolderLink:   f = ElnerexInterop.MmCustomPropertyFormatType.mmPropertyFormatFileOrFolderLink;  break;
        case ElnerexCore.PropertyFormat.PickList:               f = ElnerexInterop.MmCustomPropertyFormatType.mmPropertyFormatList;              break;
        case ElnerexCore.PropertyFormat.Real:               f = ElnerexInterop.MmCustomPropertyFormatType.mmPropertyFormatReal;              break;
        case ElnerexCore.PropertyFormat.Custom:             f = ElnerexInterop.MmCustomPropertyFormatType.mmPropertyFormatCustom;            break;
      }


      return f;
    }

    /// <summary>
    /// Interop-to-core positive currency layout; an unlisted value falls back to SymbolNumber.
    /// </summary>
    internal static ElnerexCore.PositiveCurrencyRepresentation ToPositiveCurrencyRepresentation(ElnerexInterop.MmPositiveCurrencyRepresentation format)
    {
      ElnerexCore.PositiveCurrencyRepresentation f = ElnerexCore.PositiveCurrencyRepresentation.SymbolNumber;
      switch (format)
      {
        case ElnerexInterop.MmPositiveCurrencyRepresentation.mmPositiveCurrencySymbolNumber:       f = ElnerexCore.PositiveCurrencyRepresentation.SymbolNumber;       break;
        case ElnerexInterop.MmPositiveCurrencyRepresentation.mmPositiveCurrencyNumberSymbol:       f = ElnerexCore.PositiveCurrencyRepresentation.NumberSymbol;       break;
        case ElnerexInterop.MmPositiveCurrencyRepresentation.mmPositiveCurrencySymbolSpaceNumber:  f = ElnerexCore.PositiveCurrencyRepresentation.SymbolSpaceNumber;  break;
        case ElnerexInterop.MmPositiveCurrencyRepresentation.mmPositiveCurrencyNumberSpaceSymbol:  f = ElnerexCore.PositiveCurrencyRepresentation.NumberSpaceSymbol;  break;
      }

      return f;
    }

    /// <summary>
    /// Core-to-interop positive currency layout; an unlisted value yields default(...), the interop
    /// member whose numeric value is zero, instead of a named member.
    /// </summary>
    internal static ElnerexInterop.MmPositiveCurrencyRepresentation ToPositiveCurrencyRepresentation(ElnerexCore.PositiveCurrencyRepresentation format)
    {
      ElnerexInterop.MmPositiveCurrencyRepresentation f = default(ElnerexInterop.MmPositiveCurrencyRepresentation);
      switch (format)
      {
        case ElnerexCore.PositiveCurrencyRepresentation.SymbolNumber:       f = ElnerexInterop.MmPositiveCurrencyRepresentation.mmPositiveCurrencySymbolNumber;       break;
        case ElnerexCore.PositiveCurrencyRepresentation.NumberSymbol:       f = ElnerexInterop.MmPositiveCurrencyRepresentation.mmPositiveCurrencyNumberSymbol;       break;
        case ElnerexCore.PositiveCurrencyRepresentation.SymbolSpaceNumber:  f = ElnerexInterop.MmPositiveCurrencyRepresentation.mmPositiveCurrencySymbolSpaceNumber;  break;
        case ElnerexCore.PositiveCurrencyRepresentation.NumberSpaceSymbol:  f = ElnerexInterop.MmPositiveCurrencyRepresentation.mmPositiveCurrencyNumberSpaceSymbol;  break;
      }

      return f;
    }

    /// <summary>
    /// Interop-to-core negative currency layout over sixteen cases; an unlisted value falls back to
    /// ParenthesisSymbolNumber.
    /// </summary>
    internal static ElnerexCore.NegativeCurrencyRepresentation ToNegativeCurrencyRepresentation(ElnerexInterop.MmNegativeCurrencyRepresentation format)
    {
      ElnerexCore.NegativeCurrencyRepresentation f = ElnerexCore.NegativeCurrencyRepresentation.ParenthesisSymbolNumber;
      switch (format)
      {
        case ElnerexInterop.MmNegativeCurrencyRepresentation.mmNegativeCurrencyParenthesisSymbolNumber:  f = ElnerexCore.NegativeCurrencyRepresentation.ParenthesisSymbolNumber;  break;
        case ElnerexInterop.MmNegativeCurrencyRepresentation.mmNegativeCurrencySignSymbolNumber:        f = ElnerexCore.NegativeCurrencyRepresentation.SignSymbolNumber;        break;
        case ElnerexInterop.MmNegativeCurrencyRepresentation.mmNegativeCurrencySymbolSignNumber:        f = ElnerexCore.NegativeCurrencyRepresentation.SymbolSignNumber;        break;
        case ElnerexInterop.MmNegativeCurrencyRepresentation.mmNegativeCurrencySymbolNumberSign:        f = ElnerexCore.NegativeCurrencyRepresentation.SymbolNumberSign;        break;
        case ElnerexInterop.MmNegativeCurrencyRepresentation.mmNegativeCurrencyParenthesisNumberSymbol: f = ElnerexCore.NegativeCurrencyRepresentation.ParenthesisNumberSymbol; break;
        case ElnerexInterop.MmNegativeCurrencyRepresentation.mmNegativeCurrencySignNumberSymbol:        f = ElnerexCore.NegativeCurrencyRepresentation.SignNumberSymbol;        break;
        case ElnerexInterop.MmNegativeCurrencyRepresentation.mmNegativeCurrencyNumberSignSymbol:        f = ElnerexCore.NegativeCurrencyRepresentation.NumberSignSymbol;        break;
        case ElnerexInterop.MmNegativeCurrencyRepresentation.mmNegativeCurrencyNumberSymbolSign:        f = ElnerexCore.NegativeCurrencyRepresentation.NumberSymbolSign;        break;
        case ElnerexInterop.MmNegativeCurrencyRepresentation.mmNegativeCurrencySignNumberSpaceSymbol:  f = ElnerexCore.NegativeCurrencyRepresentation.SignNumberSpaceSymbol;  break;
        case ElnerexInterop.MmNegativeCurrencyRepresentation.mmNegativeCurrencySignSymbolSpaceNumber:  f = ElnerexCore.NegativeCurrencyRepresentation.SignSymbolSpaceNumber;  break;
        case ElnerexInterop.MmNegativeCurrencyRepresentation.mmNegativeCurrencyNumberSpaceSymbolSign:  f = ElnerexCore.NegativeCurrencyRepresentation.NumberSpaceSymbolSign;  break;
        case ElnerexInterop.MmNegativeCurrencyRepresentation.mmNegativeCurrencySymbolSpaceNumberSign:  f = ElnerexCore.NegativeCurrencyRepresentation.SymbolSpaceNumberSign;  break;
        case ElnerexInterop.MmNegativeCurrencyRepresentation.mmNegativeCurrencySymbolSpaceSignNumber:  f = ElnerexCore.NegativeCurrencyRepresentation.SymbolSpaceSignNumber;  break;
        case ElnerexInterop.MmNegativeCurrencyRepresentation.mmNegativeCurrencyNumberSignSpaceSymbol:  f = ElnerexCore.NegativeCurrencyRepresentation.NumberSignSpaceSymbol;  break;
        case ElnerexInterop.MmNegativeCurrencyRepresentation.mmNegativeCurrencyParenthesisSymbolSpaceNumber:  f = ElnerexCore.NegativeCurrencyRepresentation.ParenthesisSymbolSpaceNumber;  break ;
        case ElnerexInterop.MmNegativeCurrencyRepresentation.mmNegativeCurrencyParenthesisNumberSpaceSymbol:  f = ElnerexCore.NegativeCurrencyRepresentation.ParenthesisNumberSpaceSymbol;  break;
      }

      return f;
    }

    /// <summary>
    /// Core-to-interop negative currency layout; an unlisted value yields the zero-valued interop
    /// member through default(...).
    /// </summary>
    internal static ElnerexInterop.MmNegativeCurrencyRepresentation ToNegativeCurrencyRepresentation(ElnerexCore.NegativeCurrencyRepresentation format)
    {
      ElnerexInterop.MmNegativeCurrencyRepresentation f = default(ElnerexInterop.MmNegativeCurrencyRepresentation);
      switch (format)
      {
        case ElnerexCore.NegativeCurrencyRepresentation.ParenthesisSymbolNumber:  f = ElnerexInterop.MmNegativeCurrencyRepresentation.mmNegativeCurrencyParenthesisSymbolNumber;  break;
        case ElnerexCore.NegativeCurrencyRepresentation.SignSymbolNumber:        f = ElnerexInterop.MmNegativeCurrencyRepresentation.mmNegativeCurrencySignSymbolNumber;        break;
        case ElnerexCore.NegativeCurrencyRepresentation.SymbolSignNumber:        f = ElnerexInterop.MmNegativeCurrencyRepresentation.mmNegativeCurrencySymbolSignNumber;        break;
        case ElnerexCore.NegativeCurrencyRepresentation.SymbolNumberSign:        f = ElnerexInterop.MmNegativeCurrencyRepresentation.mmNegativeCurrencySymbolNumberSign;        break;
        case ElnerexCore.NegativeCurrencyRepresentation.ParenthesisNumberSymbol: f = ElnerexInterop.MmNegativeCurrencyRepresentation.mmNegativeCurrencyParenthesisNumberSymbol; break;
        case ElnerexCore.NegativeCurrencyRepresentation.SignNumberSymbol:        f = ElnerexInterop.MmNegativeCurrencyRepresentation.mmNegativeCurrencySignNumberSymbol;        break;
        case ElnerexCore.NegativeCurrencyRepresentation.NumberSignSymbol:        f = ElnerexInterop.MmNegativeCurrencyRepresentation.mmNegativeCurrencyNumberSignSymbol;        break;
        case ElnerexCore.NegativeCurrencyRepresentation.NumberSymbolSign:        f = ElnerexInterop.MmNegativeCurrencyRepresentation.mmNegativeCurrencyNumberSymbolSign;        break;
        case ElnerexCore.NegativeCurrencyRepresentation.SignNumberSpaceSymbol:   f = ElnerexInterop.MmNegativeCurrencyRepresentation.mmNegativeCurrencySignNumberSpaceSymbol;  break;
        case ElnerexCore.NegativeCurrencyRepresentation.SignSymbolSpaceNumber:   f = ElnerexInterop.MmNegativeCurrencyRepresentation.mmNegativeCurrencySignSymbolSpaceNumber;  break;
        case ElnerexCore.NegativeCurrencyRepresentation.NumberSpaceSymbolSign:   f = ElnerexInterop.MmNegativeCurrencyRepresentation.mmNegativeCurrencyNumberSpaceSymbolSign;  break;
        case ElnerexCore.NegativeCurrencyRepresentation.SymbolSpaceNumberSign:   f = ElnerexInterop.MmNegativeCurrencyRepresentation.mmNegativeCurrencySymbolSpaceNumberSign;  break;
        case ElnerexCore.NegativeCurrencyRepresentation.SymbolSpaceSignNumber:   f = ElnerexInterop.MmNegativeCurrencyRepresentation.mmNegativeCurrencySymbolSpaceSignNumber;  break;
        case ElnerexCore.NegativeCurrencyRepresentation.NumberSignSpaceSymbol:   f = ElnerexInterop.MmNegativeCurrencyRepresentation.mmNegativeCurrencyNumberSignSpaceSymbol;  break;
        case ElnerexCore.NegativeCurrencyRepresentation.ParenthesisSymbolSpaceNumber:  f = ElnerexInterop.MmNegativeCurrencyRepresentation.mmNegativeCurrencyParenthesisSymbolSpaceNumber;  break;
        case ElnerexCore.NegativeCurrencyRepresentation.ParenthesisNumberSpaceSymbol:  f = ElnerexInterop.MmNegativeCurrencyRepresentation.mmNegativeCurrencyParenthesisNumberSpaceSymbol;  break;
      }

      return f;
    }
    #endregion

    /// <summary>
    /// Linear search for a custom property by name, compared ordinally and ignoring case, so "Cost"
    /// finds "COST". Candidates that don't match are released as the loop passes them. The first
    /// match is returned without being released and the caller must release it. The method returns
    /// null when nothing matches. The collection itself is not released here.
    /// </summary>
    internal static ElnerexInterop.CustomProperty FindCustomProperty(ElnerexInterop.CustomPropertyCollection collection, string name)
    {
      ElnerexInterop.CustomProperty property = null;

      foreach (ElnerexInterop.CustomProperty candidate in collection.Cast<ElnerexInterop.CustomProperty>())
      {
        // string.Compare returns 0 for a case-insensitive match; the break keeps the matched
        // candidate out of the release below.
        if (string.Compare(candidate.CustomPropertyName, name, StringComparison.OrdinalIgnoreCase) == 0)
        {
          property = candidate;
          break;
        }

        ComUtilities.Release(candidate);
      }

      return property;
    }

    /// <summary>
    /// Same search pattern as FindCustomProperty, matching on the formula text ordinally and
    /// ignoring case. A non-null result is the caller's to release, and null means no formula
    /// matched.
    /// </summary>
    internal static ElnerexInterop.Formula FindFormula(ElnerexInterop.Formulas collection, string formulaText)
    {
      ElnerexInterop.Formula formula = null;

      foreach (ElnerexInterop.Formula candidate in collection.Cast<ElnerexInterop.Formula>())
      {
        if (string.Compare(candidate.Text, formulaText, StringComparison.OrdinalIgnoreCase) == 0)
        {
          formula = candidate;
          break;
        }

        ComUtilities.Release(candidate);
      }

      return formula;
    }

    /// <summary>
    /// Maps the four interop dependency kinds and mmNone; any other value yields
    /// TaskDependency.None.
    /// </summary>
    internal static ElnerexCore.TaskDependency ToTaskDependency(ElnerexInterop.MmDependencyType dependency)
    {
      ElnerexCore.TaskDependency td = ElnerexCore.TaskDependency.None;
      switch (dependency)
      {
        case ElnerexInterop.MmDependencyType.mmNone:           td = ElnerexCore.TaskDependency.None;           break;
        case ElnerexInterop.MmDependencyType.mmFinishToStart:  td = ElnerexCore.TaskDependency.FinishToStart;  break;
        case ElnerexInterop.MmDependencyType.mmStartToFinish:  td = ElnerexCore.TaskDependency.StartToFinish;  break;
        case ElnerexInterop.MmDependencyType.mmStartToStart:   td = ElnerexCore.TaskDependency.StartToStart;   break;
        case ElnerexInterop.MmDependencyType.mmFinishToFinish: td = ElnerexCore.TaskDependency.FinishToFinish; break;
      }

      return td;
    }

    /// <summary>
    /// Maps the five interop duration units; an unlisted unit falls back to Day, the same result as
    /// mmDays.
    /// </summary>
    internal static ElnerexCore.TaskDurationUnit ToTaskDurationUnit(ElnerexInterop.MmDurationUnit unit)
    {
      ElnerexCore.TaskDurationUnit tdu = ElnerexCore.TaskDurationUnit.Day;
      switch (unit)
      {
        case ElnerexInterop.MmDurationUnit.mmHours:    tdu = ElnerexCore.TaskDurationUnit.Hour;    break;
        case ElnerexInterop.MmDurationUnit.mmDays:     tdu = ElnerexCore.TaskDurationUnit.Day;     break;
        case ElnerexInterop.MmDurationUnit.mmWeeks:    tdu = ElnerexCore.TaskDurationUnit.Week;    break;
        case ElnerexInterop.MmDurationUnit.mmMonths:   tdu = ElnerexCore.TaskDurationUnit.Month;   break;
        case ElnerexInterop.MmDurationUnit.mmMinutes:  tdu = ElnerexCore.TaskDurationUnit.Minute;  break;
      }

      return tdu;
    }

    /// <summary>
    /// Maps the six connection shapes to arrow types, with some names widened, for example
    /// mmConShapeStealth to StealthArrow. An unlisted shape yields NoArrow.
    /// </summary>
    internal static ElnerexCore.RelationshipConnectionType ToRelationshipConnectionType(ElnerexInterop.MmConnectionShape shape)
    {
        ElnerexCore.RelationshipConnectionType cs = ElnerexCore.RelationshipConnectionType.NoArrow;
        switch (shape)
        {
          case ElnerexInterop.MmConnectionShape.mmConShapeNoArrow:    cs = ElnerexCore.RelationshipConnectionType.NoArrow;    break;
          case ElnerexInterop.MmConnectionShape.mmConShapeArrow:      cs = ElnerexCore.RelationshipConnectionType.Arrow;      break;
          case ElnerexInterop.MmConnectionShape.mmConShapeOpenArrow:  cs = ElnerexCore.RelationshipConnectionType.OpenArrow;  break;
          case ElnerexInterop.MmConnectionShape.mmConShapeStealth:    cs = ElnerexCore.RelationshipConnectionType.StealthArrow;    break;
          case ElnerexInterop.MmConnectionShape.mmConShapeDiamond:    cs = ElnerexCore.RelationshipConnectionType.DiamondArrow;    break;
          case ElnerexInterop.MmConnectionShape.mmConShapeOval:       cs = ElnerexCore.RelationshipConnectionType.OvalArrow;       break;
        }

        return cs;
    }

    /// <summary>
    /// Reads the priority through the marker's intermediate priority object, which is released in
    /// the finally block whether or not the read throws. The marker itself is not released.
    /// </summary>
    internal static ElnerexInterop.MmTaskPriority GetPriority(ElnerexInterop.MapMarker marker)
    {
      ElnerexInterop.MmTaskPriority p = ElnerexInterop.MmTaskPriority.mmTaskPriorityNone;
      ElnerexInterop.MapMarkerPriority priority = null;
      try
      {
        priority = marker.Priority;
        p = priority.Priority;
      }
      finally
      {
        ComUtilities.Release(priority);
        priority = null;
      }

      return p;
    }

    /// <summary>
    /// Same pattern as GetPriority for the percentage object. The -1 starting value is never
    /// returned, because a failed read propagates its exception.
    /// </summary>
    internal static int GetProgress(ElnerexInterop.MapMarker marker)
    {
      int progress = -1;
      ElnerexInterop.MapMarkerPercentage percentage = null;
      try
      {
        percentage = marker.Percentage;
        progress = percentage.Percentage;
      }
      finally
      {
        ComUtilities.Release(percentage);
        percentage = null;
      }

      return progress;
    }

    /// <summary>
    /// Looks up the document's map marker for an icon. Stock icons are matched by their stock
    /// value; every other icon type is matched by its custom signature. If the groups object is
    /// null, the null-conditional calls leave the marker null. A marker that is found is returned
    /// unreleased for the caller to release.
    /// </summary>
    internal static ElnerexInterop.MapMarker FindIconMapMarker(ElnerexInterop.Document document, ElnerexInterop.Icon icon)
    {
      ElnerexInterop.MapMarker marker = null;
      ElnerexInterop.MapMarkerGroups groups = null;
      try
      {
        groups = document.MapMarkerGroups;
        marker = (icon.Type == ElnerexInterop.MmIconType.mmStockIcon) ? (groups?.FindStockIconMarker(icon.StockIcon))
                                                                      : (groups?.FindCustomIconMarker(icon.CustomIconSignature));
      }
      finally
      {
        ComUtilities.Release(groups);
        groups = null;
      }

      return marker;
    }

    /// <summary>
    /// Returns an empty string for any icon type other than custom or stock, so the
    /// IconUniversalSignature constructor's ArgumentException is never reached through this method.
    /// A stock icon gives a string of the form ["Name", ""].
    /// </summary>
    internal static string GetIconUniversalSignature(ElnerexInterop.Icon icon)
    {
      string signature = string.Empty;
      ElnerexInterop.MmIconType iconType = icon.Type;
      if (iconType == ElnerexInterop.MmIconType.mmCustomIcon || iconType == ElnerexInterop.MmIconType.mmStockIcon)
      {
        signature = new IconUniversalSignature(icon).ToString();
      }

      return signature;
    }

    /// <summary>
    /// Same signature as the Icon overload, taken from the marker's icon object, which is released
    /// afterwards; the marker stays the caller's.
    /// </summary>
    internal static string GetIconUniversalSignature(ElnerexInterop.MapMarker marker)
    {
      string signature = string.Empty;
      ElnerexInterop.MapMarkerIcon icon = null;
      try
      {
        icon = marker.Icon;
        ElnerexInterop.MmIconType iconType = icon.Type;
        if (iconType == ElnerexInterop.MmIconType.mmCustomIcon || iconType == ElnerexInterop.MmIconType.mmStockIcon)
        {
          signature = new IconUniversalSignature(icon).ToString();
        }
      }
      finally
      {
        ComUtilities.Release(icon);
        icon = null;
      }

      return signature;
    }

    /// <summary>
    /// Prefers the label of the matching map marker. The icon's own Name is used when no marker is
    /// found or the label is null. The marker found along the way is released before returning.
    /// </summary>
    internal static string GetIconMapMarkerLabel(ElnerexInterop.Document document, ElnerexInterop.Icon icon)
    {
      string marker = string.Empty;
      ElnerexInterop.MapMarker iconMarker = null;
      try
      {
        iconMarker = FindIconMapMarker(document, icon);
        // ?. turns a missing marker into null, and ?? then falls back to the icon name.
        marker = iconMarker?.Label ?? icon.Name;
      }
      finally
      {
        ComUtilities.Release(iconMarker);
        iconMarker = null;
      }

      return marker;
    }

    /// <summary>
    /// The label is the text of the first callout topic the enumeration yields; later callouts are
    /// ignored. An empty string is returned when the collection or that topic is null or not valid.
    /// Both the topic and the collection are released in the finally block.
    /// </summary>
    internal static string GetRelationshipLabel(ElnerexInterop.Relationship relationship)
    {
      string label = string.Empty;
      ElnerexInterop.Topics topics = null;
      ElnerexInterop.Topic topic = null;
      try
      {
        topics = relationship.UnfilteredCalloutTopics;
        if (topics != null && topics.IsValid)
        {
          topic = topics.Cast<ElnerexInterop.Topic>().FirstOrDefault();
          if (topic != null && topic.IsValid)
          {
            label = topic.Text;
          }
        }
      }
      finally
      {
        ComUtilities.Release(topic);
        ComUtilities.Release(topics);
        topic = null;
        topics = null;
      }

      return label;
    }

    /// <summary>
    /// The separator is chosen from the whole string: a semicolon anywhere makes ';' the only
    /// separator, and otherwise ',' is used. For example, "Ann, Bob; Carl" gives "Ann, Bob" and
    /// "Carl", while "Ann, Bob" gives "Ann" and "Bob". Entries are trimmed and empty ones dropped,
    /// so "A;;B " gives "A" and "B".
    /// </summary>
    internal static IEnumerable<string> SplitTaskResources(string resources)
    {
      char resourceSeparator = resources.IndexOf(';') >= 0 ? ';' : ',';

      return from resource in resources.Split(resourceSeparator).Select(resource => resource?.Trim()) where !string.IsNullOrEmpty(resource) select resource;
    }

    /// <summary>
    /// Inverse of SplitTaskResources. Null entries are dropped, the rest are joined with "; ", and
    /// TrimEnd with an empty array strips trailing whitespace. Empty strings are kept, so "" and
    /// "A" join to "; A".
    /// </summary>
    internal static string JoinTaskResources(IEnumerable<string> resources)
    {
      string[] resourceNames = resources.Where(resource => resource != null).ToArray();
      string semicolonSeparator = string.Join("; ", resourceNames).TrimEnd(Array.Empty<char>());
      // A lone name containing a comma, such as "Smith, J", gets a trailing ';' so that
      // SplitTaskResources splits on ';' and returns the single name "Smith, J" instead of "Smith"
      // and "J". Two or more names already contain "; " and need no marker.
      if(resourceNames.Length == 1 && semicolonSeparator.IndexOf(',') >=0 && !semicolonSeparator.EndsWith(";"))
      {
        semicolonSeparator += ";";
      }

      return semicolonSeparator;
    }

    /// <summary>
    /// Lists the icon marker groups in enumeration order. The single-icon group is recorded as an
    /// empty string, icon groups by their GroupId, and other group types are skipped. The empty
    /// string is the same key GetMapMarkerIconsGroup treats as the single-icon group. Each group is
    /// released after inspection, whether or not reading it throws.
    /// </summary>
    internal static IEnumerable<string> GetMapMarkerIconsGroupsIds(ElnerexInterop.Document document)
    {
      List<string> groupsIds = new List<string>();
      ElnerexInterop.MapMarkerGroups groups = null;
      try
      {
        groups = document.MapMarkerGroups;
        if (groups != null && groups.IsValid)
        {
          foreach (ElnerexInterop.MapMarkerGroup group in groups.Cast<ElnerexInterop.MapMarkerGroup>())
          {
            try
            {
              if (group.Type == ElnerexInterop.MmMapMarkerGroupType.mmMapMarkerGroupTypeSingleIcon)
              {
                groupsIds.Add(string.Empty);
              }
              else if (group.Type == ElnerexInterop.MmMapMarkerGroupType.mmMapMarkerGroupTypeIcon)
              {
                groupsIds.Add(group.GroupId);
              }
            }
            finally
            {
              ComUtilities.Release(group);
            }
          }
        }
      }
      finally
      {
        ComUtilities.Release(groups);
        groups = null;
      }

      return groupsIds;
    }

    /// <summary>
    /// Text-label counterpart of GetMapMarkerIconsGroupsIds. The single-text-label group becomes an
    /// empty string and text-label groups contribute their GroupId, matching the keys
    /// GetMapMarkerTagsGroup accepts.
    /// </summary>
    internal static IEnumerable<string> GetMapMarkerTagsGroupsIds(ElnerexInterop.Document document)
    {
      List<string> groupsIds = new List<string>();
      ElnerexInterop.MapMarkerGroups groups = null;
      try
      {
        groups = document.MapMarkerGroups;
        if (groups != null && groups.IsValid)
        {
          foreach (ElnerexInterop.MapMarkerGroup group in groups.Cast<ElnerexInterop.MapMarkerGroup>())
          {
            try
            {
              if (group.Type == ElnerexInterop.MmMapMarkerGroupType.mmMapMarkerGroupTypeSingleTextLabel)
              {
                groupsIds.Add(string.Empty);
              }
              else if (group.Type == ElnerexInterop.MmMapMarkerGroupType.mmMapMarkerGroupTypeTextLabel)
              {
                groupsIds.Add(group.GroupId);
              }
            }
            finally
            {
              ComUtilities.Release(group);
            }
          }
        }
      }
      finally
      {
        ComUtilities.Release(groups);
        groups = null;
      }

      return groupsIds;
    }

    /// <summary>
    /// A null or empty groupId selects the first single-icon group. Any other id selects the first
    /// group whose GroupId is equal by case-sensitive ==, and the group type is not checked in that
    /// branch. Groups passed over are released. A match is returned unreleased for the caller to
    /// release, and null is returned when nothing matches.
    /// </summary>
    internal static ElnerexInterop.MapMarkerGroup GetMapMarkerIconsGroup(ElnerexInterop.Document document, string groupId)
    {
      ElnerexInterop.MapMarkerGroup returnedGroup = null;
      ElnerexInterop.MapMarkerGroups groups = null;
      try
      {
        bool defaultGroup = string.IsNullOrEmpty(groupId);
        groups = document.MapMarkerGroups;
        if (groups != null && groups.IsValid)
        {
          foreach (ElnerexInterop.MapMarkerGroup group in groups.Cast<ElnerexInterop.MapMarkerGroup>())
          {
            if (defaultGroup ? (group.Type == ElnerexInterop.MmMapMarkerGroupType.mmMapMarkerGroupTypeSingleIcon)
                             : (group.GroupId == groupId))
            {
              returnedGroup = group;
              break;
            }

            ComUtilities.Release(group);
          }
        }
      }
      finally
      {
        ComUtilities.Release(groups);
        groups = null;
      }

      return returnedGroup;
    }

    /// <summary>
    /// Text-label counterpart of GetMapMarkerIconsGroup. An empty id selects the single-text-label
    /// group, and any other id matches GroupId exactly whatever the group type. The returned group
    /// is the caller's to release.
    /// </summary>
    internal static ElnerexInterop.MapMarkerGroup GetMapMarkerTagsGroup(ElnerexInterop.Document document, string groupId)
    {
      ElnerexInterop.MapMarkerGroup returnedGroup = null;
      ElnerexInterop.MapMarkerGroups groups = null;
      try
      {
        bool defaultGroup = string.IsNullOrEmpty(groupId);
        groups = document.MapMarkerGroups;
        if (groups != null && groups.IsValid)
        {
          foreach (ElnerexInterop.MapMarkerGroup group in groups.Cast<ElnerexInterop.MapMarkerGroup>())
          {
            if (defaultGroup ? (group.Type == ElnerexInterop.MmMapMarkerGroupType.mmMapMarkerGroupTypeSingleTextLabel)
                             : (group.GroupId == groupId))
            {
              returnedGroup = group;
              break;
            }

            ComUtilities.Release(group);
          }
        }
      }
      finally
      {
        ComUtilities.Release(groups);
        groups = null;
      }

      return returnedGroup;
    }

    /// <summary>
    /// Returns the first group of priority type, unreleased, or null if the collection is missing,
    /// invalid or has no such group.
    /// </summary>
    internal static ElnerexInterop.MapMarkerGroup GetMapMarkerPrioritiesGroup(ElnerexInterop.Document document)
    {
      ElnerexInterop.MapMarkerGroup returnedGroup = null;
      ElnerexInterop.MapMarkerGroups groups = null;
      try
      {
        groups = document.MapMarkerGroups;
        if (groups != null && groups.IsValid)
        {
          foreach (ElnerexInterop.MapMarkerGroup group in groups.Cast<ElnerexInterop.MapMarkerGroup>())
          {
            if (group.Type == ElnerexInterop.MmMapMarkerGroupType.mmMapMarkerGroupTypePriority)
            {
              returnedGroup = group;
              break;
            }

            ComUtilities.Release(group);
          }
        }
      }
      finally
      {
        ComUtilities.Release(groups);
        groups = null;
      }

      return returnedGroup;
    }

    /// <summary>
    /// Returns the first percentage-complete group, unreleased, or null under the same conditions
    /// as GetMapMarkerPrioritiesGroup.
    /// </summary>
    internal static ElnerexInterop.MapMarkerGroup GetMapMarkerProgressGroup(ElnerexInterop.Document document)
    {
      ElnerexInterop.MapMarkerGroup returnedGroup = null;
      ElnerexInterop.MapMarkerGroups groups = null;
      try
      {
        groups = document.MapMarkerGroups;
        if (groups != null && groups.IsValid)
        {
          foreach (ElnerexInterop.MapMarkerGroup group in groups.Cast<ElnerexInterop.MapMarkerGroup>())
          {
            if (group.Type == ElnerexInterop.MmMapMarkerGroupType.mmMapMarkerGroupTypePercentageComplete)
            {
              returnedGroup = group;
              break;
            }

            ComUtilities.Release(group);
          }
        }
      }
      finally
      {
        ComUtilities.Release(groups);
        groups = null;
      }

      return returnedGroup;
    }

    /// <summary>
    /// Builds the cost format from the document calendar's currency symbol, decimal places and two
    /// representations. It returns null when the calendar is null or not valid, so callers must
    /// handle a null format.
    /// </summary>
    internal static ElnerexCore.CurrencyFormat GetCostFormat(ElnerexInterop.Document document)
    {
      ElnerexCore.CurrencyFormat currencyFormat = null;
      ElnerexInterop.Calendar calendar = null;
      try
      {
        calendar = document.Calendar;
        if (calendar != null && calendar.IsValid)
        {
          string symbol = calendar.CurrencySymbol;
          int decimalPlaces = calendar.DecimalPlaces;
          ElnerexInterop.MmPositiveCurrencyRepresentation positive = calendar.PositiveCurrencyRepresentation;
          ElnerexInterop.MmNegativeCurrencyRepresentation negative = calendar.NegativeCurrencyRepresentation;

          currencyFormat = GetCostFormat(symbol, decimalPlaces, positive, negative);
        }
      }
      finally
      {
        ComUtilities.Release(calendar);
        calendar = null;
      }

      return currencyFormat;
    }

    /// <summary>
    /// Translates the two interop representations through the converters above into a new
    /// CurrencyFormat; the symbol and decimal places are copied as given.
    /// </summary>
    internal static ElnerexCore.CurrencyFormat GetCostFormat(string symbol, int decimalPlaces, ElnerexInterop.MmPositiveCurrencyRepresentation positiveFormat, ElnerexInterop.MmNegativeCurrencyRepresentation negativeFormat)
    {
      return new ElnerexCore.CurrencyFormat
      {
        Symbol = symbol, 
        DecimalPaces = decimalPlaces, 
        PositiveRepresentation = ToPositiveCurrencyRepresentation(positiveFormat), 
        NegativeRepresentation = ToNegativeCurrencyRepresentation(negativeFormat)
      };
    }

    #region Added Functions to convert Icon objects into Signatures for Excel
    // IconUniversalSignature class allow to define a unique signature for icons.
    // As the mapmarker Id is not unique and persist even after mapmarker deletion
    // this class allow to define a signature based on the mapmarker definition.
    internal sealed class IconUniversalSignature
    {
      /// <summary>
      /// Used only by Parse, which fills in the properties after constructing an empty signature.
      /// </summary>
      private IconUniversalSignature()
      {
      }

      /// <summary>
      /// Starts as an empty string and stays empty for stock icons, which gives the empty second
      /// slot in ToString.
      /// </summary>
      internal string CustomIcon { get; private set; } = string.Empty;

      /// <summary>
      /// Sets exactly one of StockIcon or CustomIcon. A null icon makes icon?.Type null, which
      /// falls to the default case and throws ArgumentException, as does any type other than stock
      /// or custom.
      /// </summary>
      internal IconUniversalSignature(ElnerexInterop.Icon icon)
      {
        switch (icon?.Type)
        {
          case ElnerexInterop.MmIconType.mmStockIcon:
            StockIcon = icon.StockIcon;
            break;
          case ElnerexInterop.MmIconType.mmCustomIcon:
            CustomIcon = icon.CustomIconSignature;
            break;
          default:
            throw new ArgumentException("Unsupported icon type");
        }
      }

      /// <summary>
      /// Same rules as the Icon constructor, applied to a map marker's icon object.
      /// </summary>
      internal IconUniversalSignature(ElnerexInterop.MapMarkerIcon icon)
      {
        switch (icon?.Type)
        {
          case ElnerexInterop.MmIconType.mmStockIcon:
            StockIcon = icon.StockIcon;
            break;
          case ElnerexInterop.MmIconType.mmCustomIcon:
            CustomIcon = icon.CustomIconSignature;
            break;
          default:
            throw new ArgumentException("Unsupported icon type");
        }
      }

      /// <summary>
      /// Null unless the signature came from a stock icon, so HasValue tells stock and custom
      /// signatures apart.
      /// </summary>
      internal ElnerexInterop.MmStockIcon? StockIcon { get; private set;}

      /// <summary>
      /// Produces ["StockName", ""] for a stock icon and ["", "signature"] for a custom one. The
      /// stock part comes from the enum's ToString, which gives the member name.
      /// </summary>
      public override string ToString()
      {
        string stockIcon = StockIcon.HasValue ? StockIcon.Value.ToString() : string.Empty;
        string customIcon = CustomIcon;

        return $"[\"{stockIcon}\", \"{customIcon}\"]"; 
      }

      /// <summary>
      /// Reads back the ToString form. The regex is not anchored, so the first bracketed pair
      /// anywhere in the value is used. The stock part must be word characters, and the custom part
      /// must contain no whitespace, or the match fails and ArgumentException is thrown.
      /// </summary>
      public static IconUniversalSignature Parse(string value)
      {
        IconUniversalSignature signature = new IconUniversalSignature();
        Match match = Regex.Match(value, @"\[""(\w*)"",\s*""(\S*)""\]");
        if (match.Success)
        {
          string stockIcon = match.Groups[1].Value;
          string customIcon = match.Groups[2].Value;

          if (!string.IsNullOrEmpty(stockIcon))
          {
            // Enum.Parse is case-sensitive here and throws ArgumentException for a name that isn't
            // a member of the enum. An empty first slot leaves StockIcon null.
            signature.StockIcon = (ElnerexInterop.MmStockIcon)Enum.Parse(typeof(ElnerexInterop.MmStockIcon), stockIcon);
          }

          // Assigned even when empty, so a stock signature parses back with CustomIcon empty, as
          // ToString wrote it.
          signature.CustomIcon = customIcon;
        }
        else
        {
          throw new ArgumentException($"Invalid IconUniversalSignature string representation.");
        }
                                
        return signature;
      }
    }
    #endregion
  }
}
