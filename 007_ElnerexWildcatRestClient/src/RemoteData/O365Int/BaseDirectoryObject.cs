/*
 * Holds a directory entry's display name and mail address on top of BaseItem, serialized as
 * displayName and mail. Each setter raises a notification only when the string value actually
 * changes.
 */
using System.Runtime.Serialization;

namespace Elnerex.Wildcat.RestClient.RemoteData.O365Int
{
    [DataContract]
    public class BaseDirectoryObject : BaseItem
    {
        private string m_displayName;
        [DataMember(Name = "displayName")]
        public string DisplayName
        {
            get { return m_displayName; }
            set
            {
                if (m_displayName != value)
                {
                    m_displayName = value;
                    NotifyPropertyChanged();
                }
            }
        }

        private string m_mail;
        [DataMember(Name = "mail")]
        public string Mail
        {
            get { return m_mail; }
            set
            {
                if (m_mail != value)
                {
                    m_mail = value;
                    NotifyPropertyChanged();
                }
            }
        }
    }
}
