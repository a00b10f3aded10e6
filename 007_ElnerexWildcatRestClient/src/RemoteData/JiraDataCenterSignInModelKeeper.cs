/*
 * Holds a sign-in model and raises a Model change notification whenever the whole instance is
 * replaced, so bindings follow the new object.
 */
namespace Elnerex.Wildcat.RestClient.RemoteData
{
    public class JiraDataCenterSignInModelKeeper : JiraObservableModel
    {
        private JiraDataCenterSignInModel m_model = new JiraDataCenterSignInModel();
        public JiraDataCenterSignInModel Model { get => m_model;
            set
            {
                m_model = value;
                NotifyPropertyChanged("Model");
            }
        }
    }
}
