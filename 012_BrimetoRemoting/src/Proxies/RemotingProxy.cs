using System.Diagnostics;

namespace Brimeto.Remoting.Proxies
{
	/// <summary>
	/// Represents the remote objects that live outside the remoting host (client).
	/// </summary>
	[DebuggerDisplay("{DebuggerDisplay,nq}")]
	public class RemotingProxy : RemotingObjectReference
	{
		/// <summary>
		/// The setup is kept as well as passed to the base so the service and type names stay
		/// reachable.
		/// </summary>
		public RemotingProxy(RemotingProxySetup setup)
			: base(setup)
		{
			Setup = setup;
		}

		public RemotingProxySetup Setup { get; }

		public IRemotingCore Service => Setup.Service;

		public string TypeName => Setup.TypeName;

		public string[] InterfaceNames => Setup.InterfaceNames;

		private string DebuggerDisplay => $"{nameof(RemotingProxy)} {ObjectId}, {TypeName}, {Service.ChannelName}";
	}
}
