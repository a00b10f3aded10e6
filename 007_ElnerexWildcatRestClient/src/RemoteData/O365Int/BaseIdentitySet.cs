/*
 * Observable, serializable holder for two identities, serialized as guest and user. Each is
 * replaced and announced only when the assigned object differs from the current one under the !=
 * comparison.
 */
using System.Runtime.Serialization;
using Elnerex.UI.WPF.ViewModels;

namespace Elnerex.Wildcat.RestClient.RemoteData.O365Int
{
    [DataContract]
    public class BaseIdentitySet : ObservableModel
    {
        private BaseIdentity m_guest;
        [DataMember(Name = "guest")]
        public BaseIdentity Guest
        {
            get { return m_guest; }
            set
            {
                if (m_guest != value)
                {
                    m_guest = value;
                    NotifyPropertyChanged();
                }
            }
        }

        private BaseIdentity m_user;
        [DataMember(Name = "user")]
        public BaseIdentity User
        {
            get { return m_user; }
            set
            {
                if (m_user != value)
                {
                    m_user = value;
                    NotifyPropertyChanged();
                }
            }
        }
    }
}
