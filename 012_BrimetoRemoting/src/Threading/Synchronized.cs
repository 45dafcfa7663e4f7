/*
 * Pairs a state object with an ISynchronizer, so the state is reached only through a
 * SynchronizedContext obtained by TryEnter or Enter, whose disposal releases the lock. Caller
 * information is passed on explicitly, so the synchronizer records the original call site rather
 * than this struct's methods. Disposing this struct disposes the synchronizer.
 */
using System;
using System.IO;
using System.Runtime.CompilerServices;

namespace Brimeto.Remoting.Threading
{
	public readonly struct Synchronized<TState> : IDisposable
		where TState : class
	{
		public Synchronized(TState state, ISynchronizer synchronizer)
		{
			State = state;
			Synchronizer = synchronizer;
		}

		private TState State { get; }

		private ISynchronizer Synchronizer { get; }

		public void Dispose()
		{
			Synchronizer.Dispose();
		}

		/// <summary>
		/// Enter turns a failed wait into a TimeoutException naming the caller, the file name only
		/// and the line.
		/// </summary>
		public SynchronizedContext<TState> Enter(TimeSpan? timeout = default, [CallerMemberName] string memberName = "", [CallerFilePath] string filePath = "", [CallerLineNumber] int lineNumber = 0)
		{
			if (!TryEnter(out var context, timeout, memberName, filePath, lineNumber))
			{
				throw NewTimeoutException(memberName, filePath, lineNumber);
			}

			return context;
		}

		public bool TryEnter(out SynchronizedContext<TState> context, TimeSpan? timeout = default, [CallerMemberName] string memberName = "", [CallerFilePath] string filePath = "", [CallerLineNumber] int lineNumber = 0)
		{
			if (Synchronizer.TryEnterSynchronizedContext(timeout, memberName, filePath, lineNumber))
			{
				context = new SynchronizedContext<TState>(Synchronizer, State);
				return true;
			}

			context = default;
			return false;
		}

		private static TimeoutException NewTimeoutException(string memberName, string filePath, int lineNumber)
		{
			return new TimeoutException($"Failed to acquire mutex for {memberName} in {Path.GetFileName(filePath)}@{lineNumber}.");
		}
	}
}
