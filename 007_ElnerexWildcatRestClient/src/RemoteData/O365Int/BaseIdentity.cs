/*
 * Extends a directory object with the tenant id it belongs to, serialized as tenantId; the setter
 * raises a notification only when the string changes.
 */
using System.Runtime.Serialization;

namespace Elnerex.Wildcat.RestClient.RemoteData.O365Int
{
    [DataContract]
    public class BaseIdentity : BaseDirectoryObject
    {
        private string m_tenantId;
        [DataMember(Name = "tenantId")]
        public string TenantId
        {
            get { return m_tenantId; }
            set
            {
                if (m_tenantId != value)
                {
                    m_tenantId = value;
                    NotifyPropertyChanged();
                }
            }
        }
    }
}
