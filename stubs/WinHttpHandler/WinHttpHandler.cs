// Stand-in for System.Net.Http.WinHttpHandler (WinHTTP is Windows' own HTTP/2 stack and does not
// run under Mono). Only the members the library sets. It speaks HTTP/2 without TLS (h2c with prior
// knowledge) over one TCP connection per request (Http2Connection.cs, Hpack.cs): enough for the
// endpoint probe (an HttpClient GET) and for Grpc.Net.Client, which recognises the handler by its
// type name and then uses HTTP/2 on .NET Framework. https is not supported.
using System;
using System.Collections.Generic;
using System.Net.Security;
using System.Net.Http;
using System.Security.Cryptography.X509Certificates;
using System.Threading;
using System.Threading.Tasks;

namespace System.Net.Http
{
    public class WinHttpHandler : HttpMessageHandler
    {
        private readonly HashSet<Http2Connection> _active = new HashSet<Http2Connection>();
        private bool _disposed;

        // Only meaningful for https, which the stand-in does not support.
        public Func<HttpRequestMessage, X509Certificate2, X509Chain, SslPolicyErrors, bool> ServerCertificateValidationCallback { get; set; }
        // Every request has a connection of its own anyway.
        public bool EnableMultipleHttp2Connections { get; set; }
        // Not enforced: the stand-in applies only ReceiveHeadersTimeout.
        public TimeSpan ReceiveDataTimeout { get; set; } = TimeSpan.FromSeconds(30);
        public TimeSpan ReceiveHeadersTimeout { get; set; } = TimeSpan.FromSeconds(30);
        public TimeSpan SendTimeout { get; set; } = TimeSpan.FromSeconds(30);
        public bool TcpKeepAliveEnabled { get; set; }
        public TimeSpan TcpKeepAliveTime { get; set; } = TimeSpan.FromHours(2);
        public TimeSpan TcpKeepAliveInterval { get; set; } = TimeSpan.FromSeconds(1);
        public IDictionary<string, object> Properties { get; } = new Dictionary<string, object>();

        /// <summary>Sends the request over a new h2c connection and completes once the response
        /// headers arrive; the body is then read as it comes. Connection failures throw an
        /// HttpRequestException whose inner exception is a SocketException or IOException.</summary>
        protected override Task<HttpResponseMessage> SendAsync(HttpRequestMessage request, CancellationToken cancellationToken)
        {
            if (request == null)
                throw new ArgumentNullException(nameof(request));
            Uri uri = request.RequestUri;
            if (uri == null || !uri.IsAbsoluteUri)
                throw new InvalidOperationException("The request URI must be absolute.");
            if (uri.Scheme != Uri.UriSchemeHttp)
            {
                return Task.FromException<HttpResponseMessage>(new HttpRequestException(
                    $"The WinHttpHandler stand-in speaks only HTTP/2 without TLS (http://), not {uri.Scheme}://."));
            }
            if (cancellationToken.IsCancellationRequested)
                return Task.FromCanceled<HttpResponseMessage>(cancellationToken);

            var connection = new Http2Connection(this);
            lock (_active)
            {
                if (_disposed)
                    throw new ObjectDisposedException(nameof(WinHttpHandler));
                _active.Add(connection);
            }
            return connection.SendAsync(request, cancellationToken);
        }

        internal void Remove(Http2Connection connection)
        {
            lock (_active)
                _active.Remove(connection);
        }

        // Like the real handler, disposing it aborts the requests still running through it.
        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                Http2Connection[] active;
                lock (_active)
                {
                    _disposed = true;
                    active = new Http2Connection[_active.Count];
                    _active.CopyTo(active);
                    _active.Clear();
                }
                foreach (Http2Connection connection in active)
                    connection.Abort(new ObjectDisposedException(nameof(WinHttpHandler)), true);
            }
            base.Dispose(disposing);
        }
    }
}
