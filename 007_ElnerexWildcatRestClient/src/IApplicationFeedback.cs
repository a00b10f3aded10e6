/*
 * Feedback sink: an enabled flag, plus custom events that carry an action name and string
 * parameters.
 */
using System.Collections.Generic;

namespace Elnerex.Wildcat.RestClient
{
    public interface IApplicationFeedback
    {
        bool IsEnabled { get; }

        void SendCustomEvent(string action, Dictionary<string, string> parameters);
    }
}
