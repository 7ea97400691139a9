// Stand-in for the class Ssh of the paid Rebex.Net SSH library, with only the members that
// 002_Devicetester calls; the SSH work is done by SSH.NET (Renci.SshNet).
using System;
using System.Net;
using Renci.SshNet;

namespace Rebex.Net
{
    public class Ssh : IDisposable
    {
        string _host;
        SshClient _client;

        /// <summary>Timeout of each operation, in milliseconds.</summary>
        public int Timeout { get; set; } = 60000;

        /// <summary>Resolves the server; the SSH session itself opens at Login, as SSH.NET
        /// connects and authenticates in one step.</summary>
        public void Connect(string serverName)
        {
            Dns.GetHostAddresses(serverName);
            _host = serverName;
        }

        public void Login(string userName, string password)
        {
            if (_host == null) throw new InvalidOperationException("Not connected.");
            var info = new ConnectionInfo(_host, 22, userName, new PasswordAuthenticationMethod(userName, password));
            info.Timeout = TimeSpan.FromMilliseconds(Timeout);
            var client = new SshClient(info);
            try { client.Connect(); }
            catch { client.Dispose(); throw; }
            _client = client;
        }

        /// <summary>Runs the command and returns what it wrote (standard output, then standard error).</summary>
        public string RunCommand(string command)
        {
            if (_client == null) throw new InvalidOperationException("Not logged in.");
            using (var cmd = _client.CreateCommand(command))
            {
                cmd.CommandTimeout = TimeSpan.FromMilliseconds(Timeout);
                string output = cmd.Execute();
                return output + cmd.Error;
            }
        }

        public void Disconnect()
        {
            if (_client != null) _client.Disconnect();
        }

        public void Dispose()
        {
            if (_client != null) _client.Dispose();
            _client = null;
        }
    }
}
