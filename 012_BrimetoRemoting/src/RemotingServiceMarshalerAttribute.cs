using System;

namespace Brimeto.Remoting
{
	/// <summary>
	/// An attribute which is used to annotate a remoting service marshaler with a type of the service. By using this attribute it is possible to do a type check between the marshaler and the remoting service (contract) it uses.
	/// </summary>
	[AttributeUsage(AttributeTargets.Class, Inherited = false)]
	public sealed class RemotingServiceMarshalerAttribute : Attribute
	{
		/// <summary>
		/// An open generic service type is closed over the contract's generic arguments before the
		/// compatibility check.
		/// </summary>
		public RemotingServiceMarshalerAttribute(Type serviceType)
		{
			ServiceType = serviceType;
		}

		/// <summary>
		/// Must be assignable to the contract type named on the service, or marshaler validation
		/// fails.
		/// </summary>
		public Type ServiceType { get; }
	}
}
