/*
 * Lets the user pick a remote file to open, a name to save under, or a folder, all on an
 * IRemoteFilePlace. When the form is shown, it starts at the given folder and path, or it loads
 * the folder m_rootId names and starts a new path there. GoTo and GoUp keep CurrentPath and
 * CurrentFolderInfo in step, and each then calls LoadFolder. LoadFolder fills the list, and a
 * listing that returns after the user has moved on is dropped. Every call to the place goes
 * through RunAsync, which shows failures in a message box. Each call also carries m_cts's token,
 * which OnFormClosed cancels.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Threading;
using System.Windows.Forms;
using Elnerex.Wildcat.RestClient.Properties;
using MessageBox = Elnerex.UI.Controls.MessageBox;

namespace Elnerex.Wildcat.RestClient.RemoteFiles
{
    /// <summary>
    /// The open, save and select-folder dialog of a remote place: it lists a folder of the place
    /// (starting at CurrentFolderInfo, or the root), goes into folders and up the CurrentPath, makes
    /// new folders and signs out. OK leaves the choice in SelectedFileInfo (open, or a replaced file
    /// on save), Filename and IsReplacingFile (save) or SelectedFolder* (select folder).
    /// </summary>
    public class BrowseRemoteFileForm : Form
    {
        public enum EmjBrowseFormType
        {
            Open,
            Save,
            SelectFolder
        }

        /// <summary>
        /// Owner fills the owner column. Permissions feeds the CanEdit checks for new folders and
        /// for saving.
        /// </summary>
        private const RemoteItem.EmjFields c_listFields = RemoteItem.EmjFields.Owner | RemoteItem.EmjFields.Permissions;

        private readonly IRemoteFilePlace m_place;
        private readonly EmjBrowseFormType m_type;
        /// <summary>
        /// Holds the extensions in ".ext" form. When it is null or empty, every file is listed and
        /// a saved name gets no extension added.
        /// </summary>
        private readonly List<string> m_extensions;
        private readonly string m_rootId;
        private readonly CancellationTokenSource m_cts = new CancellationTokenSource();
        private readonly ListView m_list = new ListView { Name = "ItemList", Dock = DockStyle.Fill, View = View.Details, FullRowSelect = true, MultiSelect = false, HideSelection = false };
        private readonly Label m_pathLabel = new Label { Name = "PathLabel", Dock = DockStyle.Fill, AutoEllipsis = true, TextAlign = ContentAlignment.MiddleLeft };
        private readonly TextBox m_filenameBox = new TextBox { Name = "FilenameBox", Width = 300 };
        private readonly Button m_okButton = new Button { Name = "OkButton", AutoSize = true };
        private readonly Button m_newFolderButton = new Button { Name = "NewFolderButton", Text = Resources.AddFolderCommand, AutoSize = true };

        public BrowseRemoteFileForm(IRemoteFilePlace place, EmjBrowseFormType type, List<string> fileExtensions, string filename, string title, string rootId = "0")
        {
            m_place = place;
            m_type = type;
            // Strips any leading run of '*' and '.' and then puts one '.' back. For example,
            // "*.mmap" becomes ".mmap", and both "doc" and ".doc" become ".doc".
            m_extensions = fileExtensions?.Select(e => "." + e.TrimStart('*', '.')).ToList();
            m_rootId = rootId;
            Filename = filename ?? string.Empty;
            // An empty or null title falls back to a default title for the dialog type.
            Text = !string.IsNullOrEmpty(title) ? title : type == EmjBrowseFormType.Save ? Resources.BrowseSaveTitle : type == EmjBrowseFormType.SelectFolder ? Resources.BrowseFolderTitle : Resources.BrowseOpenTitle;
            BuildLayout();
        }

        /// <summary>The size of the header icon, before scaling to the screen.</summary>
        public static Size HeaderIconSize => new Size(32, 32);

        /// <summary>
        /// Returns Open whatever mode is passed in.
        /// </summary>
        public static EmjBrowseFormType ConvertToBrowseFormType(EmjOpenFileMode mode)
        {
            return EmjBrowseFormType.Open;
        }

        /// <summary>The folder shown: set it to start there; after OK it is the folder the dialog ended in.</summary>
        public RemoteItem CurrentFolderInfo { get; set; }

        /// <summary>The folders from the root to CurrentFolderInfo, with their names.</summary>
        public List<Tuple<string, RemoteBase>> CurrentPath { get; set; }

        public RemoteFile SelectedFileInfo { get; private set; }
        public bool IsSignedOut { get; private set; }
        public bool IsReplacingFile { get; private set; }
        public string Filename { get; private set; }
        public string SelectedFolderId { get; private set; }
        public string SelectedFolderName { get; private set; }
        public IEnumerable<RemoteBase> SelectedFolderPathCollection { get; private set; }

        /// <summary>
        /// Builds a new host on each read. Every host carries m_cts's token, so closing the form
        /// cancels all calls.
        /// </summary>
        private IRemoteRequestHost RequestHost => RemoteRequestHost.CreateHost(m_cts.Token);

        private void BuildLayout()
        {
            StartPosition = FormStartPosition.CenterParent;
            ClientSize = new Size(640, 420);
            MinimizeBox = false;
            ShowInTaskbar = false;

            var toolbar = new FlowLayoutPanel { Dock = DockStyle.Top, AutoSize = true };
            // Passing null makes GoTo go back to the first folder of the path.
            toolbar.Controls.Add(CreateButton("HomeButton", Resources.HomeTooltip, (s, e) => GoTo(null, true)));
            toolbar.Controls.Add(CreateButton("UpButton", Resources.UpTooltip, (s, e) => GoUp()));
            toolbar.Controls.Add(CreateButton("RefreshButton", Resources.RefreshTooltip, (s, e) => LoadFolder()));
            m_newFolderButton.Click += (s, e) => CreateFolder();
            toolbar.Controls.Add(m_newFolderButton);
            toolbar.Controls.Add(CreateButton("SignOutButton", Resources.SignOutLabel, (s, e) => SignOut()));
            m_pathLabel.Height = 24;
            var pathPanel = new Panel { Dock = DockStyle.Top, Height = 24 };
            pathPanel.Controls.Add(m_pathLabel);

            m_list.Columns.Add(Resources.NameColumn, 280);
            m_list.Columns.Add(Resources.OwnerColumn, 140);
            m_list.Columns.Add(Resources.DateColumn, 130);
            m_list.Columns.Add(Resources.SizeColumn, 70);
            m_list.ItemActivate += (s, e) => OnItemActivated();
            m_list.SelectedIndexChanged += (s, e) => OnSelectionChanged();

            var bottom = new FlowLayoutPanel { Dock = DockStyle.Bottom, AutoSize = true, FlowDirection = FlowDirection.RightToLeft };
            var cancel = new Button { Name = "CancelButton", Text = Resources.CancelCommand, DialogResult = DialogResult.Cancel, AutoSize = true };
            m_okButton.Text = m_type == EmjBrowseFormType.Save ? Resources.SaveLabel : m_type == EmjBrowseFormType.SelectFolder ? Resources.SelectLabel : Resources.OpenLabel;
            m_okButton.Click += (s, e) => Confirm();
            bottom.Controls.Add(cancel);
            bottom.Controls.Add(m_okButton);
            // The bottom bar flows right to left, so the controls added later sit further left.
            // The order from right to left is Cancel, OK, the name box, then its label.
            if (m_type == EmjBrowseFormType.Save)
            {
                m_filenameBox.Text = Filename;
                bottom.Controls.Add(m_filenameBox);
                bottom.Controls.Add(new Label { Text = Resources.FilenameLabel, AutoSize = true, Padding = new Padding(0, 6, 0, 0) });
            }
            else
            {
                // Open hides the new-folder button. Save and SelectFolder show it.
                m_newFolderButton.Visible = m_type == EmjBrowseFormType.SelectFolder;
            }
            CancelButton = cancel;

            // Docking starts with the control added last. The bottom bar and the toolbar are
            // placed first, then the path panel below the toolbar. The list is added first, so it
            // is docked last and fills what is left.
            Controls.Add(m_list);
            Controls.Add(pathPanel);
            Controls.Add(toolbar);
            Controls.Add(bottom);
        }

        private static Button CreateButton(string name, string text, EventHandler click)
        {
            var button = new Button { Name = name, Text = text, AutoSize = true };
            button.Click += click;
            return button;
        }

        protected override async void OnShown(EventArgs e)
        {
            base.OnShown(e);
            // With no start folder or no path, the root folder is fetched and a new path is
            // started. Otherwise the given folder is shown with the given path.
            if (CurrentFolderInfo == null || CurrentPath == null || CurrentPath.Count == 0)
            {
                await RunAsync(async () => GoTo(await m_place.GetFolderInfoAsync(m_rootId, c_listFields, RequestHost), true));
            }
            else
            {
                LoadFolder();
            }
        }

        protected override void OnFormClosed(FormClosedEventArgs e)
        {
            // Ends the listings still running; their answers are dropped.
            m_cts.Cancel();
            base.OnFormClosed(e);
        }

        /// <summary>
        /// Shows the folder: a new root path (home), or one level deeper than the current one.
        /// </summary>
        private void GoTo(RemoteItem folder, bool isRoot)
        {
            // A null folder means home. It is the first folder of the path, or the current folder
            // when there is no path, and it always starts a new path.
            if (folder == null)
            {
                folder = CurrentPath?.FirstOrDefault()?.Item2 as RemoteItem ?? CurrentFolderInfo;
                isRoot = true;
            }
            // Going deeper appends to the path. For example, the path [Root, A] with GoTo(B,
            // false) becomes [Root, A, B].
            CurrentPath = isRoot ? new List<Tuple<string, RemoteBase>>() : CurrentPath;
            CurrentPath.Add(Tuple.Create(folder.Name, (RemoteBase)folder));
            CurrentFolderInfo = folder;
            LoadFolder();
        }

        private void GoUp()
        {
            // Does nothing at the root, where the path has one entry.
            if (CurrentPath?.Count > 1)
            {
                CurrentPath.RemoveAt(CurrentPath.Count - 1);
                // When the path entry is not a RemoteItem, a RemoteFolder built from its Id is
                // listed instead.
                CurrentFolderInfo = CurrentPath.Last().Item2 as RemoteItem ?? new RemoteFolder(CurrentPath.Last().Item2.Id);
                LoadFolder();
            }
        }

        private async void LoadFolder()
        {
            // The folder is captured before the await so that a listing which comes back after the
            // user has moved elsewhere can be dropped.
            var folder = CurrentFolderInfo;
            if (IsDisposed || folder == null)
            {
                return;
            }
            // For example, a path of Root, A and B shows as "Root > A > B".
            m_pathLabel.Text = string.Join(" > ", CurrentPath.Select(p => p.Item1));
            m_list.Items.Clear();
            // The list is enabled again only after a listing of the still-current folder succeeds.
            m_list.Enabled = false;
            await RunAsync(async () =>
            {
                // A place that implements IRemoteFilePlaceEx is asked for brief items of the
                // folder. Any other place is asked by folder id through the call that CS0612 marks
                // as obsolete.
                var items = m_place is IRemoteFilePlaceEx placeEx
                    ? await placeEx.GetFolderBriefItemsAsync(folder, c_listFields, null, null, RequestHost)
#pragma warning disable CS0612
                    : await m_place.GetFolderItemsAsync(folder.Id, c_listFields, RequestHost);
#pragma warning restore CS0612
                if (folder != CurrentFolderInfo || IsDisposed)
                {
                    return;
                }
                foreach (var item in items.Where(IsShown))
                {
                    // File sizes are rounded up to whole KB: 0 bytes shows 0, 1 to 1024 bytes show
                    // 1, and 1025 bytes shows 2. Folders show no size.
                    var size = item.Type == RemoteBriefItem.EmjType.File ? string.Format(Resources.SizeKBFormat, (item.Size + 1023) / 1024) : string.Empty;
                    // Tag keeps the item so that the selection can be read back as a RemoteItem.
                    m_list.Items.Add(new ListViewItem(new[] { item.Name, item.Owner?.Name ?? string.Empty, item.ModifiedAt?.ToString("g") ?? string.Empty, size }) { Tag = item });
                }
                m_list.Enabled = true;
            });
            // This runs after the listing, even a failed one. Only an explicit CanEdit of false
            // disables the button, so missing permissions leave it enabled.
            m_newFolderButton.Enabled = folder.Permissions?.CanEdit != false;
        }

        /// <summary>
        /// Folders are always listed. In SelectFolder no files are listed. Otherwise a file is
        /// listed when no filter is set or its extension matches, ignoring case, so "Map.MMAP"
        /// matches ".mmap".
        /// </summary>
        private bool IsShown(RemoteItem item)
        {
            if (item.Type == RemoteBriefItem.EmjType.Folder)
            {
                return true;
            }
            return m_type != EmjBrowseFormType.SelectFolder &&
                (m_extensions == null || m_extensions.Count == 0 || m_extensions.Contains(Path.GetExtension(item.Name), StringComparer.OrdinalIgnoreCase));
        }

        /// <summary>
        /// The list allows one selection only, so the first selected item is the selection. With
        /// nothing selected this is null.
        /// </summary>
        private RemoteItem SelectedItem => m_list.SelectedItems.Count > 0 ? (RemoteItem)m_list.SelectedItems[0].Tag : null;

        private void OnSelectionChanged()
        {
            // In Save, picking a file copies its name into the box. Saving then offers to replace
            // that file.
            if (m_type == EmjBrowseFormType.Save && SelectedItem?.Type == RemoteBriefItem.EmjType.File)
            {
                m_filenameBox.Text = SelectedItem.Name;
            }
        }

        private void OnItemActivated()
        {
            var item = SelectedItem;
            // Activating a folder goes into it, and activating a file confirms it.
            if (item?.Type == RemoteBriefItem.EmjType.Folder)
            {
                GoTo(item, false);
            }
            else if (item != null)
            {
                Confirm();
            }
        }

        private void Confirm()
        {
            var item = SelectedItem;
            switch (m_type)
            {
                case EmjBrowseFormType.Open:
                    // In Open, a selected file closes the dialog. A selected folder is entered
                    // instead, and with nothing selected nothing happens.
                    if (item is RemoteFile file)
                    {
                        SelectedFileInfo = file;
                        DialogResult = DialogResult.OK;
                    }
                    else if (item != null)
                    {
                        GoTo(item, false);
                    }
                    break;
                case EmjBrowseFormType.SelectFolder:
                    // With nothing selected, the current folder is chosen, so the last path entry
                    // is the folder itself and is left out. For example, with the path [Root, A],
                    // choosing B gives the id of B with the path [Root, A], while choosing nothing
                    // gives A with the path [Root].
                    var folder = item ?? CurrentFolderInfo;
                    var ancestors = CurrentPath.Select(p => p.Item2).ToList();
                    SelectedFolderId = folder.Id;
                    SelectedFolderName = folder.Name;
                    SelectedFolderPathCollection = item != null ? ancestors : ancestors.Take(ancestors.Count - 1).ToList();
                    DialogResult = DialogResult.OK;
                    break;
                case EmjBrowseFormType.Save:
                    Save();
                    break;
            }
        }

        private void Save()
        {
            var name = m_filenameBox.Text;
            // ValidatePathName may rewrite the name. If the result is empty, the save stops.
            m_place.ValidatePathName(ref name);
            if (name.Length == 0)
            {
                return;
            }
            // Adds the first extension when the name has none of the allowed ones. For example,
            // "plan" with [".mmap"] becomes "plan.mmap", while "plan.MMAP" is kept.
            if (m_extensions?.Count > 0 && !m_extensions.Contains(Path.GetExtension(name), StringComparer.OrdinalIgnoreCase))
            {
                name += m_extensions[0];
            }
            // Only an explicit CanEdit of false blocks the save.
            if (CurrentFolderInfo.Permissions?.CanEdit == false)
            {
                ShowError(Resources.ErrorAcessDenied);
                return;
            }
            // Only files listed in the current folder are checked, and names are compared ignoring
            // case.
            var existing = m_list.Items.Cast<ListViewItem>().Select(i => i.Tag).OfType<RemoteFile>()
                .FirstOrDefault(f => string.Equals(f.Name, name, StringComparison.OrdinalIgnoreCase));
            if (existing != null)
            {
                // A read-only existing file ends the save with no message. Otherwise the user must
                // answer Yes to replace it.
                if (existing.Permissions?.CanEdit == false ||
                    MessageBox.Show(this, name + "\n\n" + Resources.ErrorNameAlreadyExists, Resources.MessageBoxTitle, MessageBoxButtons.YesNo, MessageBoxIcon.Question) != DialogResult.Yes)
                {
                    return;
                }
                // When a file is replaced, SelectedFileInfo points at that file, and Filename
                // still gets the name.
                IsReplacingFile = true;
                SelectedFileInfo = existing;
            }
            Filename = name;
            DialogResult = DialogResult.OK;
        }

        private async void CreateFolder()
        {
            var names = m_list.Items.Cast<ListViewItem>().Select(i => i.Text).ToList();
            var name = Resources.NewFolderName;
            // Tries the plain name first, then the format with 1, 2 and so on. It stops at the
            // first name that no listed file or folder uses.
            for (int i = 1; names.Contains(name, StringComparer.OrdinalIgnoreCase); i++)
            {
                name = string.Format(Resources.NewFolderNameFormat, Resources.NewFolderName, i);
            }
            await RunAsync(async () =>
            {
                var folder = await m_place.CreateFolderAsync(name, CurrentFolderInfo.Id, RequestHost);
                // Enters the new folder one level below the current one.
                GoTo(folder, false);
            });
        }

        private void SignOut()
        {
            // IsSignedOut lets the caller tell a sign-out from a plain cancel, since both end with
            // Cancel.
            m_place.Logout(RequestHost);
            IsSignedOut = true;
            DialogResult = DialogResult.Cancel;
        }

        /// <summary>
        /// Runs a call to the place; a failure is shown in a message box, a cancellation (the
        /// dialog closed) is dropped.
        /// </summary>
        private async System.Threading.Tasks.Task RunAsync(Func<System.Threading.Tasks.Task> call)
        {
            // A cancellation is dropped only after m_cts has been cancelled. Any other
            // OperationCanceledException is shown like any other error.
            try
            {
                await call();
            }
            catch (OperationCanceledException) when (m_cts.IsCancellationRequested)
            {
            }
            catch (Exception e)
            {
                // Uses the place's own description when the place implements
                // IRemoteFilePlaceErrorHandling and returns one. Otherwise it uses the exception
                // message.
                var info = (m_place as IRemoteFilePlaceErrorHandling)?.GetErrorInfo(e);
                ShowError(info?.Description ?? e.Message);
            }
        }

        private void ShowError(string description)
        {
            // An error that arrives after the form is disposed is not shown.
            if (!IsDisposed)
            {
                MessageBox.Show(this, Resources.BrowseError + "\n\n" + description, Resources.MessageBoxTitle, MessageBoxButtons.OK, MessageBoxIcon.None);
            }
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                // The token source lives as long as the form. It is cancelled on close and
                // disposed here.
                m_cts.Dispose();
            }
            base.Dispose(disposing);
        }
    }
}
