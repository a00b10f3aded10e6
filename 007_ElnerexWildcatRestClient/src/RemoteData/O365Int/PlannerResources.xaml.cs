/*
 * Drives the Planner send-to dialog: it keeps the loaded plan list and the current query's PlanId
 * consistent and enables Done only when a plan is chosen. A Client notification does not load
 * plans at once; it sets a flag that the next OnReady consumes by running LoadPlansAsync under an
 * async guard. Assigning Plans clears the current query's PlanId if that plan is not in the new
 * list. Notifications then cascade from Plans to HasCurrentPlan to DoneCommand's can-execute
 * state. The class also listens to the current query model so PlanId edits refresh HasCurrentPlan,
 * and its factory overrides create the Planner query, field-mapping and topic-field view models.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Windows;
using Elnerex.RemoteData;
using Elnerex.UI.WPF.Commands;
using Elnerex.UI.WPF.ViewModels;
using Wpf.Ui.Controls;

namespace Elnerex.Wildcat.RestClient.RemoteData.O365Int
{
    public class PlannerSendToViewModelKeeper 
        : ObservableViewModelKeeper< PlannerSendToViewModel > { }

    public class PlannerSendToViewModel
        : BaseSendToViewModel< IPlannerDataClient, PlannerQuery >
    {
        private IEnumerable< PlannerPlan > m_plans = 
            System.Linq.Enumerable.Empty< PlannerPlan >();

        public IEnumerable< PlannerPlan > Plans
        { 
            get => m_plans;
            private set
            {
                if( !EnumerableEqualityUtilities.Equals( m_plans, value ) )
                {
                    // Captures the selected plan before the list is replaced; with no current
                    // query it is the empty string.
                    var currentPlanId = CurrentQuery?.Model.PlanId ?? String.Empty;

                    m_plans = value;
                    
                    // Example: PlanId "A" with new plans "B" and "C" finds no match, so PlanId
                    // becomes empty and HasCurrentPlan turns false.
                    if( !m_plans.Any( tl => tl.Id == currentPlanId ) )
                        currentPlanId = String.Empty;

                    // Plans is announced before PlanId is written, so listeners see the new list
                    // before the selection changes.
                    NotifyPropertyChanged( );
                    
                    if( CurrentQuery != null )
                        CurrentQuery.Model.PlanId = currentPlanId;
                }
            }
        }

        public bool HasCurrentPlan
        {
            get => !String.IsNullOrEmpty( CurrentQuery?.Model.PlanId );
        }
        
        /// <summary>
        /// Set when Client is notified and cleared by the next OnReady, which then loads plans.
        /// </summary>
        private bool m_loadPlansPostponed = false;
        
        private protected override bool CanDoneCommand( object obj )
        {
            // Done needs both the base conditions and a selected plan.
            return base.CanDoneCommand( obj ) && HasCurrentPlan;
        }

        private protected override async void OnReady( 
            object sender, EventArgs e )
        {
            base.OnReady( sender, e );

            try
            {
                if( m_loadPlansPostponed )
                {
                    // The flag is cleared before awaiting, so another OnReady during the load does
                    // not start a second load unless Client is notified again.
                    m_loadPlansPostponed = false;
                    await LoadPlansAsync( );
                }
            }
            catch( OperationCanceledException )
            {
                // ignore
            }
            catch( Exception x )
            {
                // Other failures go to DialogService when one is set, instead of leaving the async
                // void handler.
                DialogService?.ShowErrorMessage( 
                    String.Empty, x );
            }
        }

        private void OnCurrentQueryModelPropertyChanged( 
            object sender, PropertyChangedEventArgs e )
        {
            switch( e.PropertyName )
            {
            case nameof( PlannerQuery.PlanId ):
                // A PlanId edit on the current query re-raises HasCurrentPlan, which re-evaluates
                // DoneCommand.
                NotifyPropertyChanged( nameof( HasCurrentPlan ) );
                break;
            }
        }

        public override void NotifyPropertyChanged( 
            [System.Runtime.CompilerServices.CallerMemberName] string propertyName = null )
        {
            // The base notification is raised first; the cases below then raise dependent
            // notifications.
            base.NotifyPropertyChanged( propertyName );

            switch( propertyName )
            {
            case nameof( Client ):
                m_loadPlansPostponed = true;
                break;
            case nameof( Plans ):
                // HasCurrentPlan is raised here and again when the PlanId write in the Plans
                // setter reaches OnCurrentQueryModelPropertyChanged.
                NotifyPropertyChanged( nameof( HasCurrentPlan ) );
                break;
            case nameof( HasCurrentPlan ):
                // DoneCommand's can-execute depends on HasCurrentPlan, so the command must be told
                // to re-query it.
                RelayCommand.RaiseCanExecuteChanged( DoneCommand );
                break;
            }
        }
        
        internal override PlannerQuery BuildDefaultQuery( )
        {
            return PlannerTaskUtilities.BuildDefaultSendToQuery( String.Empty );
        }

        internal override BaseQueryViewModel< IPlannerDataClient, PlannerQuery > 
            BuildQueryViewModel( PlannerQuery query, bool isNew )
        {
            // Each query view model gets this object as its host, and the isNew flag is passed
            // through unchanged.
            var result = new PlannerQueryViewModel();
            result.Initialize( this, query, isNew );
            return result;
        }

        internal override BaseFieldMappingViewModel< IPlannerDataClient, PlannerQuery > 
            BuildFieldMappingViewModel( 
                IBaseFieldMappingViewModelHost< IPlannerDataClient, PlannerQuery > host,
                string fieldId ) 
        {
            var result = new PlannerFieldMappingViewModel();
            result.Initialize( host, fieldId );
            return result;
        }

        internal override BaseTopicFieldViewModel< IPlannerDataClient, PlannerQuery > 
            BuidTopicFieldViewModel( 
                IBaseTopicFieldViewModelHost< IPlannerDataClient, PlannerQuery > host, 
                Elnerex.RemoteData.TopicField topicField )
        {
            var result = new PlannerTopicFieldViewModel();
            result.Initialize( host, topicField );
            return result;        
        }
        
        internal override string GetFieldName( string fieldId )
        {
            return PlannerFieldUtilities.GetFieldName( fieldId );
        }

        internal override string GetTopicFieldName( Elnerex.RemoteData.TopicField topicField  )
        {
            return RemoteDataUtilities.GetTopicFieldName( topicField );
        }

        private protected override void SubscribeCurrentQueryEvents( )
        {
            base.SubscribeCurrentQueryEvents();

            // Unsubscribe uses the same guard, so each handler added here can be removed there.
            if( CurrentQuery?.Model == null )
                return;

            CurrentQuery.Model.PropertyChanged += 
                OnCurrentQueryModelPropertyChanged;
        }

        private protected override void UnsubscribeCurrentQueryEvents( )
        {
            base.UnsubscribeCurrentQueryEvents();

            if( CurrentQuery?.Model == null )
                return;

            CurrentQuery.Model.PropertyChanged -= 
                OnCurrentQueryModelPropertyChanged;
        }
    
        private async System.Threading.Tasks.Task LoadPlansAsync( )
        {
            // The guard is disposed even when loading throws; the exception then reaches OnReady's
            // handlers.
            using( MakeAsyncTaskGuard( ) )
            {
                var plans = await Client.LoadPlansAsync( );
                // Assigning through the setter runs the PlanId check and the notification cascade.
                Plans = plans;
            }
        }
    }
} // Elnerex.Wildcat.RestClient.RemoteData.O365Int
