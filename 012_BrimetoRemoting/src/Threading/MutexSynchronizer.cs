/*
 * Synchronizer that guards a region with a Mutex passed in by the caller. It records the caller's
 * member, file and line on each enter and exit so that GetLastContextInfo can report them. This
 * class takes ownership of the mutex and disposes it in Dispose.
 */
using System;
using System.Runtime.CompilerServices;
using System.Threading;

namespace Brimeto.Remoting.Threading
{
	/// <summary>
	/// Implements a thread synchronizer based on a mutex.
	/// </summary>
	public sealed class MutexSynchronizer : ISynchronizer
	{
		public MutexSynchronizer(Mutex mutex)
		{
			Mutex = mutex;
		}

		private Mutex Mutex { get; }

		private bool IsLocked { get; set; }

		private string LastMemberName { get; set; }

		private string LastFilePath { get; set; }

		private int LastLineNumber { get; set; }

		private string LastAction => IsLocked
			? "acquired"
			: "released";

		public void Dispose()
		{
			Mutex.Dispose();
		}

		public string GetLastContextInfo()
		{
			return $"Lock {LastAction} by {LastMemberName} in {LastFilePath}@{LastLineNumber}";
		}

		/// <summary>
		/// A null timeout waits indefinitely; on timeout nothing is recorded and false is returned,
		/// so the last context info still describes the previous holder.
		/// </summary>
		public bool TryEnterSynchronizedContext(TimeSpan? timeout = default, [CallerMemberName] string memberName = "", [CallerFilePath] string filePath = "", [CallerLineNumber] int lineNumber = 0)
		{
			if (!Mutex.WaitOne(timeout ?? Timeout.InfiniteTimeSpan))
			{
				return false;
			}

			LastMemberName = memberName;
			LastFilePath = filePath;
			LastLineNumber = lineNumber;
			IsLocked = true;
			return true;
		}

		public void ExitSynchronizedContext([CallerMemberName] string memberName = "", [CallerFilePath] string filePath = "", [CallerLineNumber] int lineNumber = 0)
		{
			LastMemberName = memberName;
			LastFilePath = filePath;
			LastLineNumber = lineNumber;
			// IsLocked is cleared before ReleaseMutex, while the current thread still owns the
			// mutex.
			IsLocked = false;
			Mutex.ReleaseMutex();
		}
	}
}
