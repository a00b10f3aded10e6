/*
 * Wraps a SocketIOClient.SocketIO connection behind plain EventHandler events and async connect,
 * disconnect and emit calls. Library events pass through private handlers that re-raise them with
 * this client as sender, with payloads wrapped in ObjectEventArgs or, for incoming messages, in a
 * Response inside ResponseEventArgs. ConnectAsync installs the JSON serializer and the forwarding
 * handlers and waits for the first connect or error. Dispose detaches the handlers and disposes
 * the socket, and the null checks in the handler helpers make repeat calls harmless.
 */
using System;
using System.Collections.Generic;
using System.Net.Sockets;
using System.Threading;
using System.Threading.Tasks;

using Elnerex.IO.Log;
using Elnerex.IO.WorkerPool.Utilities;

using SocketIOClient;
using SocketIOClient.JsonSerializer;

namespace Elnerex.Wildcat.RestClient.RemoteSocket
{
  public class RemoteSocketClient : IDisposable
  {
    public RemoteSocketClient(string address) : this(new Uri(address))
    {
    }

    public RemoteSocketClient(Uri uri)
    {
      m_socketIo = new SocketIOClient.SocketIO(uri);
      // EIO starts at 3 for every instance; the EIO property can change it before ConnectAsync.
      m_socketIo.Options.EIO = 3;
    }

    public event EventHandler OnConnected;
    public event EventHandler OnDisconnected;
    public event EventHandler OnError;
    public event EventHandler OnReconnecting;
    public event EventHandler OnReconnectFailed;
    public event EventHandler OnReceivedEvent;
    public event EventHandler OnPing;
    public event EventHandler OnPong;

    public bool Connected
    {
      get { return m_socketIo.Connected; }
    }

    public string Id
    {
      get { return m_socketIo.Id; }
    }

    public Uri ServerUri
    {
      get { return m_socketIo.ServerUri; }
      set { m_socketIo.ServerUri = value; }
    }

    public int EIO
    {
      get { return m_socketIo.Options.EIO; }
      set { m_socketIo.Options.EIO = value; }
    }

    public IEnumerable<KeyValuePair<string, string>> Query
    {
      get { return m_socketIo.Options.Query; }
      set { m_socketIo.Options.Query = value; }
    }

    public TimeSpan ConnectionTimeout
    {
      get { return m_socketIo.Options.ConnectionTimeout; }
      set { m_socketIo.Options.ConnectionTimeout = value; }
    }

    public bool Reconnection
    {
      get { return m_socketIo.Options.Reconnection; }
      set { m_socketIo.Options.Reconnection = value; }
    }

    public async Task ConnectAsync()
    {
      // The completion source finishes on the first of connect, error or reconnect failure. The
      // connect and reconnect-failed paths store the current Connected value; the error path
      // stores false and keeps the message.
      var tsc = new TaskCompletionSource<bool>();
      var errorMessage = string.Empty;
      EventHandler connected = (s, e) => tsc.TrySetResult(Connected);
      EventHandler<string> error = (s, e) =>
      {
        errorMessage = e;
        tsc.TrySetResult(false);
      };

      try
      {
        m_socketIo.JsonSerializer = new RemoteSocketClientJsonSerializer();
        m_socketIo.OnConnected += connected;
        m_socketIo.OnError += error;
        m_socketIo.OnReconnectFailed += connected;
        // Reconnection attempts are 0 while this first connection is made. They are set to 60 only
        // after both waits finish, so later drops are retried.
        m_socketIo.Options.ReconnectionAttempts = 0;

        // Removing before adding keeps the forwarding handlers attached once, even when
        // ConnectAsync is called again on the same client.
        UninitHandlers();
        InitHandlers();

        await new ExtremeParallel.SynchronizationContextRemover();

        // The call continues only after both the library's connect task and one of the three
        // temporary handlers have finished.
        await Task.WhenAll(m_socketIo.ConnectAsync(), tsc.Task).ConfigureAwait(false);

        m_socketIo.Options.ReconnectionAttempts = 60;
      }
      finally
      {
        // The temporary handlers come off even when connecting throws, so a later event cannot
        // reach this call's completion source.
        m_socketIo.OnConnected -= connected;
        m_socketIo.OnError -= error;
        m_socketIo.OnReconnectFailed -= connected;
      }

      // Success is judged from the socket state, not from the completion value. errorMessage stays
      // empty when the failure came through reconnect failure rather than an error event.
      if (!Connected)
      {
        throw new RemoteSocketClientException(errorMessage);
      }
    }

    /// <summary>
    /// Cancellation passes through without logging; any other failure is logged under REST and
    /// rethrown.
    /// </summary>
    public async Task DisconnectAsync()
    {
      try
      {
        await new ExtremeParallel.SynchronizationContextRemover();

        await m_socketIo.DisconnectAsync().ConfigureAwait(false);
      }
      catch (OperationCanceledException)
      {
        throw;
      }
      catch (Exception exc)
      {
        ClientLogManager.LogExceptionAsError(exc, "REST", "RemoteSocketClient.DisconnectAsync");
        throw;
      }
    }

    /// <summary>
    /// With waitAck false, the event is sent and a Response with an empty Value and the event name
    /// is returned at once.
    /// </summary>
    public async Task<Response> EmitAsync(string eventName, string json, bool waitAck, CancellationToken cancellationToken)
    {
      Response res = null;

      if (waitAck)
      {
        var tsc = new TaskCompletionSource<Response>();
        // The first value of the acknowledgement becomes the Response bytes; a null
        // acknowledgement gives an empty Value.
        Action<SocketIOResponse> act = (resp) => tsc.SetResult(new Response(resp?.GetValue(0).GetUtf8Memory(), eventName));

        await m_socketIo.EmitAsync(eventName, cancellationToken, act, json).ConfigureAwait(false);

        // The helper task polls every 100 ms. It ends either when the acknowledgement arrives or
        // when the token cancels the delay, so a token that is never cancelled makes the call wait
        // for the acknowledgement.
        var tres = await Task.WhenAny(tsc.Task, Task.Run(async() =>
        {
          while (true)
          {
            if (tsc.Task.IsCompleted) break;
            await Task.Delay(100, cancellationToken).ConfigureAwait(false);
          }
        })).ConfigureAwait(false);

        // The acknowledgement wins even if cancellation was requested at the same time.
        if (tsc.Task.IsCompleted)
        {
          res = tsc.Task.Result;
        }
        else if (cancellationToken.IsCancellationRequested)
        {
          cancellationToken.ThrowIfCancellationRequested();
        }
        else
        {
          if (tres.IsFaulted)
          {
            // A faulted poller's AggregateException is rethrown as it stands.
            throw tres.Exception;
          }
          else
          {
            throw new InvalidOperationException($"Could not emit data or receive respone. Unknown error.");
          }
        }
      }
      else
      {
        await m_socketIo.EmitAsync(eventName, cancellationToken, json).ConfigureAwait(false);
        res = new Response(null, eventName);
      }

      return res;
    }

    private void InitHandlers()
    {
      if (m_socketIo == null) return;
      m_socketIo.OnConnected += OnConnectedHandler;
      m_socketIo.OnDisconnected += OnDisconnectedHandler;
      m_socketIo.OnError += OnErrorHandler;
      m_socketIo.OnReconnectAttempt += OnReconnectingHandler;
      m_socketIo.OnReconnectFailed += OnReconnectFailedHandler;
      m_socketIo.OnPing += OnPingHandler;
      m_socketIo.OnPong += OnPongHandler;
      m_socketIo.OnAny(OnReceivedEventHandler);
    }

    private void UninitHandlers()
    {
      if (m_socketIo == null) return;
      m_socketIo.OnConnected -= OnConnectedHandler;
      m_socketIo.OnDisconnected -= OnDisconnectedHandler;
      m_socketIo.OnError -= OnErrorHandler;
      m_socketIo.OnReconnectAttempt -= OnReconnectingHandler;
      m_socketIo.OnReconnectFailed -= OnReconnectFailedHandler;
      m_socketIo.OnPing -= OnPingHandler;
      m_socketIo.OnPong -= OnPongHandler;
      m_socketIo.OffAny(OnReceivedEventHandler);
    }

    private void OnConnectedHandler(object sender, EventArgs e)
    {
      OnConnected?.Invoke(this, e);
    }

    private void OnDisconnectedHandler(object sender, string e)
    {
      OnDisconnected?.Invoke(this, new ObjectEventArgs(e));
    }

    private void OnErrorHandler(object sender, string e)
    {
      OnError?.Invoke(this, new ObjectEventArgs(e));
    }

    private void OnReconnectingHandler(object sender, int e)
    {
      OnReconnecting?.Invoke(this, new ObjectEventArgs(e));
    }

    private void OnReconnectFailedHandler(object sender, EventArgs e)
    {
      // EventArgs.Empty is passed on as an empty string, and any other argument as its ToString
      // text.
      OnReconnectFailed?.Invoke(this, new ObjectEventArgs(e == EventArgs.Empty ? string.Empty : e?.ToString()));
    }

    private void OnReceivedEventHandler(string eventName, SocketIOResponse response)
    {
      // Each event from OnAny is reduced to its name and the UTF-8 bytes of its first value.
      var res = new Response(response?.GetValue(0).GetUtf8Memory(), eventName);
      OnReceivedEvent?.Invoke(this, new ResponseEventArgs(res));
    }

    private void OnPingHandler(object sender, EventArgs e)
    {
      OnPing?.Invoke(this, e);
    }

    private void OnPongHandler(object sender, TimeSpan pingPongDuration)
    {
      OnPong?.Invoke(this, new ObjectEventArgs(pingPongDuration));
    }

    /// <summary>
    /// Only the disposing path does work, and there is no finalizer. Repeated calls are harmless
    /// because the socket is null-checked and then cleared.
    /// </summary>
    protected virtual void Dispose(bool disposing)
    {
      if (disposing)
      {
        UninitHandlers();
        m_socketIo?.Dispose();
        m_socketIo = null;
      }
    }

    public void Dispose()
    {
      Dispose(true);
    }

    private SocketIOClient.SocketIO m_socketIo;
  }
}
