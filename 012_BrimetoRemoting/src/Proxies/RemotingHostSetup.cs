/*
 * Immutable holder for the core service, object id and real instance that a RemotingHost exposes
 * as its properties.
 */
namespace Brimeto.Remoting.Proxies
{
	public sealed class RemotingHostSetup
	{
		public RemotingHostSetup(IRemotingCore service, RemoteObjectId objectId, object instance)
		{
			Service = service;
			ObjectId = objectId;
			Instance = instance;
		}

		public IRemotingCore Service { get; }

		public RemoteObjectId ObjectId { get; }

		public object Instance { get; }
	}
}
