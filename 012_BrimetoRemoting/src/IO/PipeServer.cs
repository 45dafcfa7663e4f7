/*
 * Server end of the named shared-memory pipe: it creates the pipe, an auto-reset new-connection
 * event and a one-slot client-access semaphore, then runs a background thread that serves one
 * client at a time. Each loop pass releases the semaphore so one client may enter, waits for that
 * client's signal, does the handshake and runs the connection callback on the loop thread, then
 * resets the pipe for the next client.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Threading;
using System.Threading.Tasks;

namespace Brimeto.Remoting.IO
{
		[DebuggerDisplay("{DebuggerDisplay,nq}")]
		public sealed class PipeServer : IDisposable
		{
				public static readonly int PostponedServerDisposeDelayInMilliseconds = 10 * 1000;

				public static PipeServer Start( string name, int blockSize, int blockCount, Action<Stream> onConnection )
				{
						return new PipeServer( name, blockSize, blockCount, onConnection );
				}

				public void Dispose()
				{
						if ( IsDisposed )
						{
								return;
						}

						IsDisposed = true;
						// Taking the slot within 10 ms means no client is connecting; otherwise a
						// session may be running and the handles cannot be closed yet.
						bool hasLock = ClientAccessSemaphore.WaitOne( 10 );
						ServerCancellationTokenSource.Cancel();
						// Wakes the loop thread from its wait so it can see the cancellation.
						NewConnectionWaitHandle?.Set();
						if ( !hasLock )
						{
								PostponedDispose();
								return;
						}

						ServerThread.Join();
						DisposeHandles();
						GC.SuppressFinalize( this );
				}

				internal void TerminateWithoutDispose()
				{
						ServerCancellationTokenSource.Cancel();
						NewConnectionWaitHandle.Set();
						ServerThread.Join();
						// Unlike Dispose, this keeps the pipe and the semaphore open and clears
						// the pipe's shared state.
						Pipe.Reset( true );
						Pipe.TestClearSharedState();
						NewConnectionWaitHandle.Dispose();
						NewConnectionWaitHandle = null;
				}


				public string Name { get; }

				private CancellationTokenSource ServerCancellationTokenSource { get; } = new CancellationTokenSource();

				private PipeServer( string name, int blockSize, int blockCount, Action<Stream> onConnection )
				{
						Name = name;
						OnConnection = onConnection ?? throw new ArgumentNullException( nameof( onConnection ) );
						Pipe = MmfPipeStream.CreateNew( PipeNames.GetPipeName( name ), blockSize, blockCount, false );

						NewConnectionWaitHandle = new EventWaitHandle( false, EventResetMode.AutoReset, PipeNames.GetNewConnectionWaitHandleName( name ), out bool createdNew1 );
						// If the event name is already taken, another server with this name
						// exists; what was created so far is closed before throwing.
						if ( !createdNew1 )
						{
								DisposeHandles();
								throw new InvalidOperationException( $"Mutex '{PipeNames.GetNewConnectionWaitHandleName( name )}' is already created." );
						}

						// Starts at zero so no client can enter until the loop thread releases the
						// slot.
						ClientAccessSemaphore = new Semaphore( 0, 1, PipeNames.GetClientAccessSemaphoreName( name ), out bool createdNew2 );
						if ( !createdNew2 )
						{
								DisposeHandles();
								throw new InvalidOperationException( $"Semaphore '{PipeNames.GetClientAccessSemaphoreName( name )}' is already created." );
						}

						ServerThread = new Thread( MainLoop ) { Name = "rem:" + name, IsBackground = true };
						ServerThread.Start();
				}

				private MmfPipeStream Pipe { get; }

				private EventWaitHandle NewConnectionWaitHandle { get; set; }

				private Semaphore ClientAccessSemaphore { get; }

				private Action<Stream> OnConnection { get; }

				private Thread ServerThread { get; }

				private bool IsDisposed { get; set; }

				private string DebuggerDisplay => $"PipeServer({Name})";


				private void DisposeHandles()
				{
						ClientAccessSemaphore?.Dispose();
						NewConnectionWaitHandle?.Dispose();
						Pipe?.Dispose();
				}

				private void PostponedDispose()
				{
						Thread thread = ServerThread;
						// The pipe is reset now; after the 10 s delay the handles are closed only
						// if the loop thread has ended, and otherwise they stay open and a warning
						// is traced.
						Pipe.Reset( true );
						Task.Delay( PostponedServerDisposeDelayInMilliseconds ).ContinueWith( delayTask =>
						{
								if ( !thread.IsAlive )
								{
										DisposeHandles();
										return;
								}

								Trace.TraceWarning( "The main loop thread #{0} of the server {1} has not terminated itself. It may have a deadlock condition.", thread.ManagedThreadId, Name );
						} ).ConfigureAwait(false);
				}

				private void MainLoop()
				{
						CancellationToken stopToken = ServerCancellationTokenSource.Token;
						while ( !stopToken.IsCancellationRequested )
						{
								Thread.MemoryBarrier();
								ClientAccessSemaphore.Release();
								NewConnectionWaitHandle.WaitOne();

								if ( stopToken.IsCancellationRequested )
								{
										break;
								}

								try
								{
										Pipe.ServerHandshake();
										// The callback runs on this thread for the whole session,
										// so no new client is accepted until it returns.
										OnConnection( this.Pipe );
								}
								catch ( Exception exception )
								{
										Trace.TraceError( "{0} main loop exception: {1}", nameof( PipeServer ), exception );
								}
								finally
								{
										// After cancellation the pipe is left for Dispose or
										// TerminateWithoutDispose to handle.
										if ( !stopToken.IsCancellationRequested )
										{
												Pipe.Reset( false );
										}
								}
						}
				}
		}
}
