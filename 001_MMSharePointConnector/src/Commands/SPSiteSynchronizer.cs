using Elnerex;
using Elnerex.MindManager.Interop;
using MMSharePointConnector.Data;
using MMSharePointConnector.MMHelpers;
using O365Comm.Connectors;
using O365Comm.Utilities;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;

namespace MMSharePointConnector.Commands
{
  /// <summary>
  /// Synchronizer for a site within the sharepoint site collection.  It is responsible
  /// for adding list synchronizers to the command queue - one for each list that needs to 
  /// be synchronized.  It could also create subsite synchronizers.
  /// </summary>
  public class SPSiteSynchronizer : SPCommandQueue
  {
    #region private fields
    private Site _spSite;
    private MMRefreshContext _refreshContext;
    private bool _listsRetrieved;
    private int _listCount;
    private int _currentListIndex;
    private bool _includeSubsites;
    private bool _getSiteInformation = true;
    private bool _getSiteChildren = true;
    private bool _syncLists = true;
    private List<string> _listsSynchronized = new List<string>();
    private bool _recurseSubsites = true;
    #endregion

    #region constructors
    /// <summary>
    /// Constructor.
    /// </summary>
    public SPSiteSynchronizer()
    {
    }

    /// <summary>
    /// Constructor
    /// </summary>
    /// <param name="spSite"></param>
    /// <param name="mmRefreshContext"></param>
    /// <param name="reporterKeyPath"></param>
    public SPSiteSynchronizer(Site spSite, MMRefreshContext mmRefreshContext,
      string reporterKeyPath, ref CommandErrors errors) : base(reporterKeyPath, ref errors)
    {
      _logCmdNamd = "SITESYNC";
      reportDetailsMsg("Setting _refreshContext member.");
      _refreshContext = mmRefreshContext;
      reportDetailsMsg("Setting _spSite member member.");
      _spSite = spSite;
      if (_twssSubReporter != null)
      {
        _spSite.ActivityReporter = _twssSubReporter;
      }
      reportDetailsMsg("Instantiating spContext based on spSite");
      _spContext = new SharePointContext(_spSite);
      reportDetailsMsg("Setting command name.");
      _commandName = Utils.StringFormat(Properties.Resources.Operation_RefreshingSiteTopics,
        _spSite.DisplayName);
      reportDetailsMsg("Setting operation.");
      _operation = CommandErrors.SPOperation.SyncSite;
      // Child commands run one at a time, which keeps the loading-list counter in executeNext in
      // order.
      _serialExecution = true;
      _disposeOnSerialEndExecution = false;
      // Worked out once here from the sync definition; setting IncludeSubsites later overrides it.
      _includeSubsites = getIncludeSubSites(_refreshContext.SyncDef);
    }

    /// <summary>
    /// Gets whether to include subsites based on the sharepoint list views of the sync def
    /// and the sync def's include subsite properties.
    /// </summary>
    /// <param name="syncDef"></param>
    /// <returns></returns>
    private bool getIncludeSubSites(SyncDefinition syncDef)
    {
      bool includeSubsites = false;
      // Subsites are included only when the sync definition has no site list views; if any list
      // views are set, subsites are always left out.
      if (syncDef.SiteListViews.Count == 0)
        includeSubsites = syncDef.IncludeSubSites;
      return includeSubsites;
    }

    #endregion


    public List<string> ListsSynchronized
    {
      get { return _listsSynchronized; }
    }

    #region public properties
    /// <summary>
    /// Gets and sets whether the site is to retrieve it's site information.  Default is true.
    /// </summary>
    public bool GetSiteInformation
    {
      get { return _getSiteInformation; }
      set { _getSiteInformation = value; }
    }

    /// <summary>
    /// Gets and sets whether the site is to retrieve it's children.  For List Synchronization, that
    /// means to retrieve the members, groups, and lists.  Default is true.
    /// </summary>
    public bool GetSiteChildren
    {
      get { return _getSiteChildren; }
      set { _getSiteChildren = value; }
    }

    /// <summary>
    /// Gets or sets whether to sync the lists.  Default is true.
    /// </summary>
    public bool SyncLists
    {
      get { return _syncLists; }
      set { _syncLists = value; }
    }

    /// <summary>
    /// Gets and sets the site.
    /// </summary>
    public Site Site
    {
      get { return _spSite; }
      set { _spSite = value; }
    }

    /// <summary>
    /// Gets and sets whether to include subsites in the synchronization.
    /// </summary>
    public bool IncludeSubsites
    {
      get { return _includeSubsites; }
      set { _includeSubsites = value; }
    }

    /// <summary>
    /// Gets and sets whether to recurse subsites in the synchronization.  Default is true.
    /// </summary>
    public bool RecurseSubsites
    {
      get { return _recurseSubsites; }
      set { _recurseSubsites = value; }
    }

    #endregion

    #region protected methods
    /// <summary>
    /// Overrides the starting of execution.  It calls the base method, then checks that the site
    /// is not null and starts a connector command for the site.
    /// </summary>
    /// <returns></returns>
    protected override bool startExecution()
    {
      try
      {
        reportDetailsMsg("Setting the reporterKeyPath for the SPSiteSynchronizer.");
        // The same key path is rebuilt in GetSubSitesAsync, so the connector command and subsite
        // synchronizers report under this site.
        string sitePath = NestedActivityReporter.AppendKey(_parentReporterKeyPath, _reporterKey);
        reportDetailsMsg("reporterKeyPath set to " + sitePath);

        bool res = true;
        reportDetailsMsg("Calling base.startExecution");
        if (!base.startExecution())
          return false;

        if (_spSite != null)
        {
          reportMessage("Instantiating SPConnector.");

          SPConnectorCommand spConnectorCmd = new SPConnectorCommand(_spSite, sitePath, ref _errors);
          // Registered as a sub-command before Execute so it is already tracked when
          // ExecutionFinished is raised.
          _subCommands.TryAdd(spConnectorCmd, 0);
          spConnectorCmd.ExecutionFinished += OnSpConnectorExecutionFinished;
          res = spConnectorCmd.Execute(_useWaitCursor);
        }
        else
          handleError(CommandErrors.SPOperation.TestConnection, CommandErrors.ErrorCode.Unknown,
            string.Empty, null, null, true/*continue*/, false);

        return res;
      }
      catch (Exception ex)
      {
        handleError(CommandErrors.SPOperation.TestConnection, CommandErrors.ErrorCode.Unknown,
          ex.Message, null, null, true/*continue*/, false);
      }
      return false;
    }

    /// <summary>
    /// The main execution method.  It gets the site's lists, members, groups, and sub-sites, resplectively.
    /// Then adds list synchronizers to the command queue.
    /// </summary>
    /// <returns></returns>
    protected override async Task<bool> CommandExecutionAsync()
    {
      bool res = true;

      CommandErrors.SPOperation operation = CommandErrors.SPOperation.GetSiteInfo;
      string message = string.Empty;
      try
      {
        if (_getSiteInformation)
          res = await _spSite.GetInformationAsync(CancellationToken);

        if (res && _getSiteChildren)
        {
          operation = CommandErrors.SPOperation.GetMembers;
          res = await _spSite.GetMembersFromSiteCollectionAsync(CancellationToken);
          if (!res)
            return res;

          operation = CommandErrors.SPOperation.GetGroups;
          res = await _spSite.GetGroupsAsync(CancellationToken);
          if (!res)
            return res;

          operation = CommandErrors.SPOperation.GetLists;
          var getListsTask = GetListsAsync();

          // Members and groups are already loaded at this point, so resources are registered while
          // the list request is still running; the list task is awaited only after that.
          RegisterResources();
          res = await getListsTask.ConfigureAwait(false);
          if (!res)
            return res;

          if (_includeSubsites)
          {
            operation = CommandErrors.SPOperation.GetSubSites;
            res = await GetSubSitesAsync();
          }
          else
            executeQueueCommands();
        }
      }
      catch (OperationCanceledException)
      {
        // Cancellation is rethrown as it is, but res is set to true first so the finally block
        // does not report a generic error for a cancelled refresh.
        res = true;
        throw;
      }
      catch (Exception ex)
      {
        // The message is kept so the finally block can include it in the error report; the
        // exception still goes on to the caller.
        message = ex.Message;
        throw;
      }
      finally
      {
        // Only a false result is reported here, tagged with the step that failed (site info,
        // members, groups, lists or subsites); a false result returns early without queuing
        // anything.
        if (!res)
          handleError(operation, CommandErrors.ErrorCode.Unknown,
            message, _spContext, null, true/*continue*/, false);
      }

      return res;
    }

    /// <summary>
    /// Overrides the child commnand completed method to check for list synchronization successful operations.
    /// </summary>
    /// <param name="key"></param>
    protected override void childCommandCompleted(string key)
    {
      reportMessage("Child command completed.  Key = " + key);
      // The key can belong to any child command; only a successful list synchronizer records its
      // key, and the base method is always called afterwards.
      SPCommand child = _commands[key] as SPCommand;
      if (child != null && child is SPListSynchronizer)
      {
        reportDetailsMsg("Completed Child command is list synchronizer.");
        SPListSynchronizer listSync = child as SPListSynchronizer;
        if (listSync.Success)
        {
          reportMessage("List Synchronizer successful.  Adding List Synchronzier key to synchronized lists.");
          _listsSynchronized.Add(listSync.Key);
        }
      }
      reportDetailsMsg("Calling base.childCommandCompleted");
      base.childCommandCompleted(key);
    }

    /// <summary>
    /// Overrides the base method to update the MindManager variation text.
    /// </summary>
    protected override void executeNext()
    {
      try
      {
        string key = getNextCommandKey();
        if (!Utils.IsBlank(key) && _commands.ContainsKey(key))
        {
          SPCommand childCommand = _commands[key] as SPCommand;
          if (childCommand is SPListSynchronizer)
          {
            // Counts list synchronizers as they start, so the topic shows progress such as 3 of 7;
            // _listCount was set in GetListsAsync.
            _currentListIndex++;
            if (_refreshContext?.TargetTopic != null)
            {
              string variationText = Utils.StringFormat(Properties.Resources.ActivityText_LoadingSiteLists,
                            _currentListIndex.ToString(), _listCount.ToString());
              TopicVariation.SetVariation(_refreshContext.TargetTopic,
                MMUtils.SPMapPartVariation.Busy, variationText, !HasTransactions, false);
            }
          }
        }
      }
      catch (Exception ex)
      {
        Logging.LogException(ex);
      }
      finally
      {
        // Whenever this synchronizer is not disposed at the end of serial execution, the operation
        // index is stepped back by one before the base call runs, whether or not the next command
        // is a list synchronizer.
        if (!_disposeOnSerialEndExecution)
          _currentOperationIndex -= 1;
      }

      base.executeNext();
    }


    #endregion

    #region private async methods

    /// <summary>
    /// Gets the subsites of the site and recurses the subsite syncs if configured to do so.
    /// </summary>
    /// <returns></returns>
    private async Task<bool> GetSubSitesAsync()
    {
      bool res = await _spSite.GetSubSitesAsync(CancellationToken).ConfigureAwait(false);

      if (!res)
        return res;

      string sitePath = NestedActivityReporter.AppendKey(_parentReporterKeyPath, _reporterKey);

      reportMessage("Subsitesync ReporterKeyPath is " + sitePath);

      if (_spSite.SubSites?.Count > 0)
      {
        reportMessage(
          string.Format("{0} subsites found for site {1}", _spSite.SubSites.Count, _spSite.DisplayName));
        if (_recurseSubsites)
        {
          foreach (Site subSite in _spSite.SubSites)
          {
            reportMessage("Creating new Site Synchronizer for subSite " + subSite.DisplayName);
            // Each subsite synchronizer gets the same refresh context and error collection and
            // reports under this site's key path.
            SPSiteSynchronizer subSiteSync = new SPSiteSynchronizer(subSite, _refreshContext, sitePath, ref _errors);

            reportDetailsMsg("Setting siteSync.Key to subsite uri");
            // The subsite address is used as the command key.
            subSiteSync.Key = SPUtils.GetSiteUriString(subSite);
            reportMessage("Adding subSiteSynchronzier to commandQueue");
            addToCommandQueue(subSiteSync);
          }
        }
      }
      else
        reportMessage("NO Subsites found for site " + _spSite.DisplayName);

      // Queued commands run here only once the lists have been retrieved, or when lists are not
      // being synchronized, so subsite synchronizers never start ahead of the list synchronizers.
      if (_listsRetrieved || !_syncLists)
      {
        reportMessage("Calling executeSubCommands");
        executeQueueCommands();
      }

      // With no subsite synchronizers and no list synchronizers there is nothing left to wait for,
      // so the command ends itself as successful.
      if (!_recurseSubsites && !_syncLists)
        endExecution(CommandResult.Successful);

      return res;
    }

    /// <summary>
    /// Gets the Lists of the site.  works with the base execution to update the progress of the 
    /// site and list synchronization on a per item basis.
    /// </summary>
    /// <returns></returns>
    private async Task<bool> GetListsAsync()
    {
      bool res = await _spSite.GetListsAsync(CancellationToken);
      if (!res)
        return res;

      // Get the templated parts item count
      string siteURL = SPUtils.GetSiteUriString(_spSite);
      var listViews = _refreshContext?.SyncDef.SiteListViews;
      foreach (List spList in _spSite.Lists)
      {
        // Every list is counted, even when _syncLists is false, so the progress total is known
        // before any list synchronizer starts.
        updateListCount(spList, siteURL, listViews, ref _listCount);
      }
      if (_syncLists)
      {
        // Get the complete lists info and create List Synchronizer commands for those included.
        foreach (List spList in _spSite.Lists)
        {
          includeListIfMatch(spList, siteURL, listViews);
        }
      }
      _listsRetrieved = true;
      return res;
    }

    /// <summary>
    /// Registers the list members and groups as resources.  Can only be done after the
    /// lists, members, and groups have been retrieved.
    /// </summary>
    private void RegisterResources()
    {
      try
      {
        // Lower-cased with a trailing slash, so the key used to look up the resource list is the
        // same with or without the slash on the site address.
        var spUri = _spSite.Uri.ToString().ToLowerInvariant();
        if (!spUri.EndsWith("/"))
          spUri += "/";

        using (ComObjectWrapper<CustomResourcesManager> resListMgr =
          ComUtilities.CreateComObjectWrapper(MMAppContext.Instance.MMApp.CustomResourcesManager))
        {
          using (ComObjectWrapper<CustomResources> resList = resListMgr.Item.IsResourceListRegistered(spUri) ?
            ComUtilities.CreateComObjectWrapper(resListMgr.Item.GetResourceList(spUri)) : null)
          {
            if (resList != null)
            {
              var resourceList = resList.Item;
              resourceList.LoadStatus = Properties.Resources.Resources_LoadedFromSharePoint;

              // Get the existing ids to support the removal of old resources that are no longer in the sync
              // list or group.
              var existingResourceIds = new HashSet<string>();
              foreach (CustomResource customResource in resourceList)
              {
                existingResourceIds.Add(customResource.ResourceId);

                // Decrement the COM objects reference count to address the
                // memory leak.
                ComUtilities.Release(customResource);
              }

              // Update the members and groups in the resource pool
              foreach (var member in _spSite.Members)
              {
                // Members without an email are skipped; if they were registered before, their ids
                // stay in the set and are removed.
                if (!string.IsNullOrEmpty(member.Email))
                {
                  var displayName = member.DisplayName;
                  // A display name that contains a comma gets a semicolon appended.
                  if (displayName.IndexOf(',') >= 0)
                    displayName += ";";

                  CustomResource resource = null;
                  if (resourceList.HasResource(member.ID))
                  {
                    resource = resourceList.GetResource(member.ID);
                    existingResourceIds.Remove(member.ID);
                  }
                  else
                  {
                    resource = resourceList.AddResource(member.ID, displayName);
                  }
                  resource.DisplayName = displayName;
                  resource.Email = member.Email;
                }
              }
              foreach (var group in _spSite.Groups)
              {
                var displayName = group.DisplayName;
                if (displayName.IndexOf(',') >= 0)
                  displayName += ";";

                CustomResource resource = null;
                // Group ids are prefixed with "G" so they cannot collide with member ids in the
                // same resource list; the same prefix must be used for lookup, removal and add.
                if (resourceList.HasResource("G" + group.ID))
                {
                  resource = resourceList.GetResource("G" + group.ID);
                  existingResourceIds.Remove("G" + group.ID);
                }
                else
                {
                  resource = resourceList.AddResource("G" + group.ID, displayName);
                }
                resource.DisplayName = displayName;
              }

              // Remove the resources that were not set to the updated context
              foreach (string rid in existingResourceIds)
              {
                resourceList.RemoveResource(rid);
              }

              // Ready is set only after every add, update and removal has finished; after an
              // exception the status stays at loaded from SharePoint.
              resourceList.LoadStatus = Properties.Resources.Resources_Ready;
            }
          }
        }
      }
      catch (Exception ex)
      {
        handleError(CommandErrors.ErrorCode.Unknown, ex.Message, null, true, false);
      }
    }

    #endregion

    #region non-async member methods
    /// <summary>
    /// Updates the list count of totla lists to synchronize
    /// </summary>
    /// <param name="spList"></param>
    /// <param name="siteURL"></param>
    /// <param name="listViews"></param>
    /// <param name="count"></param>
    private void updateListCount(List spList, string siteURL, List<SPSiteListView> listViews, ref int count)
    {
      try
      {
        // If list views name this site, each selected view counts as one synchronization, so a
        // list with 2 selected views adds 2; otherwise a list of an included type adds 1.
        if (listViews != null && listViews.Count > 0 && SPSiteListView.IncludesSite(listViews, siteURL))
        {
          if (SPSiteListView.IncludesSPList(listViews, spList.ID))
            count += SPSiteListView.GetSPListViewsInfo(listViews, spList.ID).Count();
        }
        else if (_refreshContext != null && _refreshContext.SyncDef.IncludesObjectType(SPUtils.GetListType(spList)))
        {
          count += 1;
        }
      }
      catch (Exception ex)
      {
        // A list that cannot be counted is logged and skipped, so the other lists are still
        // counted.
        Logging.LogException(ex);
      }
    }


    /// <summary>
    /// Makes sure the list type is to be synchronized.
    /// </summary>
    /// <param name="spList"></param>
    /// <param name="siteURL"></param>
    /// <param name="listViews"></param>
    private void includeListIfMatch(List spList, string siteURL, List<SPSiteListView> listViews)
    {
      string currentParentReporterKeyPath = _parentReporterKeyPath;
      try
      {
        List.ListTypes type = SPUtils.GetListType(spList);
        reportMessage("SP list ID is " + spList.ID + ".");
        reportMessage("SP list name is " + spList.DisplayName + ".");
        reportMessage("SP list type  " + type.ToString() + ".");
        // List views that name this site take priority over the object type filter; a list that is
        // not in those views is not queued, whatever its type.
        if (listViews != null && listViews.Count > 0 && SPSiteListView.IncludesSite(listViews, siteURL))
        {
          // List views include this site.  Only synchronize if included in list views.
          if (SPSiteListView.IncludesSPList(listViews, spList.ID))
          {
            reportMessage(
             "SP list is included in sync.  Getting SPListViewNames");
            // One list synchronizer is queued for each selected view of the list, each with its
            // own view id.
            foreach ((string ViewName, string ViewGUID) in SPSiteListView.GetSPListViewsInfo(listViews, spList.ID))
            {
              reportMessage("Adding list/view combination to commandqueue.  View is " + ViewName);
              addListToCommandQueue(spList, ViewGUID);
            }
            return;
          }
        }
        else
        {
          // No cascading filters in effect.  Add to command queue.
          if (_refreshContext.SyncDef.IncludesObjectType(type))
          {
            reportMessage("No pertinent SiteListViews.  The list is of an included list type.  Adding list to command queue.");
            // An empty view id queues the list without a specific view.
            addListToCommandQueue(spList, "");
            return;
          }
          reportMessage("Not adding list to command queue.");
        }
      }
      finally
      {
        // Restores the reporter key path afterwards, since queuing a list synchronizer may change
        // it.
        _parentReporterKeyPath = currentParentReporterKeyPath;
      }
    }

    /// <summary>
    /// Queues a synchronizer for the list (and view: an empty id means the list without a view).
    /// Its key is the list id, so that a successful list is recorded by id; a second view of the
    /// same list gets the view id added.
    /// </summary>
    private void addListToCommandQueue(List spList, string viewGuid)
    {
      string sitePath = NestedActivityReporter.AppendKey(_parentReporterKeyPath, _reporterKey);
      var listSync = new SPListSynchronizer(spList, _refreshContext, sitePath, ref _errors) { ViewId = viewGuid };
      listSync.Key = ContainsKey(spList.ID) ? spList.ID + "|" + viewGuid : spList.ID;
      addToCommandQueue(listSync);
    }

    /// <summary>
    /// After the connection test: reads the site (CommandExecutionAsync) when it connected; a failed
    /// test has already recorded its error, so the synchronizer just ends.
    /// </summary>
    private void OnSpConnectorExecutionFinished(object sender)
    {
      try
      {
        SPConnectorCommand spConnector = (SPConnectorCommand)sender;
        spConnector.ExecutionFinished -= OnSpConnectorExecutionFinished;
        if (spConnector.Cancelled)
          endExecution(CommandResult.Cancelled);
        else if (!spConnector.Success)
          endExecution(CommandResult.Failed);
        else
          StartAsyncExecution();
      }
      catch (Exception ex)
      {
        Logging.LogException(ex);
        endExecution(CommandResult.Failed);
      }
    }

    #endregion
  }
}
