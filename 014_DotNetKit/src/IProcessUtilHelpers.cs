/*
 * Declares process-id, port and launch helpers; pids and ports travel as strings.
 */
using System.Diagnostics;

namespace DotNetKit;

public interface IProcessUtilHelpers
{
    int GetCurrentProcessId();

    bool IsTsProcessRunning(string pid);

    string GetNextFreePort();

    Process Start(string fileName);
}
