/*
 * Starts the service's host at /srp/ on a free loopback port and gives tests an HttpClient on that
 * base address; Dispose closes the client, then the host.
 */
using System;
using System.Net;
using System.Net.Http;
using System.Net.Sockets;
using Xunit;

namespace CalneZo.Tests
{
    /// <summary>Starts the service's own OWIN host on a free local port for the tests of a class.</summary>
    public class HostFixture : IDisposable
    {
        public readonly HttpClient Client;
        readonly IDisposable host;

        public HostFixture()
        {
            // Binding port 0 lets the OS pick a free port. The listener is stopped right away so
            // the host can bind the same port.
            var l = new TcpListener(IPAddress.Loopback, 0);
            l.Start();
            int port = ((IPEndPoint)l.LocalEndpoint).Port;
            l.Stop();
            string url = "http://127.0.0.1:" + port + "/srp/";
            host = Program.StartHost(url);
            Client = new HttpClient { BaseAddress = new Uri(url) };
        }

        public void Dispose()
        {
            Client.Dispose();
            host.Dispose();
        }
    }

    /// <summary>
    /// Every class marked [Collection("host")] shares one HostFixture, so the host starts once for
    /// all of them.
    /// </summary>
    [CollectionDefinition("host")]
    public class HostCollection : ICollectionFixture<HostFixture> { }
}
