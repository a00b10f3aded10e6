/*
 * Specialises the item updater so that it is always built in Retreive mode. It adds no members,
 * and every other argument passes straight to the SPItemUpdater constructor.
 */
using MMSharePointConnector.Data;
using System.Collections.Generic;
using SP = O365Comm.Connectors;

namespace MMSharePointConnector.Commands
{
    class SPItemRetriever : SPItemUpdater
    {


        #region Constructors

        public SPItemRetriever(string mapIdentifier, string topicGuid, string key, 
                               string itemName, O365Comm.Connectors.List parentList,
                               CommandErrors errors) : base(mapIdentifier, topicGuid, key, itemName, parentList, 
                                                            ExecutionMode.Retreive, errors)
        {
        }

        #endregion
    }
}
