// Stand-in for System.Net.Http.WinHttpHandler (WinHTTP is Windows' own HTTP/2 stack and does not
// run under Mono). Only the members the library sets.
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
        public Func<HttpRequestMessage, X509Certificate2, X509Chain, SslPolicyErrors, bool> ServerCertificateValidationCallback { get; set; }
        public bool EnableMultipleHttp2Connections { get; set; }
        public TimeSpan ReceiveDataTimeout { get; set; } = TimeSpan.FromSeconds(30);
        public TimeSpan ReceiveHeadersTimeout { get; set; } = TimeSpan.FromSeconds(30);
        public TimeSpan SendTimeout { get; set; } = TimeSpan.FromSeconds(30);
        public bool TcpKeepAliveEnabled { get; set; }
        public TimeSpan TcpKeepAliveTime { get; set; } = TimeSpan.FromHours(2);
        public TimeSpan TcpKeepAliveInterval { get; set; } = TimeSpan.FromSeconds(1);
        public IDictionary<string, object> Properties { get; } = new Dictionary<string, object>();

        protected override Task<HttpResponseMessage> SendAsync(HttpRequestMessage request, CancellationToken cancellationToken)
        {
            throw new NotImplementedException();
        }
    }
}
