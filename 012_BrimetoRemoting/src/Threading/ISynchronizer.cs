using System;
using System.Runtime.CompilerServices;

namespace Brimeto.Remoting.Threading
{
	/// <summary>
	/// A lock that remembers where it was last entered or left (MonitorSynchronizer, MutexSynchronizer).
	/// </summary>
	public interface ISynchronizer : IDisposable
	{
		string GetLastContextInfo();

		bool TryEnterSynchronizedContext(TimeSpan? timeout = default, [CallerMemberName] string memberName = "", [CallerFilePath] string filePath = "", [CallerLineNumber] int lineNumber = 0);

		void ExitSynchronizedContext([CallerMemberName] string memberName = "", [CallerFilePath] string filePath = "", [CallerLineNumber] int lineNumber = 0);
	}
}
