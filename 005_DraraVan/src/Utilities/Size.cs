/*
 * Parses a "WxH" string such as "640x480" into Width 640 and Height 480, setting IsValid only when
 * both parts parse.
 */
using System;

namespace DraraVan.Utilities
{
  public class Size
  {
    public int Width { get; set; }

    public int Height { get; set; }

    public bool IsValid { get; }

    public Size(string dimensions)
    {

      if (!String.IsNullOrEmpty(dimensions))
      {
        try
        {
          // Only the first two parts are read, so "1x2x3" still counts as valid.
          var split = dimensions.Split('x');
          Width = Int32.Parse(split[0]);
          Height = Int32.Parse(split[1]);
          IsValid = true;
        }
        catch (Exception ex)
        {
          // A missing part or a non-number is logged, not thrown; Width may already be set while
          // IsValid stays false.
          Logger.LogException(ex);
        } 
      }
    }

  }
}
