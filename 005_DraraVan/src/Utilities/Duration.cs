namespace DraraVan.Utilities
{
  /// <summary>
  /// A span of time in hours, the result of subtracting ISODateTime values and the amount that is added to
  /// or taken from one.
  /// </summary>
  public class Duration
  {
    public double Hours { get; set; }

    public Duration(double hours)
    {
      Hours = hours;
    }
  }
}
