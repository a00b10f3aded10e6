namespace MMSharePointConnector.UI_Components.View_Models
{
    #region - Using Directives -

    using Elnerex.UI.WPF.ViewModels;

    #endregion Using Directives

    /// <summary>
    /// A base class for MindManager Add-In View Models that communicate with a mapped
    /// MindManager Object such as a Topic or Map.
    /// </summary>
    public class MappableViewModel : ObservableModel
    {
        #region - Public Properties -

        /// <summary>
        /// Represents whether the instance is mapped to a MindManager object.
        /// </summary>
        /// <remarks>
        /// This value for this property must be explicitly set in the implementing view or view model when
        /// adding or removing from within a particular collection, and is not otherwise observable within
        /// this VM instance. Do not bind directly to this property, as it's not part of a stable contract.
        /// </remarks>
        public bool IsMapped
        {
            // This is plain state with no link to any mapping; it changes only when a caller sets
            // it.
            get => m_isMapped;
            set
            {
                if (m_isMapped != value)
                {
                    m_isMapped = value;
                    NotifyPropertyChanged();
                }
            }
        }

        #endregion Public Properties

        #region - Private Fields -

        private bool m_isMapped;

        #endregion Private Fields
    }
}
