/*
 * Holds one SharePoint site connection: a display name, a site URL normalized to its container
 * URI, a GUID key, and the dates and flags of connection attempts. Authentication runs along one
 * of two paths. Authenticate hands work to an SPSiteSynchronizer, whose completion callback
 * records the outcome, loads resources and raises AuthenticationFinished. AuthenticateAsync tests
 * the connection directly and writes the same fields plus the dates kept by AppSiteConnections.
 * _isAuthenticating stops overlapping runs on both paths. FillResourcesAsync keeps a custom
 * resource list, keyed by the lower-cased site URL, in step with the site's members and groups.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Forms;
using MMSharePointConnector.Commands;
using MMSharePointConnector.Properties;
using Elnerex;
using Elnerex.MindManager.Interop;
using Task = System.Threading.Tasks.Task;
using O365Comm.Connectors;
using SPUtils = MMSharePointConnector.SPUtils;

namespace MMSharePointConnector.SiteConnections
{
	[Serializable]
	public class SPSiteConnection : IEquatable<SPSiteConnection>
	{

		/// <summary>
		/// FillResourcesAsync reloads members and groups once the site's LastGotMembers is older
		/// than this.
		/// </summary>
		private readonly static TimeSpan c_resourcesFreshnessTimeout = TimeSpan.FromMinutes(10);

		public SPSiteConnection()
		{
			_key = Utils.GenerateGuid();
		}

		/// <summary>
		/// The site's URI string is replaced by its container URI when BuildContainerUri returns
		/// one, so stored URLs share the normalized form.
		/// </summary>
		public SPSiteConnection(Site aSite)
		{
			_displayName = aSite.DisplayName;
			_siteURL = SPUtils.GetSiteUriString(aSite);

			// Get the container URI for the site URL
			var targetUri = O365Comm.Utilities.General.BuildContainerUri(_siteURL);
			if (targetUri != null)
			{
				_siteURL = targetUri.ToString();
			}

			_key = Utils.GenerateGuid();
		}

		public SPSiteConnection(string displayName, string siteURL)
		{
			_displayName = displayName;
			// The input is lower-cased before conversion. If conversion gives null, the raw
			// siteURL is kept, and a null siteURL becomes an empty string.
			_siteURL = O365Comm.Utilities.General.BuildContainerUri(siteURL?.ToLowerInvariant())?.ToString() ?? siteURL ?? string.Empty;
			_key = Utils.GenerateGuid();
		}

		/// <summary>
		/// Resets both dates through Utils.SetDateToNull and clears the error text. It is reached
		/// through ClearUserData.
		/// </summary>
		private void initialize()
		{
			Utils.SetDateToNull(ref _lastSuccessfulConnection);
			Utils.SetDateToNull(ref _lastConnectionAttempt);
			_connectionErrorDetails = string.Empty;
		}

		private string _key = string.Empty;

		public string Key
		{
			get { return _key; }
			set { _key = value; }
		}


		private string _displayName = string.Empty;

		public string DisplayName
		{
			get { return _displayName; }
			set { _displayName = value; }
		}

		private string _siteURL = string.Empty;

		public string SiteUrl
		{
			get { return _siteURL; }
			// The value is lower-cased and converted to its container URI, matching the form the
			// constructors produce.
			set { _siteURL = O365Comm.Utilities.General.BuildContainerUri(value.ToLowerInvariant()).ToString(); }
		}

		


		private DateTime _lastSuccessfulConnection = new DateTime();

		public DateTime LastSuccessfulConnection
		{
			get { return _lastSuccessfulConnection; }
			set { _lastSuccessfulConnection = value; }
		}



		private DateTime _lastConnectionAttempt = new DateTime();

		public DateTime LastConnectionAttempt
		{
			get { return _lastConnectionAttempt; }
			set { _lastConnectionAttempt = value; }
		}

		/// <summary>
		/// Success is read from the equality of the two dates. Both authentication paths write the
		/// same `now` to each on success, so a failed later attempt leaves them different.
		/// </summary>
		public bool WasLastConnectionSuccessful
		{
			get { return _lastConnectionAttempt.Equals(_lastSuccessfulConnection); }
		}

		private string _connectionErrorDetails = string.Empty;


		private bool _updateNameOnNextConnection;

		public bool UpdateNameOnNextConnection
		{
			get
			{
				return _updateNameOnNextConnection;
			}
			set
			{
				_updateNameOnNextConnection = value;
			}
		}

		public string ConnectionErrorDetails
		{
			get { return _connectionErrorDetails; }
			set { _connectionErrorDetails = value; }
		}


		private SPUtils.SPloginType _loginType = new SPUtils.SPloginType();

		public SPUtils.SPloginType LoginType
		{
			get { return _loginType; }
			set { _loginType = value; }
		}

		#region Authentication

		private bool _isAuthenticating = false;

		public bool IsAuthenticating
		{
			get { return _isAuthenticating; }
		}

		private bool _isAuthenticated = false;

		public bool IsAuthenticated
		{
			get { return _isAuthenticated; }
		}

		private DateTime _lastAuthenticatedOn = DateTime.MinValue;

		public DateTime LastAuthenticatedOn
		{
			get { return _lastAuthenticatedOn; }
		}

		/// <summary>
		/// Keeps assignName for _siteSync_AuthenticationFinished, which applies it when the
		/// synchronizer reports back.
		/// </summary>
		private bool _updateNameOnAuthentication = false;

		// This option exposes information that is often used by Sites dialog
		private bool _tryWindowsCredentialsFirst = true;
		public bool TryWindowsCredentialsFirst
		{
			get { return _tryWindowsCredentialsFirst; }
			set { _tryWindowsCredentialsFirst = value; }
		}

		private CommandErrors _authenticationErrors = null;

		private SPSiteSynchronizer _siteSync = null;

		/// <summary>
		/// Kept only between Authenticate and its callback so a unique name can be generated; the
		/// callback's finally clears it.
		/// </summary>
		private SPSiteConnections _authenticationSiteConnections;

		public delegate void AuthenticationFinishedEventHandler(object Sender);
		public event AuthenticationFinishedEventHandler AuthenticationFinished;

		/// <summary>
		/// Returns false at once if an authentication is already running. Otherwise it stores the
		/// state the callback needs and builds a synchronizer that fetches the site without its
		/// children. It returns Execute's result; the dates and flags are written by
		/// _siteSync_AuthenticationFinished, not here.
		/// </summary>
		public bool Authenticate(SPSiteConnections siteConnections, bool assignName)
		{
			if (_isAuthenticating)
				return false;

			var result = false;

			try
			{
				_isAuthenticating = true;
				_authenticationSiteConnections = siteConnections;
				_authenticationErrors = new CommandErrors();
				_updateNameOnAuthentication = assignName;

				var spSite = SPUtils.GetTWSSSite(ErrorsAndReporting.TWSSLogReporter.SubReporter, _siteURL, TryWindowsCredentialsFirst);

				_siteSync = new SPSiteSynchronizer();
				_siteSync.Errors = _authenticationErrors;
				_siteSync.Site = spSite;
				_siteSync.GetSiteChildren = false;
				// The handler unsubscribes itself and disposes the synchronizer, so each call
				// wires up a fresh one.
				_siteSync.ExecutionFinished += _siteSync_AuthenticationFinished;
				result = _siteSync.Execute();
			}
			catch (Exception ex)
			{
				// On failure _isAuthenticating is cleared, so later Authenticate or
				// AuthenticateAsync calls can start again.
				_isAuthenticating = false;
				UIMessaging.ShowEx(ex, Resources.ErrMsg_AuthenticatingSite);
				_siteSync?.Dispose();
				_updateNameOnAuthentication = false;
				result = false;
			}

			return result;
		}

		

		/// <summary>
		/// Perform the authentication of this site.
		/// </summary>
		public async Task<bool> AuthenticateAsync(bool assignName, 
			IEnumerable<string> existingNames, 
			CancellationToken cancellationToken, 
			IWin32Window parentWindow)
		{
			bool res = false;

			if (_isAuthenticating)
			{
				return res;
			}

			// Checked before the guard is taken, so an already-cancelled call changes no state.
			cancellationToken.ThrowIfCancellationRequested();

			try
			{
				// The first lambda sets the flag and the second clears it. The using scope pairs
				// them, so the early return for a missing site, exceptions and cancellation all
				// run the clearing lambda.
				using (new RAIIGuard(() => _isAuthenticating = true,
									 () => _isAuthenticating = false))
				{
					Site site = SPUtils.GetTWSSSite(ErrorsAndReporting.TWSSLogReporter.SubReporter, this);

					if (site == null)
					{
						Logging.LogError($"{nameof(AuthenticateAsync)} can't find site!");
						return res; 
					}

					// The attempt date is recorded below whether the test passed or failed.
					res = await site.TestConnectionAsync(cancellationToken, parentWindow);

					DateTime now = DateTime.Now;
					string siteUri = SPUtils.GetSiteUriString(site);
					AppSiteConnections.UpdateLastAttemptDate(siteUri, now);

					LastConnectionAttempt = now;
					_isAuthenticated = res;

					if (res)
					{
						_lastAuthenticatedOn = now;
						_lastSuccessfulConnection = now;

						// Started here and awaited last, so fetching the site information overlaps
						// with the date and name updates.
						Task<bool> getInfoTask = site.GetInformationAsync(cancellationToken);

						AppSiteConnections.UpdateLastSuccessDate(siteUri, now);

						if (UpdateNameOnNextConnection)
						{
							AppSiteConnections.UpdateSiteNames(this, site.DisplayName, false);
						}

						// Adopts the site's own URI when it differs by more than letter case.
						if (!_siteURL.Equals(site.Uri.ToString(), StringComparison.OrdinalIgnoreCase))
							_siteURL = site.Uri.ToString();

						if (assignName)
						{
							// Gets a counter-suffixed variant of the site name that does not clash
							// with existingNames.
							_displayName = Utils.GenerateUniqueNameWithCounter(site.DisplayName, existingNames);
						}

						await getInfoTask;
					}
				}
			}
			catch (OperationCanceledException)
			{
				// Cancellation is passed on to the caller. Any other exception marks the attempt
				// failed without touching the success date, so WasLastConnectionSuccessful becomes
				// false.
				throw;
			}
			#pragma warning disable RS0002
			catch (Exception ex )
			{
				LastConnectionAttempt = DateTime.Now;
				_isAuthenticated = false;
				res = false;
				Logging.LogException(ex);
			}
			#pragma warning restore RS0002

			return res;
		}

		/// <summary>
		/// Get a wrapped site connection from this connection
		/// </summary>
		/// <returns></returns>
		public Site GetSite()
		{
			return SPUtils.GetTWSSSite(ErrorsAndReporting.TWSSLogReporter.SubReporter, this);
		}

		/// <summary>
		/// Returns null when BuildContainerUri throws; the error is logged, not passed on.
		/// </summary>
		public Uri GetSiteUri()
		{
			var sv_siteUri = default(Uri);
			try
			{
				sv_siteUri = O365Comm.Utilities.General.BuildContainerUri(SiteUrl);
			}
			catch(Exception err) //Possible Exceptions when URL not valid next line
			{
				Logging.LogException(err, "Error getting site URI");
			}
			return sv_siteUri;
		}

		/// <summary>
		/// Clears the busy flag first. On success it stamps all dates, adopts the site URI and may
		/// rename the connection. On failure it resets _lastAuthenticatedOn to MinValue and shows
		/// the first collected error, unless the site disables error display; a null site counts as
		/// allowed. The finally disposes the synchronizer before resources are filled and the event
		/// fires.
		/// </summary>
		private void _siteSync_AuthenticationFinished(object sender)
		{

			_isAuthenticating = false;
			SPSiteSynchronizer sync = sender as SPSiteSynchronizer;
			sync.ExecutionFinished -= _siteSync_AuthenticationFinished;
			try
			{
				DateTime now = DateTime.Now;
				LastConnectionAttempt = now;

				if (sync.Success)
				{
					LastSuccessfulConnection = now;
					_lastAuthenticatedOn = now;
					_isAuthenticated = true;

					if (!_siteURL.Equals(sync.Site.Uri.ToString(), StringComparison.OrdinalIgnoreCase))
						_siteURL = sync.Site.Uri.ToString();

					if (_updateNameOnAuthentication)
					{
						_displayName = SPSiteConnections.GetUniqueSiteName(
							_authenticationSiteConnections, sync.Site.DisplayName);
					}

				}
				else
				{
					_lastAuthenticatedOn = DateTime.MinValue;
					_isAuthenticated = false;
					if ((sync.Site?.DisplayErrorMessages ?? true)
						&& (_authenticationErrors != null)
						&& (_authenticationErrors.Items.Count > 0))
					{
						UIMessaging.ShowErrorMsg(ErrorHandling.GetErrorSummary(_authenticationErrors.Items[0]));
					}
				}
			}
			finally
			{
				sync.Dispose();
				sync = null;
				_authenticationSiteConnections = null;
			}
			fireAuthenticationFinished();
		}


		/// <summary>
		/// FillResources blocks until loading ends, so subscribers see the resource list already
		/// updated.
		/// </summary>
		private void fireAuthenticationFinished()
		{
			FillResources();

			if (AuthenticationFinished != null)
				AuthenticationFinished(this);
		}

		#endregion


		#region Comparison

		/// <summary>
		/// Determines whether the specified <see cref="System.Object"/> is equal to this instance.
		/// </summary>
		/// <param name="other">The <see cref="System.Object"/> to compare with this instance.</param>
		/// <returns>
		/// Standard.
		/// </returns>
		/// <remarks>The method assumes the site has a name and a URL, and that the uniqueness of that combination
		/// reflects the uniqueness of the site.</remarks>
		public bool Equals(SPSiteConnection other)
		{
			// Reference equality short-circuits. Otherwise the display names must match ignoring
			// case, and a null own name or a null other gives false. The URLs must also match
			// through the URL comparer.
			bool result = ReferenceEquals(this, other);

			if (!result)
			{
				result = (_displayName?.Equals(other?.DisplayName, StringComparison.InvariantCultureIgnoreCase) ?? false)
						 && SPSiteConnectionByUrlEqualityComparer.Instance.Equals(this, other);
			}

			return result;
		}

		/// <summary>
		/// Determines whether the specified <see cref="System.Object"/> is equal to this instance.
		/// </summary>
		/// <param name="other">The <see cref="System.Object"/> to compare with this instance.</param>
		/// <returns>
		/// Standard.
		/// </returns>
		/// <remarks>The method assumes the site has a name and a URL, and that the uniqueness of that combination
		/// reflects the uniqueness of the site.</remarks>
		public override bool Equals(object other)
		{
			var otherAsSite = other as SPSiteConnection;
			return Equals(otherAsSite);
		}

		public override int GetHashCode()
		{
			// The name is lower-cased so that names differing only in case, which Equals treats as
			// equal, hash alike. The URL part reuses the comparer's hash.
			return HashUtilities.CombineOrderedHashes(
				_displayName?.ToLowerInvariant().GetHashCode() ?? 0,
				SPSiteConnectionByUrlEqualityComparer.Instance.GetHashCode(this) );
		}

		public override string ToString()
		{
			return _displayName;
		}

		#endregion
		#region ClearUserData

		public void RegenerateKey()
		{
			_key = Utils.GenerateGuid();
		}


		public void ClearUserData()
		{
			initialize();
		}


		#endregion

		/// <summary>
		/// Runs the async version on the thread pool and blocks on Wait. Any exception, including
		/// the AggregateException from Wait, is logged and swallowed.
		/// </summary>
		public void FillResources()
		{
			try
			{
				Task.Run(async () =>
				{
					await this.FillResourcesAsync(CancellationToken.None);
				}).Wait();
			}
			#pragma warning disable RS0002
			catch (Exception ex)
			{
				Logging.LogException(ex);
			}
			#pragma warning restore RS0002
		}


		public async Task FillResourcesAsync(CancellationToken cancellationToken)
		{
			using (var customResourcesManager = MMAppContext.Instance.MMApp.CustomResourcesManager.CreateComObjectWrapper())
			{
				CustomResources resources = null;
				// The lower-cased URL is the key for the resource list; buildResources receives
				// the same key.
				string spSiteUrl = _siteURL.ToLowerInvariant();
				bool resourceListRegistered = customResourcesManager.Item.IsResourceListRegistered(spSiteUrl);
				if (resourceListRegistered)
				{
					// get custom resources from custom resources manager
					resources = customResourcesManager.Item.GetResourceList(spSiteUrl);
				}
				// if site is authenticated, refresh users/groups from SharePoint
				if (IsAuthenticated)
				{
					// note: this returns for the caller (i.e. customResourcesManager) to do a final resources.Release()
					if (!resourceListRegistered)
					{
						customResourcesManager.Item.RegisterResourceList(spSiteUrl, DisplayName);
						resources = customResourcesManager.Item.GetResourceList(spSiteUrl);
					}

					// Resync SharePoint data when the data is old or the connection was never initialized.
					Site theSite = SPUtils.GetTWSSSite(ErrorsAndReporting.TWSSLogReporter.SubReporter, _siteURL, TryWindowsCredentialsFirst);
					// Reloads when the list was just registered or the data is stale. For example,
					// members fetched 12 minutes ago exceed the 10-minute limit and are reloaded,
					// while 5 minutes keeps them.
					if (!resourceListRegistered || DateTime.Now - theSite.LastGotMembers > c_resourcesFreshnessTimeout)
					{
						if (resources != null)
						{
							resources.LoadStatus = Resources.Resources_LoadingFromSharePoint;
						}

						// Members and groups are fetched together; both must finish before
						// buildResources reads spSite.Members and spSite.Groups.
						await Task.WhenAll(new List<Task>
						{
							theSite.GetMembersFromSiteCollectionAsync(cancellationToken),
							theSite.GetGroupsAsync(cancellationToken)
						});

						cancellationToken.ThrowIfCancellationRequested();
						
						buildResources( spSiteUrl, theSite);
					}
				}
				else
				{
					if (resources != null)
					{
						// Loading from SharePoint really isn't an option while we are unauthenticated.  The new status will read:
						// "Loading resources from SharePoint (awaiting authentication)"

						resources.LoadStatus = Resources.Resources_LoadingFromSharePointDueToAuthentication;
					}
				}
				// The list fetched above is released here after its status update.
				Elnerex.ComUtilities.Release(resources);
			}
		}


		/// <summary>
		/// Acts only if the list is registered. It gathers every existing resource ID as unvisited,
		/// then updates or adds one resource per member with an email (keyed by member.ID) and one
		/// per group (keyed by "G" plus the ID, e.g. group 5 becomes "G5"). Each ID it meets is
		/// struck from unvisited. The IDs left over are removed, so the list ends up mirroring the
		/// site.
		/// </summary>
		private static void buildResources(string spSiteURL, Site spSite)
		{
			var cusReManager = MMAppContext.Instance.MMApp.CustomResourcesManager;
			CustomResources res = null;

			if (cusReManager.IsResourceListRegistered(spSiteURL))
			{
				res = cusReManager.GetResourceList(spSiteURL);
				res.LoadStatus = Resources.Resources_LoadedFromSharePoint;
				HashSet<string> unvisited = new HashSet<string>();
				foreach (CustomResource unvisitedResource in res)
				{
					unvisited.Add(unvisitedResource.ResourceId);
				}

				// Synchronize the users
				foreach (Member member in spSite.Members)
				{
					// A skipped member stays unvisited, so any resource already stored for them is
					// removed below.
					if (member.Email == null || member.Email.Length == 0)
						continue;

					string userName = member.DisplayName;
					// Mark usernames with commas as different
					if (userName.IndexOf(',') >= 0)
						userName += ";"; // this should make it distinct from other spacename members - Expectation is user names won't include ";"
					CustomResource spRes = null;
					if (res.HasResource(member.ID))
					{
						spRes = res.GetResource(member.ID);
						unvisited.Remove(member.ID);
					}
					else
					{
						spRes = res.AddResource(member.ID, userName);
					}
					spRes.DisplayName = userName;
					spRes.Email = member.Email;
				}

				// Synchronize the groups
				foreach (Group group in spSite.Groups)
				{
					string groupName = group.DisplayName;
					// Mark groupnames with commas as different
					if (groupName.IndexOf(',') >= 0)
						groupName += ";"; // this should make it distinct from other spacename members - Expectation is user names won't include ";"
					CustomResource spRes = null;
					if (res.HasResource("G" + group.ID))
					{
						spRes = res.GetResource("G" + group.ID);
						unvisited.Remove("G" + group.ID);
					}
					else
					{
						spRes = res.AddResource("G" + group.ID, groupName);
					}
					spRes.DisplayName = groupName;
				}

				// Unvisited accounts should be removed.
				foreach (string unvisitedId in unvisited)
				{
					res.RemoveResource(unvisitedId);
				}

				// Ready is set only after all adds, updates and removals, replacing the loaded
				// status set at the start.
				res.LoadStatus = Resources.Resources_Ready;

				res = null;
			}
			cusReManager = null;
		}

	}
}
