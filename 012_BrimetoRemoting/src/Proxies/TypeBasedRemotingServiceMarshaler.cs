/*
 * Binds one service interface to a host type and a proxy type, and serves as its own host and
 * proxy factory. Matching is by full type name; creation passes the setup object as the single
 * constructor argument through Activator.
 */
using System;

namespace Brimeto.Remoting.Proxies
{
    public sealed class TypeBasedRemotingServiceMarshaler : IRemotingServiceMarshaler, IRemotingHostFactory, IRemotingProxyFactory
    {
        public TypeBasedRemotingServiceMarshaler(Type serviceType, Type remotingHostType, Type remotingProxyType)
        {
            ServiceType = serviceType;
            RemotingHostType = remotingHostType;
            RemotingProxyType = remotingProxyType;

            // Only interfaces can be matched, since lookups compare against this type's name.
            if (!serviceType.IsInterface)
                throw new ArgumentException("Type '" + serviceType.FullName + "' must be an interface.", nameof(serviceType));

            // A null host or proxy type passes validation; creating that side later fails inside
            // Activator.
            if (remotingHostType != null && !typeof(RemotingHost).IsAssignableFrom(remotingHostType))
                throw new ArgumentException("Type '" + remotingHostType.FullName + "' is not derived from RemotingHost class.", nameof(remotingHostType));

            if (remotingProxyType != null && !typeof(RemotingProxy).IsAssignableFrom(remotingProxyType))
                throw new ArgumentException("Type '" + remotingProxyType.FullName + "' is not derived from RemotingProxy class.", nameof(remotingProxyType));
        }

        public Type ServiceType { get; }

        public Type RemotingHostType { get; }
        public Type RemotingProxyType { get; }

        public bool TryGetRemotingHostFactory(Type type, Type[] interfaceTypes, out IRemotingHostFactory factory)
        {
            factory = this;
            // The out factory is set even when there is no match. Types with equal full names
            // match even if they come from different assemblies, and interfaceTypes is ignored.
            return type.FullName == ServiceType.FullName;
        }

        public bool TryGetRemotingProxyFactory(Type type, Type[] interfaceTypes, out IRemotingProxyFactory factory)
        {
            factory = this;
            return type.FullName == ServiceType.FullName;
        }

        /// <summary>
        /// The result is null if the created object does not implement IRemotingHost.
        /// </summary>
        IRemotingHost IRemotingHostFactory.CreateProxy(RemotingHostSetup setup) => Activator.CreateInstance(RemotingHostType, setup) as IRemotingHost;

        /// <summary>
        /// A proxy type without a constructor taking the setup makes Activator throw.
        /// </summary>
        object IRemotingProxyFactory.CreateProxy(RemotingProxySetup setup) => Activator.CreateInstance(RemotingProxyType, setup);
    }
}
