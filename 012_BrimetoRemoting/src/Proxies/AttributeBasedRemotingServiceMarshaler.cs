/*
 * Resolves the marshaler that a contract type names in its RemotingServiceAttribute and forwards
 * proxy or host factory requests to it. Both public methods call GetMarshalerType, which reads the
 * attribute, closes an open generic marshaler over the contract's type arguments and validates the
 * result. They then create a fresh marshaler instance and delegate to it. A type without the
 * attribute or without a marshaler type yields false, so other marshalers in a chain can still
 * try. A misconfigured marshaler throws InvalidOperationException instead.
 */
using System;
using System.Reflection;

namespace Brimeto.Remoting.Proxies
{
	/// <summary>
	/// Represents the built-in remoting service marshaler which is based on attributes.
	/// </summary>
	public sealed class AttributeBasedRemotingServiceMarshaler : IRemotingServiceMarshaler
	{
		/// <summary>
		/// Activator.CreateInstance needs a public parameterless constructor on the marshaler type,
		/// and a new instance is created on every call, so no marshaler state carries over between
		/// requests.
		/// </summary>
		public bool TryGetRemotingProxyFactory(Type type, Type[] interfaceTypes, out IRemotingProxyFactory factory)
		{
			var marshalerType = GetMarshalerType(type);
			if (marshalerType == null)
			{
				factory = null;
				return false;
			}

			if (!(Activator.CreateInstance(marshalerType) is IRemotingServiceMarshaler marshaler))
			{
				factory = null;
				return false;
			}

			return marshaler.TryGetRemotingProxyFactory(type, interfaceTypes, out factory);
		}

		public bool TryGetRemotingHostFactory(Type type, Type[] interfaceTypes, out IRemotingHostFactory factory)
		{
			var marshalerType = GetMarshalerType(type);
			if (marshalerType == null)
			{
				factory = null;
				return false;
			}

			if (!(Activator.CreateInstance(marshalerType) is IRemotingServiceMarshaler marshaler))
			{
				factory = null;
				return false;
			}

			return marshaler.TryGetRemotingHostFactory(type, interfaceTypes, out factory);
		}

		private static Type GetMarshalerType(Type type)
		{
			var attribute = type.GetCustomAttribute<RemotingServiceAttribute>();
			var marshalerType = attribute?.RemotingServiceMarshalerType;
			if (marshalerType == null)
			{
				return null;
			}

			// Example: contract IRepo<int> with marshaler RepoMarshaler<> becomes
			// RepoMarshaler<int>; a non-generic contract cannot supply the arguments, so this
			// throws.
			if (marshalerType.IsGenericTypeDefinition)
			{
				if (!type.IsGenericType)
				{
					throw new InvalidOperationException($"Remoting marshaler '{marshalerType.FullName}' has generic arguments that cannot be inferred from the non-generic type '{type.FullName}'.");
				}

				marshalerType = marshalerType.MakeGenericType(type.GetGenericArguments());
			}

			if (!TryValidateMarshalerType(marshalerType, type, out var errorMessage))
			{
				throw new InvalidOperationException($"Remoting marshaler validation failed on type '{type.FullName}': {errorMessage}");
			}

			return marshalerType;
		}

		/// <summary>
		/// Checks in order that the marshaler is a class, that it implements
		/// IRemotingServiceMarshaler, and, when it carries RemotingServiceMarshalerAttribute, that
		/// its service type can be assigned to the contract. The first failure sets errorMessage
		/// and stops the checks.
		/// </summary>
		private static bool TryValidateMarshalerType(Type marshalerType, Type contractType, out string errorMessage)
		{
			if (marshalerType.IsInterface)
			{
				errorMessage = $"Remoting marshaler must be a class but the type '{marshalerType.FullName}' is an interface. Please verify that the type is correct. A common mistake is to use the contract interface as parameter.";
				return false;
			}

			if (!typeof(IRemotingServiceMarshaler).IsAssignableFrom(marshalerType))
			{
				errorMessage = $"Remoting marshaler '{marshalerType.FullName}' does not implement '{typeof(IRemotingServiceMarshaler).FullName}' interface. Typically this interface is implemented automatically when the marshaler is defined as a partial class with a RemotingServiceMarshalerAttribute that specifies the type for remoting contract. The attribute requires that the project has the remoting source generator as an analyzer.";
				return false;
			}

			var attribute = marshalerType.GetCustomAttribute<RemotingServiceMarshalerAttribute>();
			if (attribute != null)
			{
				// An open service type such as IRepo<> is closed with the contract's own type
				// arguments, giving IRepo<int>, before the assignability check.
				var serviceType = attribute.ServiceType.IsGenericTypeDefinition
					? attribute.ServiceType.MakeGenericType(contractType.GetGenericArguments())
					: attribute.ServiceType;
				if (!contractType.IsAssignableFrom(serviceType))
				{
					errorMessage = $"Remoting marshaler '{marshalerType.FullName}' does not support the required contract interface '{contractType.FullName}'. The marshaler implements contract interface '{attribute.ServiceType.FullName}' that is not compatible.";
					return false;
				}
			}

			errorMessage = null;
			return true;
		}
	}
}
