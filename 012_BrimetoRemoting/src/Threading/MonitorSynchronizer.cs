using System;
using System.Runtime.CompilerServices;
using System.Threading;

namespace Brimeto.Remoting.Threading
{
	/// <summary>
	/// Implements a simple synchronizer based on <see cref="Monitor"/> class.
	/// </summary>
	/// <remarks>
	/// The synchronizer is reentrant. Meaning that if the thread has already been synchronized then the execution is allowed to flow in the synchronized region.
	/// </remarks>
	public sealed class MonitorSynchronizer : ISynchronizer
	{
		/// <summary>
		/// Passing a shared syncRoot lets several synchronizers lock the same object; null gives a
		/// private lock.
		/// </summary>
		public MonitorSynchronizer(object syncRoot = null)
		{
			SyncRoot = syncRoot ?? new object();
		}

		private object SyncRoot { get; }

		/// <summary>
		/// Monitor.IsEntered reports only for the calling thread, so another thread reading this
		/// sees "released" while the lock is held elsewhere.
		/// </summary>
		private bool IsLocked => Monitor.IsEntered(SyncRoot);

		private string LastMemberName { get; set; }

		private string LastFilePath { get; set; }

		private int LastLineNumber { get; set; }

		private string LastAction => IsLocked
			? "acquired"
			: "released";

		public void Dispose()
		{
		}

		/// <summary>
		/// Meant for diagnostics when a lock wait times out; the caller info reflects the last
		/// enter or exit, not necessarily the current holder.
		/// </summary>
		public string GetLastContextInfo()
		{
			return $"Lock {LastAction} by {LastMemberName} in {LastFilePath}@{LastLineNumber}";
		}

		public bool TryEnterSynchronizedContext(TimeSpan? timeout = default, [CallerMemberName] string memberName = "", [CallerFilePath] string filePath = "", [CallerLineNumber] int lineNumber = 0)
		{
			// A null timeout waits forever. Reentrant: the owning thread enters again, and each
			// enter needs its own exit.
			if (!Monitor.TryEnter(SyncRoot, timeout ?? Timeout.InfiniteTimeSpan))
			{
				return false;
			}

			// Caller info is recorded only after the lock is held, so a failed attempt does not
			// overwrite it.
			LastMemberName = memberName;
			LastFilePath = filePath;
			LastLineNumber = lineNumber;
			return true;
		}

		public void ExitSynchronizedContext([CallerMemberName] string memberName = "", [CallerFilePath] string filePath = "", [CallerLineNumber] int lineNumber = 0)
		{
			// Caller info is written before Monitor.Exit, while the lock still protects these
			// fields.
			LastMemberName = memberName;
			LastFilePath = filePath;
			LastLineNumber = lineNumber;
			Monitor.Exit(SyncRoot);
		}
	}
}
