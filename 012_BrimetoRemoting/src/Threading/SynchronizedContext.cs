/*
 * Stack-only handle to locked state; disposing it, typically through using, exits the
 * synchronizer's context.
 */
namespace Brimeto.Remoting.Threading
{
	public readonly ref struct SynchronizedContext<TState>
		where TState : class
	{
		public SynchronizedContext(ISynchronizer synchronizer, TState state)
		{
			Synchronizer = synchronizer;
			State = state;
		}

		public TState State { get; }

		private ISynchronizer Synchronizer { get; }

		public void Dispose()
		{
			Synchronizer.ExitSynchronizedContext();
		}
	}
}
