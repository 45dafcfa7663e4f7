/*
 * Immutable setup for a client proxy: passes the channel and object id to the base setup and adds
 * the core service, type name and interface names.
 */
using Brimeto.Remoting.Channels;

namespace Brimeto.Remoting.Proxies
{
	public sealed class RemotingProxySetup : RemotingObjectReferenceSetup
	{
		public RemotingProxySetup(IRemotingCore service, IClientChannel channel, RemoteObjectId objectId, string typeName, string[] interfaceNames)
			: base(channel, objectId)
		{
			Service = service;
			TypeName = typeName;
			InterfaceNames = interfaceNames;
		}

		public IRemotingCore Service { get; }

		public string TypeName { get; }

		public string[] InterfaceNames { get; }
	}
}
