/*
 * Client end of a named shared-memory pipe: it opens the pipe and the named client-access
 * semaphore the server created, then claims the connection by taking that semaphore, getting a
 * session id, signalling the server's new-connection event and doing the handshake. After a
 * session the caller resets the client and may call TryReconnect, which waits for the pipe to
 * reopen and repeats the same claim.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Threading;

namespace Brimeto.Remoting.IO
{
		[DebuggerDisplay("{DebuggerDisplay,nq}")]
		public sealed class PipeClient : IDisposable
		{
				public static PipeClient Connect( string name )
				{
						PipeClient client = new PipeClient( name );
						client.Prepare();
						return client;
				}

				public static bool Exists( string name )
				{
						// The server's new-connection event serves as the presence marker for the
						// service.
						if ( EventWaitHandle.TryOpenExisting( PipeNames.GetNewConnectionWaitHandleName( name ), out EventWaitHandle handle ) )
						{
								handle.Dispose();
								return true;
						}

						return false;
				}

				private PipeClient( string name )
				{
						Name = name;
						try
						{
								Pipe = MmfPipeStream.OpenExisting( PipeNames.GetPipeName( name ), false );
								ClientAccessSemaphore = Semaphore.OpenExisting( PipeNames.GetClientAccessSemaphoreName( name ) );
						}
						catch ( Exception ex )
						{
								// Either open failing means no server with this name is running.
								throw new RemotingIOException( $"Cannot connect to remoting service '{name}' because it does not exist.", ex );
						}
				}

				public string Name { get; }

				public Stream Stream => Pipe;

				public bool IsReadyToReconnect => CanReconnect && Pipe.IsOpen;

				public void Dispose()
				{
						if ( IsDisposed )
						{
								return;
						}

						IsDisposed = true;
						ClientAccessSemaphore?.Dispose();
						NewConnectionWaitHandle?.Dispose();
						Pipe?.Dispose();
						GC.SuppressFinalize( this );
				}

				public void Reset()
				{
						Pipe.Reset( false );
						CanReconnect = true;
				}

				public bool TryReconnect( int timeoutInMilliseconds = 0 )
				{
						if ( !CanReconnect )
						{
								// Reset must come first; Prepare clears the flag, so each reset
								// allows one reconnect.
								throw new RemotingException( "Cannot reconnect because this instance has not been reset." );
						}

						if ( Pipe.IsOpen )
						{
								Prepare();
								return true;
						}
						// Zero means a single check with no waiting.
						if ( timeoutInMilliseconds == 0 )
						{
								return false;
						}

						// spin if can
						for ( int i = 0; i < 1000; ++i )
						{
								Thread.Yield();
								if ( Pipe.IsOpen )
								{
										Prepare();
										return true;
								}
						}

						// wait for a while
						long endTicks = timeoutInMilliseconds >= 0 ? DateTime.UtcNow.Ticks + (long) timeoutInMilliseconds * TimeSpan.TicksPerMillisecond : long.MaxValue;
						// The deadline computed just above: with 250 ms it is now plus 2,500,000
						// ticks, and a negative timeout sets no deadline and waits until the pipe
						// opens.
						Thread.Sleep( 0 );
						while ( !Pipe.IsOpen )
						{
								if ( timeoutInMilliseconds >= 0 && DateTime.UtcNow.Ticks > endTicks )
								{
										return false;
								}
								Thread.Sleep( 1 );
						}

						Prepare();
						return true;
				}

				private void Prepare()
				{
						CanReconnect = false;
						WaitClientAccessSemaphore();
						SessionId = Pipe.GetNextSessionId();
						// The server waits on this event after releasing the semaphore, so
						// signalling only after taking the semaphore keeps it to one client per
						// server loop pass.
						NewConnectionWaitHandle.Set();
						Thread.MemoryBarrier();
						Pipe.ClientHandshake( SessionId );
				}

				private void WaitClientAccessSemaphore()
				{
						// Each 5 s timeout reopens the server's event only to check that the
						// service still exists; if that fails the wait ends with an exception
						// instead of blocking forever.
						while ( !ClientAccessSemaphore.WaitOne( ClientAccessSemaphoreWaitTimeout ) )
						{
								NewConnectionWaitHandle?.Dispose();
								try
								{
										NewConnectionWaitHandle = EventWaitHandle.OpenExisting( PipeNames.GetNewConnectionWaitHandleName( Name ) );
										NewConnectionWaitHandle.Dispose();
										NewConnectionWaitHandle = null;
								}
								catch ( Exception ex )
								{
										throw new RemotingIOException( $"Cannot connect to remoting service '{Name}' because it does not exist.", ex );
								}
						}
						try
						{
								if ( NewConnectionWaitHandle == null )
								{
										NewConnectionWaitHandle = EventWaitHandle.OpenExisting( PipeNames.GetNewConnectionWaitHandleName( Name ) );
								}
						}
						catch ( Exception ex )
						{
								// Gives the slot back so other clients are not blocked by this
								// failed attempt.
								ClientAccessSemaphore.Release();
								throw new RemotingIOException( $"Cannot connect to remoting service '{Name}' because it does not exist.", ex );
						}
				}

				private MmfPipeStream Pipe { get; }

				private EventWaitHandle NewConnectionWaitHandle { get; set; }

				private Semaphore ClientAccessSemaphore { get; }

				private bool CanReconnect { get; set; }

				private int SessionId { get; set; }

				private bool IsDisposed { get; set; }

				private string DebuggerDisplay => $"PipeClient({Name})";

				private static readonly TimeSpan ClientAccessSemaphoreWaitTimeout = TimeSpan.FromSeconds( 5 );
		}
}
