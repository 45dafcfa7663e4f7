/*
 * Serves one service type T by creating a fresh THostFactory or TProxyFactory on each request
 * whose type is exactly T; the interface list is not consulted, and any other type, including one
 * derived from T, gets false and a null factory.
 */
using Brimeto.Remoting.Proxies;

namespace Brimeto.Remoting.CodeGeneration
{
		public class GeneratedRemotingServiceMarshaler<T, THostFactory, TProxyFactory> : IRemotingServiceMarshaler
						where THostFactory : IRemotingHostFactory, new()
						where TProxyFactory : IRemotingProxyFactory, new()
		{
				bool IRemotingServiceMarshaler.TryGetRemotingHostFactory( System.Type type, System.Type[] interfaceTypes, out IRemotingHostFactory factory )
				{
						if ( type == typeof( T ) )
						{
								factory = new THostFactory();
								return true;
						}

						factory = null;
						return false;
				}

				bool IRemotingServiceMarshaler.TryGetRemotingProxyFactory( System.Type type, System.Type[] interfaceTypes, out IRemotingProxyFactory factory )
				{
						if ( type == typeof( T ) )
						{
								factory = new TProxyFactory();
								return true;
						}

						factory = null;
						return false;
				}
		}
}
