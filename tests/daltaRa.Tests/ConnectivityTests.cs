using System;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using daltaRa.Connectivity;
using Xunit;

namespace daltaRa.Tests
{
    /// <summary>
    /// 035's Emailer, which the Prompt task (023) sends its message through.
    /// </summary>
    public class ConnectivityTests
    {
        [Fact]
        public void SendEmailDeliversTheMessageToTheServerTheSettingsName()
        {
            // A mail server of the test's own on this machine, named by the program's configuration
            // (system.net/mailSettings), which a domain of its own reads.
            var listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            string received = null;
            // Stopping the listener ends a wait for a client that never came.
            var server = new Thread(() => { try { received = ReceiveOneMessage(listener); } catch (SocketException) { } });
            server.Start();
            string config = Path.Combine(Path.GetTempPath(), "daltaRa.Tests." + Guid.NewGuid().ToString("N") + ".config");
            File.WriteAllText(config, "<?xml version=\"1.0\"?><configuration><system.net><mailSettings><smtp from=\"daltara@lab.example\">" +
                "<network host=\"127.0.0.1\" port=\"" + ((IPEndPoint)listener.LocalEndpoint).Port + "\" /></smtp></mailSettings></system.net></configuration>");
            var domain = AppDomain.CreateDomain("mail", null, new AppDomainSetup { ApplicationBase = AppDomain.CurrentDomain.BaseDirectory, ConfigurationFile = config });
            try
            {
                domain.DoCallBack(SendPrompt);
                Assert.True((bool)domain.GetData("sent"));
            }
            finally
            {
                AppDomain.Unload(domain);
                File.Delete(config);
                listener.Stop();
            }
            Assert.True(server.Join(10000));
            Assert.Contains("MAIL FROM:<daltara@lab.example>", received);
            Assert.Contains("RCPT TO:<operator@lab.example>", received);
            Assert.Contains("Subject: Prompt from daltaRa System", received);
            Assert.Contains("Add the reagent to rack 2", received);
        }

        private static void SendPrompt()
        {
            // As the Prompt task sends it.
            AppDomain.CurrentDomain.SetData("sent", Emailer.SendEmail("Prompt from daltaRa System", "Add the reagent to rack 2", "operator@lab.example", ""));
        }

        /// <summary>
        /// Answers one SMTP session and returns the lines the client sent.
        /// </summary>
        private static string ReceiveOneMessage(TcpListener listener)
        {
            var log = new StringBuilder();
            using (var client = listener.AcceptTcpClient())
            using (var stream = client.GetStream())
            {
                var reader = new StreamReader(stream, Encoding.ASCII);
                var writer = new StreamWriter(stream, Encoding.ASCII) { AutoFlush = true, NewLine = "\r\n" };
                writer.WriteLine("220 localhost");
                bool inData = false;
                string line;
                while ((line = reader.ReadLine()) != null)
                {
                    log.AppendLine(line);
                    if (inData)
                    {
                        if (line == ".") { inData = false; writer.WriteLine("250 OK"); }
                    }
                    else if (line.StartsWith("DATA", StringComparison.OrdinalIgnoreCase))
                    {
                        inData = true;
                        writer.WriteLine("354 End with .");
                    }
                    else if (line.StartsWith("QUIT", StringComparison.OrdinalIgnoreCase))
                    {
                        writer.WriteLine("221 Bye");
                        break;
                    }
                    else
                    {
                        writer.WriteLine("250 OK");
                    }
                }
            }
            return log.ToString();
        }
    }
}
