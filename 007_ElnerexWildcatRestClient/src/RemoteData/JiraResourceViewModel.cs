namespace Elnerex.Wildcat.RestClient.RemoteData
{
    /// <summary>
    /// One site in the list of sites the account can reach.
    /// </summary>
    public class JiraResourceViewModel : JiraBaseViewModel
    {
        public JiraResourceViewModel(JiraResource data)
        {
            Data = data;
        }

        public JiraResource Data { get; }
    }
}
