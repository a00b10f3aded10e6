/*
 * Extends a plan with a display-only ViewGroupName, excluded from serialization, which picks the
 * dynamic or regular plans label from IsDynamic.
 */
using Elnerex.Wildcat.RestClient.Properties;
using System;
using System.Runtime.CompilerServices;
using System.Runtime.Serialization;

namespace Elnerex.Wildcat.RestClient.RemoteData.O365Int;

[DataContract]
public class PlannerPlanViewModel : PlannerPlan
{
    [IgnoreDataMember]
    public String ViewGroupName
    {
        get { return IsDynamic ? Resources.DynamicPlansCategoryLabel : Resources.PlansCategoryLabel; }
    }

    public override void NotifyPropertyChanged([CallerMemberName] string propertyName = null)
    {
        base.NotifyPropertyChanged(propertyName);
        switch (propertyName)
        {
            case nameof(IsDynamic):
                // Keeps grouping bindings current whenever IsDynamic changes.
                NotifyPropertyChanged(nameof(ViewGroupName));
                break;
        }
    }
}
