/*
 * Holds a serializable body of content text and an optional content type. Each setter notifies
 * only on a real change, and bodies compare by value over both fields.
 */
using System;
using System.Collections.Generic;
using System.Runtime.Serialization;
using Elnerex.IO.Utilities;
using Elnerex.UI.WPF.ViewModels;
using Newtonsoft.Json;

namespace Elnerex.Wildcat.RestClient.RemoteData.O365Int
{
  [DataContract]
  public class BaseBody : ObservableModel, IEquatable <BaseBody>
  {
    public BaseBody()
    {
    }

    #region DATE MEMBERS
    private string m_content = String.Empty;
    #endregion

    [DataMember(Name = "content")]
    public string Content
    {
      get { return m_content; }
      set
      {
        if (m_content != value)
        {
          m_content = value;
          NotifyPropertyChanged(nameof(Content));
        }
      }
    }

    #region CONTENT TYPE
    private EmjContentType? m_contentType;

    [DataMember(Name = "contentType")]
    [JsonConverter(typeof (StringEnumConverterWithDefault<EmjContentType>))]
    public EmjContentType? ContentType
    {
      get { return m_contentType; }
      set
      {
        if (m_contentType != value)
        {
          m_contentType = value;
          NotifyPropertyChanged(nameof (ContentType));
        }
      }
    }
    #endregion
    
    #region EQUATABLE
    public override bool Equals(object obj)
    {
      return Equals(obj as BaseBody);
    }

    public bool Equals(BaseBody other)
    {
      // Casting to object makes this a plain reference null test instead of the overloaded ==
      // below, which routes back into this method.
      return (object)other != null &&
             Content == other.Content &&
             ContentType == other.ContentType;
    }

    public override int GetHashCode()
    {
      // Combines the same two fields Equals compares, so equal bodies give equal hash codes.
      return HashCode.Combine(Content, ContentType);
    }

    public static bool operator ==(BaseBody left, BaseBody right)
    {
      // EqualityComparer handles null operands before calling Equals, so two nulls compare equal
      // and a single null gives false.
      return EqualityComparer <BaseBody>.Default.Equals(left, right);
    }

    public static bool operator !=(BaseBody left, BaseBody right)
    {
      return !(left == right);
    }
    #endregion
  }
}
