using System;

namespace Brimeto.Remoting
{
	/// <summary>
	/// Marks a remoting service and names the marshaler it uses.
	/// </summary>
	[AttributeUsage(AttributeTargets.Interface | AttributeTargets.Class, Inherited = false)]
	public sealed class RemotingServiceAttribute : Attribute
	{
		public RemotingServiceAttribute()
		{
		}

		/// <summary>
		/// The marshaler type may be an open generic; it is closed over the annotated type's
		/// generic arguments when resolved.
		/// </summary>
		public RemotingServiceAttribute(Type remotingServiceMarshalerType)
		{
			RemotingServiceMarshalerType = remotingServiceMarshalerType;
		}

		/// <summary>
		/// Null when the parameterless constructor was used, in which case the attribute-based
		/// marshaler finds no marshaler for the type.
		/// </summary>
		public Type RemotingServiceMarshalerType { get; }
	}
}
