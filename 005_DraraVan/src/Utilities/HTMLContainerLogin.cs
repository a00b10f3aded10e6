using System;
using System.ComponentModel;
using System.Net;
using System.Windows.Forms;

namespace DraraVan.Utilities
{
  /// <summary>
  /// The browser sign-in of a site that asks for it (claims or forms login): a window with a web browser that
  /// opens the sign-in page and, once the browser is back at the return address, hands over the cookies the
  /// sign-in set. Closing the window before that reports a failed sign-in.
  /// </summary>
  public class HTMLContainerLogin
  {
    public delegate void AuthenticationCallback(HTMLContainerLogin login);

    public event AuthenticationCallback OnAuthenticationCallback;

    private readonly IWin32Window mParent;
    private Form mForm;
    private bool mReported;

    public HTMLContainerLogin(IWin32Window parent, AsyncOperation asyncOperation)
    {
      mParent = parent;
      AsyncOperation = asyncOperation;
    }

    public AsyncOperation AsyncOperation { get; }
    public Uri AuthorizeUrl { get; set; }
    public Uri AuthorizeReturnUrl { get; set; }
    public Size Dimensions { get; set; }
    public bool Authenticated { get; private set; }
    public CookieContainer CookieContainer { get; private set; }
    /// <summary>The address at which the cookies were taken.</summary>
    public Uri CookieUri { get; private set; }

    public void Go(Uri siteUri)
    {
      CookieUri = siteUri;
      mForm = new Form { Text = siteUri.Host, StartPosition = FormStartPosition.CenterScreen };
      mForm.ClientSize = (Dimensions != null && Dimensions.IsValid) ? new System.Drawing.Size(Dimensions.Width, Dimensions.Height) : new System.Drawing.Size(800, 600);
      WebBrowser browser = new WebBrowser { Dock = DockStyle.Fill };
      mForm.Controls.Add(browser);
      browser.DocumentCompleted += (s, e) =>
      {
        Uri back = AuthorizeReturnUrl ?? siteUri;
        if (e.Url.ToString().StartsWith(back.ToString(), StringComparison.OrdinalIgnoreCase) && browser.Document != null)
        {
          CookieUri = e.Url;
          CookieContainer = new CookieContainer();
          foreach (string pair in (browser.Document.Cookie ?? "").Split(new[] { ';' }, StringSplitOptions.RemoveEmptyEntries))
          {
            int eq = pair.IndexOf('=');
            if (eq > 0)
              CookieContainer.Add(e.Url, new Cookie(pair.Substring(0, eq).Trim(), pair.Substring(eq + 1).Trim()));
          }
          Authenticated = CookieContainer.Count > 0;
          report();
        }
      };
      mForm.FormClosed += (s, e) => report();
      mForm.Show(mParent);
      browser.Navigate(AuthorizeUrl ?? siteUri);
    }

    /// <summary>Ends the sign-in: the window closes.</summary>
    public void Next()
    {
      if (mForm != null && !mForm.IsDisposed)
        mForm.Close();
    }

    private void report()
    {
      if (mReported)
        return;
      mReported = true;
      if (OnAuthenticationCallback != null)
        OnAuthenticationCallback(this);
    }
  }
}
