using System;
using System.IO;
using System.Text;
using System.Threading;
using Brimeto.Remoting.IO;
using Xunit;

namespace BrimetoRemoting.Tests
{
    public class PipeTests
    {
        private static string ReadBlock(Stream stream)
        {
            var buffer = new byte[64];
            var count = stream.Read(buffer, 0, buffer.Length);
            return Encoding.UTF8.GetString(buffer, 0, count);
        }

        private static void WriteText(Stream stream, string text)
        {
            var bytes = Encoding.UTF8.GetBytes(text);
            stream.Write(bytes, 0, bytes.Length);
        }

        [Fact]
        public void MessageGoesFromClientToServerAndBack()
        {
            var name = "brimeto-test-" + Guid.NewGuid().ToString("N");
            // The server thread answers each request with its text reversed.
            using (var server = PipeServer.Start(name, 64, 4, stream =>
            {
                var request = ReadBlock(stream);
                var reply = request.ToCharArray();
                Array.Reverse(reply);
                WriteText(stream, new string(reply));
            }))
            {
                Assert.True(PipeClient.Exists(name));
                using (var client = PipeClient.Connect(name))
                {
                    WriteText(client.Stream, "ping over the pipe");

                    Assert.Equal("epip eht revo gnip", ReadBlock(client.Stream));
                }
            }
        }

        [Fact]
        public void ConnectingToNoServerFails()
        {
            Assert.Throws<Brimeto.Remoting.RemotingIOException>(() => PipeClient.Connect("brimeto-none-" + Guid.NewGuid().ToString("N")));
        }

        [Fact]
        public void StartOnATakenConnectionEventFailsAndLeavesTheNameFree()
        {
            var name = "brimeto-test-" + Guid.NewGuid().ToString("N");
            // Someone else already holds the server's new-connection event ("<name>$S").
            using (new EventWaitHandle(false, EventResetMode.AutoReset, name + "$S"))
            {
                Assert.Throws<InvalidOperationException>(() => PipeServer.Start(name, 64, 4, stream => { }));
            }

            // The failed start released its pipe and event, so the name can be served now.
            using (PipeServer.Start(name, 64, 4, stream => { }))
            {
                Assert.True(PipeClient.Exists(name));
            }
        }
    }
}
