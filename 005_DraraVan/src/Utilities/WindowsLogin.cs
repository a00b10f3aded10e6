using System;
using System.IO;
using System.Security.Cryptography;
using System.Text;
using System.Threading;
using System.Windows.Forms;

namespace DraraVan.Utilities
{
  /// <summary>
  /// Asks for Windows credentials (user as "DOMAIN\user", password) for a server, and keeps them, when the user
  /// wants, in the user's own encrypted credential store, one entry per server.
  /// </summary>
  public class WindowsLogin
  {
    private readonly IWin32Window mParent;
    private readonly string mTarget;

    public WindowsLogin(IWin32Window parent, Uri uri)
    {
      mParent = parent;
      mTarget = (uri == null) ? "" : uri.GetLeftPart(UriPartial.Authority);
      Caption = "Connect to " + ((uri == null) ? "" : uri.Host);
    }

    public string Caption { get; set; }
    public string Domain { get; set; }
    public string Name { get; set; }
    public string Password { get; set; }
    /// <summary>False lets Show answer at once with stored credentials.</summary>
    public bool AlwaysDisplay { get; set; }
    /// <summary>The state of the dialog's "Remember my credentials" box.</summary>
    public bool SaveChecked { get; set; }
    public bool CanSaveCredentialsToSystem { get { return mTarget.Length > 0; } }

    private string storeFile
    {
      get
      {
        string folder = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Elnerex", "DalnoRix", "Credentials");
        string name = BitConverter.ToString(new SHA1Managed().ComputeHash(Encoding.UTF8.GetBytes(mTarget.ToLowerInvariant()))).Replace("-", "");
        return Path.Combine(folder, name);
      }
    }

    /// <summary>
    /// Takes the stored credentials for the server without showing anything: None when there are some,
    /// Cancel when there are none.
    /// </summary>
    public DialogResult GetCredentials()
    {
      if (!CanSaveCredentialsToSystem || !File.Exists(storeFile))
        return DialogResult.Cancel;
      byte[] data = ProtectedData.Unprotect(File.ReadAllBytes(storeFile), null, DataProtectionScope.CurrentUser);
      string[] parts = Encoding.UTF8.GetString(data).Split('\n');
      Domain = parts[0];
      Name = parts[1];
      Password = parts[2];
      return DialogResult.None;
    }

    /// <summary>Stores the current credentials for the server, or (false) removes any stored ones.</summary>
    public void SaveCredentialsToSystem(bool save)
    {
      string file = storeFile;
      if (!save)
      {
        if (File.Exists(file))
          File.Delete(file);
        return;
      }
      Directory.CreateDirectory(Path.GetDirectoryName(file));
      byte[] data = Encoding.UTF8.GetBytes(Domain + "\n" + Name + "\n" + Password);
      File.WriteAllBytes(file, ProtectedData.Protect(data, null, DataProtectionScope.CurrentUser));
    }

    public DialogResult Show(IWin32Window owner)
    {
      if (!AlwaysDisplay && GetCredentials() == DialogResult.None)
        return DialogResult.OK;

      // The dialog may be shown from the thread of a service answer; making a window gives that thread a
      // window message context, which is taken away again so that later answers are not sent to it.
      SynchronizationContext context = SynchronizationContext.Current;
      try
      {
        return showDialog(owner);
      }
      finally
      {
        SynchronizationContext.SetSynchronizationContext(context);
      }
    }

    private DialogResult showDialog(IWin32Window owner)
    {
      using (Form form = new Form())
      {
        form.Text = Caption;
        form.FormBorderStyle = FormBorderStyle.FixedDialog;
        form.MinimizeBox = form.MaximizeBox = false;
        form.StartPosition = (owner ?? mParent) != null ? FormStartPosition.CenterParent : FormStartPosition.CenterScreen;
        form.ClientSize = new System.Drawing.Size(320, 150);

        string user = String.IsNullOrEmpty(Domain) ? Name : Domain + @"\" + Name;
        TextBox userBox = new TextBox { Name = "user", Text = user ?? "", Left = 110, Top = 15, Width = 195 };
        TextBox passwordBox = new TextBox { Name = "password", Text = Password ?? "", UseSystemPasswordChar = true, Left = 110, Top = 45, Width = 195 };
        CheckBox saveBox = new CheckBox { Name = "save", Text = "Remember my credentials", Checked = SaveChecked, Left = 110, Top = 75, Width = 195 };
        Button ok = new Button { Name = "ok", Text = "OK", DialogResult = DialogResult.OK, Left = 145, Top = 110 };
        Button cancel = new Button { Name = "cancel", Text = "Cancel", DialogResult = DialogResult.Cancel, Left = 230, Top = 110 };
        form.Controls.AddRange(new Control[] {
          new Label { Text = "User name:", Left = 10, Top = 18, Width = 95 }, userBox,
          new Label { Text = "Password:", Left = 10, Top = 48, Width = 95 }, passwordBox, saveBox, ok, cancel });
        form.AcceptButton = ok;
        form.CancelButton = cancel;

        DialogResult result = form.ShowDialog(owner ?? mParent);
        if (result == DialogResult.OK)
        {
          // "DOMAIN\user" splits into domain and name; a plain name has no domain
          int slash = userBox.Text.IndexOf('\\');
          Domain = (slash < 0) ? "" : userBox.Text.Substring(0, slash);
          Name = userBox.Text.Substring(slash + 1);
          Password = passwordBox.Text;
          SaveChecked = saveBox.Checked;
        }
        return result;
      }
    }
  }
}
