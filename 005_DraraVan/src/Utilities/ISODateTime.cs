using System;
using System.Text;

namespace DraraVan.Utilities
{
  /// <summary>
  /// The ISODateTime class is a representation of the ISO 8601 dateTime type.  The mDateTime member,
  /// which is what all the properties expose, is the single source of derivation for the ISO format.
  /// </summary>
  public class ISODateTime
  {
    /// <summary>
    /// Setting this replaces the whole value; every property and formatter below reads from it, so
    /// nothing else needs updating.
    /// </summary>
    public System.DateTime DateTime
    {
      get { return mDateTime; }
      set { mDateTime = value; }
    }
    /// <summary>
    /// Always reports zero and ignores writes; the offset used by ToString is taken from the local
    /// time zone instead.
    /// </summary>
    public int UTCHours { get { return 0; } set {} }
    public int Second { get { return mDateTime.Second; } }
    public int Minute { get { return mDateTime.Minute; } }
    public int Hour { get { return mDateTime.Hour; } }
    /// <summary>
    /// Integer division of the day of the year by seven, so 1 to 6 January give week 0 and 7
    /// January gives week 1.
    /// </summary>
    public int Week { get { return mDateTime.DayOfYear/7; } }
    public int UTCMinutes { get { return 0; } set {} }
    public bool IsValid
    {
      // MinValue marks an empty or explicitly invalidated value; MaxValue is also treated as
      // invalid.
      get { return mDateTime != DateTime.MinValue && mDateTime != DateTime.MaxValue; }
      // Setting true does nothing, so validity can only be restored by assigning a new DateTime.
      set { if(value == false) mDateTime = DateTime.MinValue; }
    }
    /// <summary>
    /// The three parts are never negative, so a zero sum means each is zero.
    /// </summary>
    public bool IsMidnight { get { return (mDateTime.Hour + mDateTime.Minute + mDateTime.Second) == 0; } }
    public bool IsNoon { get { return (mDateTime.Hour == 12 && mDateTime.Minute == 0 && mDateTime.Second == 0); } }
    /// <summary>
    /// Defaults to local now, so an instance built with no arguments is valid.
    /// </summary>
    private DateTime mDateTime = DateTime.Now;
    
    public ISODateTime()
    {
    }
    
    public ISODateTime(bool useUTC)
    {
      if (useUTC)
      {
        // Only the value is shifted; ToString still appends the local offset, not Z.
        this.mDateTime = DateTime.Now.ToUniversalTime();
      }
      else
      {
        mDateTime = DateTime.Now;
      }
    }
    
    public ISODateTime(string isodt)
    {
      // A null or empty string gives MinValue, which IsValid reports as false. Any other string
      // leaves the default local now.
      if ((isodt == null) || (isodt.Length == 0))
      {
        this.mDateTime = DateTime.MinValue;
        return;
      }
    } // isodt constructor

    public ISODateTime(System.DateTime dt)
    {
      mDateTime = dt;
    }
    
    public void AddMinutes(double minutes)
    {
      mDateTime = mDateTime.AddMinutes(minutes);
    }
    
    public void AddHours(double hours)
    {
      mDateTime = mDateTime.AddHours(hours);
    }
    
    public void ClearUTC()
    {
      return;
    }
    
    public System.DateTime ToDateTime()
    {
      return mDateTime;
    }

    /// <summary>
    /// Advances at least one day and stops at the first day whose weekday number is not greater
    /// than the current one. Sunday is 0, so from a Wednesday this stops on the next Sunday, not
    /// the next Wednesday.
    /// </summary>
    public ISODateTime ToNextWeek()
    {
      System.DateTime dt = mDateTime.AddDays(1);
      while ((int)dt.DayOfWeek > (int)mDateTime.DayOfWeek)
      {
        dt = dt.AddDays(1);
      }
      return new ISODateTime(dt);
    }

    /// <summary>
    /// Compares equal to both another ISODateTime and a plain DateTime holding the same value.
    /// </summary>
    public override bool Equals(object obj)
    {
      if(obj is ISODateTime)
        return mDateTime.Equals(((ISODateTime)obj).DateTime);
      else if (obj is DateTime)
        return mDateTime.Equals((DateTime)obj);
      return false;
    }

    public override int GetHashCode()
    {
      return mDateTime.GetHashCode();
    }

    /// <summary>
    /// convert a dt structure into the proper dt string, taking the UTC into
    /// account.
    /// </summary>
    /// <returns>ISO 8601 formatted date/time string</returns>
    public override string ToString()
    {
      StringBuilder sb = new StringBuilder();

      // render in year-month-date format.
      sb.Append(mDateTime.Year);
      
      sb.Append(@"-");
      if(mDateTime.Month < 10) sb.Append(@"0");
      sb.Append(mDateTime.Month);
      
      sb.Append(@"-");
      if(mDateTime.Day < 10) sb.Append(@"0");
      sb.Append(mDateTime.Day);

      sb.Append(@"T");
      if(mDateTime.Hour < 10) sb.Append(@"0");
      sb.Append(mDateTime.Hour);
      
      sb.Append(@":");
      if(mDateTime.Minute < 10) sb.Append(@"0");
      sb.Append(mDateTime.Minute);
      
      sb.Append(@":");
      if(mDateTime.Second < 10) sb.Append(@"0");
      sb.Append(mDateTime.Second);

      // The offset comes from the local time zone for this date, so daylight saving changes the
      // suffix. The stored value is not converted.
      TimeSpan utct = TimeZone.CurrentTimeZone.GetUtcOffset(mDateTime);
      // if utc is 0 then we don't specify it - it is assumed Z (for zulu)
      if (utct.Hours == 0 && utct.Minutes == 0)
      {
        sb.Append('Z');
      }
      else
      {
        // output the UTC (defaults to 0h0m0s)
        sb.Append(((utct.Hours < 0) ? "-" : "+"));

        // Both parts are taken as absolute values once the sign is written, so -5:30 becomes
        // -05:30.
        int hours = Math.Abs(utct.Hours);
        int minutes = Math.Abs(utct.Minutes);

        if (hours < 10){ sb.Append(@"0"); }
        sb.Append(hours);
        
        sb.Append(@":");
        if(minutes < 10) sb.Append(@"0");
        sb.Append(minutes);
      }
      
      return sb.ToString();
    } // ISODateTime.ToString()

    public string ToDateOnlyString()
    {
      StringBuilder sb = new StringBuilder();
      
      // render in year-month-date format.
      sb.Append(mDateTime.Year);
      
      sb.Append(@"-");
      if(mDateTime.Month < 10) sb.Append(@"0");
      sb.Append(mDateTime.Month);
      
      sb.Append(@"-");
      if(mDateTime.Day < 10) sb.Append(@"0");
      sb.Append(mDateTime.Day);
      
      // The time of day is dropped and always written as midnight Z.
      sb.Append(@"T00:00:00Z");

      return sb.ToString();
    }

    public string ToZuluString()
    {
      StringBuilder sb = new StringBuilder();
      // A local (or unspecified) value is converted first, so the Z marker is true.
      DateTime utc = mDateTime.ToUniversalTime();
      
      // render in year-month-date format.
      sb.Append(utc.Year);
      
      sb.Append(@"-");
      if(utc.Month < 10) sb.Append(@"0");
      sb.Append(utc.Month);
      
      sb.Append(@"-");
      if(utc.Day < 10) sb.Append(@"0");
      sb.Append(utc.Day);

      sb.Append(@"T");
      if(utc.Hour < 10) sb.Append(@"0");
      sb.Append(utc.Hour);
      
      sb.Append(@":");
      if(utc.Minute < 10) sb.Append(@"0");
      sb.Append(utc.Minute);
      
      sb.Append(@":");
      if(utc.Second < 10) sb.Append(@"0");
      sb.Append(utc.Second);

      sb.Append("Z");
      return sb.ToString();
    }

    public string ToSharePointZuluString()
    {
      StringBuilder sb = new StringBuilder();

      // render in year-month-date format.
      sb.Append(mDateTime.Year);

      sb.Append(@"-");
      if (mDateTime.Month < 10) sb.Append(@"0");
      sb.Append(mDateTime.Month);

      sb.Append(@"-");
      if (mDateTime.Day < 10) sb.Append(@"0");
      sb.Append(mDateTime.Day);
      // Uses a space instead of T and has no zone suffix.
      sb.Append(" ");

      if (mDateTime.Hour < 10) sb.Append(@"0");
      sb.Append(mDateTime.Hour);

      sb.Append(@":");
      if (mDateTime.Minute < 10) sb.Append(@"0");
      sb.Append(mDateTime.Minute);

      sb.Append(@":");
      if (mDateTime.Second < 10) sb.Append(@"0");
      sb.Append(mDateTime.Second);

      return sb.ToString();
    }

    public static bool operator ==(ISODateTime p1, ISODateTime p2)
    {
      // The object casts avoid calling this operator again, which would recurse.
      if( ((object)p1 == null) && ((object)p2 == null) ) return true;
      if((object)p1 == null) return false;
      if((object)p2 == null) return false;
      return (p1.DateTime == p2.DateTime);
    }

    public static bool operator !=(ISODateTime p1, ISODateTime p2)
    {
      return !(p1 == p2);
    }
    
    /// <summary>
    /// do date and time math.  note the double buffering between ISODateTime and DateTime
    /// return values because we don't want to clobber our current time.
    /// </summary>
    public static Duration operator-(ISODateTime p1, ISODateTime p2)
    {
      return new Duration((p1.DateTime - p2.DateTime).TotalHours);
    }

    public static Duration operator-(ISODateTime p1, System.DateTime p2)
    {
      return new Duration((p1.DateTime - p2).TotalHours);
    }

    /// <summary>
    /// Returns a new instance and leaves p1 unchanged.
    /// </summary>
    public static ISODateTime operator-(ISODateTime p1, Duration p2)
    {
      return new ISODateTime(p1.DateTime.AddHours( 0 - p2.Hours ));
    }

    /// <summary>
    /// Returns a new instance and leaves p1 unchanged, as the subtraction operator does.
    /// </summary>
    public static ISODateTime operator+(ISODateTime p1, Duration p2)
    {
      return new ISODateTime(p1.DateTime.AddHours( p2.Hours ));
    }

    public static bool operator>(ISODateTime p1, ISODateTime p2)
    {
      return (p1.DateTime > p2.DateTime);
    }
    public static bool operator >=(ISODateTime p1, ISODateTime p2)
    {
        return (p1.DateTime >= p2.DateTime);
    }
    public static bool operator>(ISODateTime p1, System.DateTime p2)
    {
      return (p1.DateTime > p2);
    }
    public static bool operator >(System.DateTime p1, ISODateTime p2)
    {
      return (p1 > p2.DateTime);
    }
    public static bool operator<(ISODateTime p1, ISODateTime p2)
    {
      return (p1.DateTime < p2.DateTime);
    }
    public static bool operator <=(ISODateTime p1, ISODateTime p2)
    {
      return (p1.DateTime <= p2.DateTime);
    }
    public static bool operator<(ISODateTime p1, System.DateTime p2)
    {
      return (p1.DateTime < p2);
    }
    public static bool operator <(System.DateTime p1, ISODateTime p2)
    {
      return (p1 < p2.DateTime);
    }
  } // class ISODateTime
  
} // namespace
