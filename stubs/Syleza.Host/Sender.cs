// Stand-in for the Syleza host's IPC sender Syleza.Steel.Api.Ipc.Sender (sends a callback
// command to a running q3 job manager). Plain stand-in: it keeps each callback sent.
using System.Collections.Generic;

namespace Syleza.Steel.Api.Ipc
{
    public partial class Sender
    {
        /// <summary>Callbacks sent, as (process id, callback).</summary>
        public readonly List<KeyValuePair<int, string>> Sent = new List<KeyValuePair<int, string>>();

        public bool ExecuteCallback(int pid, string callback)
        {
            Sent.Add(new KeyValuePair<int, string>(pid, callback));
            return pid > 0;
        }
    }
}
