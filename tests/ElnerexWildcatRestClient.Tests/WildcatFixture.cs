using System;
using System.Collections.Generic;
using System.IO;
using System.Security.Cryptography;
using System.Threading.Tasks;
using Elnerex.Wildcat.RestClient;
using Elnerex.Wildcat.RestClient.Wildcat;
using WildcatServer;
using Xunit;

// The clients are process-wide singletons: the tests run one at a time.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

/// <summary>
/// The stand-in server with two users, and the client certificate and settings to reach it.
/// </summary>
public sealed class WildcatFixture : IDisposable
{
    // A quote and a backslash: sent as typed, the service must receive them as typed.
    public const string Password = "se\"cr\\et";

    public WildcatFixture()
    {
        Server = new WildcatApiServer(CloudPlaceFixture.FreePort());
        Server.Start();
        User = Server.AddUser("ann@example.com", Password, "Ann", "Lee");
        Other = Server.AddUser("bob@example.com", "bob", "Bob", "Ray");
        Directory.CreateDirectory(Dir);

        // A self-signed client certificate in a PKCS#12 file.
        var rsa = new RSACryptoServiceProvider(2048);
        var builder = new Mono.Security.X509.X509CertificateBuilder(3)
        {
            SerialNumber = new byte[] { 1, 2, 3 }, IssuerName = "CN=Wildcat test client", SubjectName = "CN=Wildcat test client",
            NotBefore = DateTime.Now.AddDays(-1), NotAfter = DateTime.Now.AddYears(1), SubjectPublicKey = rsa, Hash = "SHA256"
        };
        var pkcs12 = new Mono.Security.X509.PKCS12 { Password = "secret" };
        pkcs12.AddCertificate(new Mono.Security.X509.X509Certificate(builder.Sign(rsa)));
        pkcs12.AddPkcs8ShroudedKeyBag(rsa);
        File.WriteAllBytes(Path.Combine(Dir, "client.p12"), pkcs12.GetBytes());

        Settings = new WildcatConnectionSettings
        {
            Url = Server.Address.ToString(), CertificatePath = Path.Combine(Dir, "client.p12"), CertificatePassword = "secret",
            ProductName = "WildcatTests", Version = "1.0", ProductComment = "tests", AcceptLanguageString = "en-US"
        };
    }

    public WildcatApiServer Server { get; }
    public WildcatApiServer.User User { get; }
    public WildcatApiServer.User Other { get; }
    public string Dir { get; } = Path.Combine(Path.GetTempPath(), "wildcat-" + Guid.NewGuid().ToString("N"));
    public WildcatConnectionSettings Settings { get; }

    public string WriteFile(string name, string text)
    {
        var path = Path.Combine(Dir, name);
        File.WriteAllText(path, text);
        return path;
    }

    public void Dispose()
    {
        WildcatClient.GetRestClient().CloseConnection();
        Server.Dispose();
        Directory.Delete(Dir, true);
    }
}

/// <summary>
/// Records what the client reports to a request's callbacks; Done completes with the final outcome.
/// </summary>
public class Recorder : RestRequestCallbacks
{
    public readonly List<Tuple<IRestRequestError, bool>> Failures = new List<Tuple<IRestRequestError, bool>>();
    public readonly TaskCompletionSource<object> Done = new TaskCompletionSource<object>();

    public override void OnRequestComplete(object result)
    {
        Done.TrySetResult(result);
    }

    public override void OnRequestFailed(IRestRequestError errorInfo, bool retrying)
    {
        lock (Failures)
        {
            Failures.Add(Tuple.Create(errorInfo, retrying));
        }
        if (!retrying)
        {
            Done.TrySetResult(errorInfo);
        }
    }
}

public class Notifications : IWildcatClientNotifications
{
    public bool Reconnecting;
    public string SessionId;
    public void OnAuthenticated(string sessionId) { SessionId = sessionId; }
    public void OnFailedToReauthenticate() { }
    public void OnReconnecting() { Reconnecting = true; }
}
