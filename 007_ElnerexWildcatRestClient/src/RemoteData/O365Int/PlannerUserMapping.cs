using System.Collections.Generic;
using System.Linq;
using Newtonsoft.Json.Linq;

namespace Elnerex.Wildcat.RestClient.RemoteData.O365Int
{
    /// <summary>
    /// Used to translate supplied user information into planner compatible json.
    /// </summary>
    class PlannerUserMapping
    {
        /// <summary>
        /// Used to translate the supplied users into json objects.
        /// </summary>
        /// <param name="users"></param>
        /// <returns>Returns [{ "id": "fake-id-1", "name": "fake-name-2" }, { "id": "fake-id-1", "name": "fake-name-2" }]</returns>
        internal JArray TranslateUsers(IEnumerable<PlannerUser> users)
        {
            // ToArray runs the mapping at once, so a null users list throws here and a null entry
            // throws inside TranslateUser.
            return new JArray(users.Select(u =>
            {
                return TranslateUser(u);
            }).ToArray());
        }

        /// <summary>
        /// Used to translate supplied user information into planner compatible json.
        /// </summary>
        /// <param name="user"></param>
        /// <returns>Returns { "id": "fake-id-1", "name": "fake-name-2" }</returns>
        internal JObject TranslateUser(PlannerUser user)
        {
            // An "email" field is also written, beside "id" and "name"; null values become JSON
            // nulls.
            return new JObject
            {
                { "id", user.Id },
                { "name", user.DisplayName },
                { "email", user.Mail },
            };
        }
    }
}
