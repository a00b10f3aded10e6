/*
 * Acts as the view model for one Planner query: it builds a list of preview selection entries from
 * tasks, chooses the mapping variants by query type, and resets field mappings to those variants'
 * defaults. Send-to queries use one variant set and all other query types use another. Variants is
 * computed on each read, so when the model reports a QueryType change, the handler raises a
 * "Variants" notification for bindings. BuildFieldVariants and ResetFieldMappings read Variants
 * when they are called, so their results follow the query type at that moment.
 */
using System.Collections.Generic;
using System.Linq;
using Elnerex.RemoteData;
using System.ComponentModel;

namespace Elnerex.Wildcat.RestClient.RemoteData.O365Int
{
    public class PlannerQueryViewModel 
        : BaseQueryViewModel< IPlannerDataClient, PlannerQuery >
        , IBasePrieviewItemViewModelHost< PlannerPreviewTask > 
    {
        /// <summary>
        /// Starts as an empty sequence, not null, so bindings see no items before
        /// BuildPrieviewSelection first runs.
        /// </summary>
        private IEnumerable< PlannerPrieviewSelectionViewModel > m_previewSelection =
            System.Linq.Enumerable.Empty< PlannerPrieviewSelectionViewModel >();
        public IEnumerable< PlannerPrieviewSelectionViewModel > PrieviewSelection
        {
            get => m_previewSelection;
            set
            {
                // Notifies only when EnumerableEqualityUtilities reports the old and new sequences
                // differ.
                if( !EnumerableEqualityUtilities.Equals( m_previewSelection, value ) )
                {
                    m_previewSelection = value;
                    NotifyPropertyChanged( );
                }
            }
        }

        /// <summary>
        /// Returns null when Model or Model.Options is null, so callers through the host interface
        /// must handle null.
        /// </summary>
        ICollection< PlannerPreviewTask > IBasePrieviewItemViewModelHost< PlannerPreviewTask >.PreviewItems
        {
            get => Model?.Options?.PreviewItems;
        }

        internal IEnumerable< PlannerTaskMapping.MappingVariant > Variants
        {
            get
            {
                // Reads Model without a null check, so Model must be set before Variants is used.
                if( Model.QueryType == EmjBaseQueryType.SendTo )
                    return PlannerTaskMapping.c_sendToVariants.Value;
                return PlannerTaskMapping.c_variants.Value;
            }
        }

        private void OnModelPropertyChanged( object sender, PropertyChangedEventArgs e )
        {
            switch( e.PropertyName )
            {
            case nameof( Model.QueryType ):
                NotifyPropertyChanged( "Variants" );
                break;
            }
        }

        internal void BuildPrieviewSelection( 
            IEnumerable< PlannerTask > previewTasks, bool cleanSelection = false )
        {
            // Clearing drops items already picked in the model's PreviewItems. Without the flag,
            // earlier picks stay alongside the new selection list.
            if( cleanSelection )
                Model.Options.PreviewItems.Clear();

            // ToList creates one selection view model per task once. A lazy Select would build and
            // initialize new instances on every enumeration.
            PrieviewSelection = previewTasks.Select( 
                t => { 
                    var x = new PlannerPrieviewSelectionViewModel();
                    x.Initialize( this, t );
                    return x;
                } 
            ).ToList();
        }
        
        internal override void BuildFieldVariants( )
        {
            FieldVariants = Variants.Select( v => v as BaseFieldMappingVariant ).ToList( );
        }

        internal override void ResetFieldMappings( )
        {
            foreach( var m in FieldMappings )
            {
                // Matches each mapping to the variant with the same FieldId. A mapping with no
                // match ends up unmapped and keeps its TopicField. With a match, it takes the
                // variant's default and first topic field; First throws if that variant has no
                // topic field variants.
                var variant = Variants.FirstOrDefault( v => v.FieldId == m.FieldId );
                
                m.IsMapped = variant?.IsMappedDefault ?? false;
                if( variant != null )
                    m.TopicField = variant.TopicFieldVariants.First( );
            }
        }

        private protected override void SubscribeModelEvents( )
        {
            base.SubscribeModelEvents( );

            // Unsubscribe uses the same guard, so a handler is only removed where it could have
            // been added.
            if( Model?.Mappings == null )
                return;

            Model.PropertyChanged += OnModelPropertyChanged;
        }

        private protected override void UnsubscribeModelEvents( )
        {
            base.UnsubscribeModelEvents( );

            if( Model?.Mappings == null )
                return;

            Model.PropertyChanged -= OnModelPropertyChanged;
        }
    }

    /// <summary>
    /// Closes the generic bases over the Planner client, query and task types and adds no members.
    /// </summary>
    public class PlannerFieldMappingViewModel
        : BaseFieldMappingViewModel< IPlannerDataClient, PlannerQuery > { }

    public class PlannerTopicFieldViewModel 
        : BaseTopicFieldViewModel< IPlannerDataClient, PlannerQuery > { }

    public class PlannerPrieviewSelectionViewModel
        : BasePrieviewItemSelectionViewModel< PlannerTask, PlannerPreviewTask > { }
} // Elnerex.Wildcat.RestClient.RemoteData.O365Int
