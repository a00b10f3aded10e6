/*
 * Keeps a serializable maximum item count that is clamped into a fixed range on every assignment
 * and notifies only when the clamped value differs.
 */
using System.Runtime.Serialization;
using Elnerex.UI.WPF.ViewModels;

namespace Elnerex.Wildcat.RestClient.RemoteData.O365Int
{
  [DataContract]
  public class BaseRequestOptions : ObservableModel, IBaseRequestOptions
  {
    public BaseRequestOptions()
    {
    }

    [DataMember(Name = "maxItemCount")]
    public int MaxItemCount
    {
      get { return m_maxItemCount; }
      set
      {
        // Out-of-range values go to the nearest bound: 0 stores 1, 750 stores 500, and 42 stays
        // 42.
        int qClampedValue = value < MinimumItemCountValue
                              ? MinimumItemCountValue
                              : value > MaximumItemCountValue
                                  ? MaximumItemCountValue
                                  : value;

        if (m_maxItemCount != qClampedValue)
        {
          m_maxItemCount = qClampedValue;
          NotifyPropertyChanged(nameof (MaxItemCount));
        }
      }
    }
    
    [IgnoreDataMember]
    public static int MinimumItemCountValue
    {
      get { return 1; }
    }

    [IgnoreDataMember]
    public static int MaximumItemCountValue
    {
      get { return 500; }
    }

    #region PRIVATE MEMBERS
    /// <summary>
    /// Starts at the upper bound of 500.
    /// </summary>
    private int m_maxItemCount = MaximumItemCountValue;
    #endregion
  }
}
