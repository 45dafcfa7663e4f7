/*
 * Gives each instance a named-pipe remoting endpoint that can publish objects to other processes
 * and domains, connect to them, or both. RemotingService owns an optional RemotingServer, a cache
 * of RemotingChannel clients keyed by remote name, and a weak table of proxies keyed by remote
 * object id. A client call goes through Connect to a RemotingChannel, whose NewCommand writes a
 * protocol header and picks a pipe. Ref-count and channel-reservation commands open a fresh
 * connection to the server's control pipe, while create and invoke commands reuse a pooled
 * connection to a per-client pipe that the server starts on a ReserveChannel request.
 * MarshalByRefObjectFormatter, one per channel and one per server, turns objects passed in calls
 * into tagged references on write and into proxies, delegates or local objects on read.
 */
using System;
using System.IO;
using System.Diagnostics;
using System.Collections.Generic;
using System.Collections.Concurrent;
using System.Runtime.CompilerServices;

using System.Linq;
using System.Threading;
using System.Reflection;

using Brimeto.Remoting.Channels;
using Brimeto.Remoting.Channels.Messages;
using Brimeto.Remoting.Proxies;
using Brimeto.Remoting.IO;
using Brimeto.Remoting.Threading;
using Brimeto.Remoting.Collections;

using Tekla.Technology.Serialization;
using Tekla.Technology.Serialization.IO;

namespace Brimeto.Remoting
{
    /// <summary>
    /// Provide an application level domain for publishing and connecting to remote interfaces via pipe streams.
    /// </summary>
    [DebuggerDisplay("{DebuggerDisplay,nq}")]
    public sealed class RemotingService : IRemotingCore, IDisposable
    {
        /// <summary>
        /// Guards only the lazy creation of DefaultInstance inside Default.
        /// </summary>
        private static readonly object SyncRoot = new object();

        /// <summary>
        /// Default instance of the service that is available for every application domain.
        /// The first call initializes a shared <see cref="RemotingService" /> instance, which
        /// is operational for every application domain as described by <see cref="Create(string, bool)" />.
        /// </summary>
        public static RemotingService Default
        {
            get
            {
                // Double-checked creation: the unlocked test skips the lock once an instance
                // exists, and the second test inside the lock keeps two racing first callers from
                // both creating one.
                if (DefaultInstance == null)
                {
                    lock (SyncRoot)
                    {
                        if (DefaultInstance == null)
                        {
                            DefaultInstance = Create(null, true);
                        }
                    }
                }

                return DefaultInstance;
            }
        }

        private static RemotingService DefaultInstance;
        /// <summary>
        /// Shared by every instance in the domain and advanced atomically by GetUniqueName, so two
        /// names made in the same process and domain differ at least in their last part.
        /// </summary>
        private static int DomainSpecificIdGenerator = 0;

        /// <summary>
        /// The same factory service is handed to the server and is read by channels and formatters
        /// through IRemotingCore when they build proxy and host types.
        /// </summary>
        public RemotingFactoryService RemotingFactoryService { get; } = new RemotingFactoryService(null);

        /// <summary>
        /// Null when the configuration disabled the server.
        /// </summary>
        public string ChannelName { get { return Server?.ChannelName; } }

        private RemotingServer Server { get; }

        /// <summary>
        /// Every read or write of the channel and proxy tables below goes through State.Enter()
        /// inside a using block, so the tables are touched only while that scope is held.
        /// </summary>
        private Synchronized<ProtectedState> State { get; }

        private string DebuggerDisplay { get { return "RemotingService: Server = " + (Server?.ChannelName ?? "null"); } }

        IRemotingFactoryService IRemotingCore.RemotingFactoryService { get { return RemotingFactoryService; } }

        private sealed class ProtectedState : IDisposable
        {
            /// <summary>
            /// Holds only the channels created by Connect, keyed by remote channel name. Channels
            /// that the formatter's GetChannel creates while reading references are not stored
            /// here.
            /// </summary>
            public Dictionary<string, RemotingChannel> Channels { get; } =
                new Dictionary<string, RemotingChannel>();
            /// <summary>
            /// Proxies are held weakly, so this table does not keep them alive. Entries whose
            /// targets were collected are pruned in GetOrCreateRemotingProxy.
            /// </summary>
            public Dictionary<RemoteObjectId, WeakReference<object>> Proxies { get; } =
                new Dictionary<RemoteObjectId, WeakReference<object>>();

            public void Dispose()
            {
                // Proxies are disposed before the channels they send through.
                DisposeProxies();
                DisposeChannels();
            }

            private void DisposeChannels()
            {
                foreach (var channel in this.Channels.Values)
                {
                    channel.Dispose();
                }

                this.Channels.Clear();
            }

            private void DisposeProxies()
            {
                foreach (var weakReference in this.Proxies.Values)
                {
                    // Collected proxies are skipped, and live targets that are not RemotingProxy
                    // are left as they are. The table is cleared either way.
                    if (weakReference.TryGetTarget(out var instance))
                    {
                        var remotingProxy = instance as RemotingProxy;
                        if (remotingProxy != null)
                        {
                            remotingProxy.Dispose();
                        }
                    }
                }

                this.Proxies.Clear();
            }
        }

        private RemotingService(RemotingServiceConfig config)
        {
            // With DisableServer, Server stays null. The publish methods then throw through
            // EnsureServer, and passing an object by reference in a call throws in Serialize.
            if (!config.DisableServer)
            {
                // With UseUniqueName, the pipe name gets the process, domain and counter suffix
                // from GetUniqueName. Without it, the server listens under exactly config.Name.
                var uniqueName = config.UseUniqueName ? GetUniqueName(config.Name) : config.Name;
                // The RemotingServer constructor starts listening on its control pipe at once, so
                // the name is reachable before this constructor returns.
                Server = new RemotingServer(this, uniqueName, RemotingFactoryService);
            }

            State = new Synchronized<ProtectedState>(new ProtectedState(), new MonitorSynchronizer());

            // OnAppExit is subscribed to both process exit and console cancel, so the service is
            // disposed on either. Dispose does not unsubscribe these handlers.
            if (!config.DisableAutomaticDisposeOnAppExit)
            {
                AppDomain.CurrentDomain.ProcessExit += OnAppExit;
                Console.CancelKeyPress += OnAppExit;
            }
        }

        /// <summary>
        /// Create an remoting service instance with the given name. If the
        /// name is null, use a default name.
        ///
        /// Disposing the returned instance will close the remoting channel.
        /// Before doing so, all interface proxies created from the remote
        /// object, will be disposed as well. Accessing the an interface
        /// proxy after remote channel closure is undefined and will result
        /// in either an exception or a crash.
        ///
        /// The remoting service instances can either run in client mode,
        /// server mode, or both. All instances are installed to a common
        /// registry, and recognized by name. If both a server and a client
        /// are run within the same application domain, the client part of one
        /// instance can communicate eg. with the server part of another .NET
        /// instance with the matching name.
        ///
        /// The results are undefined, unless there is precisely one call to
        /// Publish within a specified instance before calling Connect with
        /// the name of that instance.
        ///
        /// It is not safe to call Dispose and Connect concurrently.
        ///
        /// An instance may be mutated by concurrent Publish and Connect calls.
        ///
        /// The marshaling is in this version support for a subset of MarshalByRefObject
        /// interface-based remoting logic. The remote client proxies are dynamically loaded
        /// using either interfaces publicly available or sent across the application domain
        /// boundary by connected objects. The CIL instructions for the remoting proxies
        /// are run-time instances.
        /// </summary>
        public static RemotingService Create(string name, bool useUniqueName = false)
        {
            // A null name falls back to the type's full name. Without useUniqueName, a client can
            // Connect using that same plain name.
            return new RemotingService(new RemotingServiceConfig
            {
                Name = name ?? typeof(RemotingService).FullName,
                UseUniqueName = useUniqueName
            });
        }

        /// <summary>
        /// A call to configure what kind of remoting service instance you need. The instance is
        /// registered according to the name either as a client, server, or both.
        /// </summary>
        /// <seealso cref="Create(string, bool)" />
        public static RemotingService Create(RemotingServiceConfig config)
        {
            return new RemotingService(config);
        }

        /// <summary>
        /// Create an remoting service instance with the default name, made unique for
        /// the current process and application domain.
        ///
        /// Disposing the returned instance will close the remoting channel.
        /// Before doing so, all interface proxies created from the remote
        /// object, will be disposed as well.
        ///
        /// It is not safe to call Dispose and Connect concurrently.
        /// </summary>
        /// <seealso cref="Create(string, bool)" />
        public static RemotingService Create()
        {
            // Same as Create(null, true): the type's full name plus the process, domain and
            // counter suffix.
            return Create(null, true);
        }

        /// <summary>
        /// Detects whether a named remoting service instance exists, but does not join the listing.
        ///
        /// Technically a "true" return code may denote that the channel is closing and will end
        /// permanently shortly after the call.
        /// </summary>
        /// <param name="channelName">The channel name to look up.</param>
        ///
        /// <returns>
        /// The return code receives true if the channel has been registered i.e.
        /// it has not yet been forcibly terminated by either party.
        /// </returns>
        public static bool Exists(string channelName)
        {
            // Only probes the pipe name. No channel, connection or server is created.
            return PipeClient.Exists(channelName);
        }

        public static string GetUniqueName(string name)
        {
            return string.Format("{0}@{1}.{2}.{3}",
                name,
                Process.GetCurrentProcess().Id,
                AppDomain.CurrentDomain.Id,
                Interlocked.Increment(ref DomainSpecificIdGenerator));
        }

        public void Dispose()
        {
            // The server's pipes are disposed first and outside the state lock. After that,
            // proxies and then channels are disposed under the lock.
            Server?.Dispose();

            using (var state = State.Enter())
            {
                state.State.Dispose();
            }
        }

        public IRemotingChannel Connect(string channelName)
        {
            using (var state = State.Enter())
            {
                // Channels are cached by name, so repeated Connect calls with the same name return
                // the same RemotingChannel. The channel shares this service's Server, so objects
                // passed by reference in its calls are hosted here.
                if (!state.State.Channels.TryGetValue(channelName, out var channel))
                {
                    channel = new RemotingChannel(this, Server, channelName);
                    state.State.Channels.Add(channelName, channel);
                }

                return channel;
            }
        }

        public void Publish<TInterface, TInstance>() where TInstance : TInterface, new()
        {
            EnsureServer();
            // The factory builds a new TInstance for every remote CreateInstance request.
            Func<TInterface> instanceFactory = () => new TInstance();
            // PublishType stores the factory by key, so publishing again for the same interface
            // replaces the earlier factory.
            Server.PublishType<TInterface>(instanceFactory);
        }

        public void Publish<TInterface>(Func<TInterface> instanceFactory)
        {
            EnsureServer();
            Server.PublishType<TInterface>(instanceFactory);
        }

        public TInstance PublishSingleton<TInterface, TInstance>() where TInstance : TInterface, new()
        {
            EnsureServer();
            // One instance serves every client. GetRemoteObjectId maps an instance to a single id,
            // so clients that create it while it is hosted get the same remote object id.
            var instance = new TInstance();
            PublishSingleton<TInterface>(instance);
            return instance;
        }

        public void PublishSingleton<TInterface>(TInterface instance)
        {
            EnsureServer();

            // The null check comes after EnsureServer, so a service without a server throws
            // InvalidOperationException even when the instance is null.
            if (instance == null)
            {
                throw new ArgumentNullException("instance");
            }

            Func<TInterface> instanceFactory = () => instance;
            Server.PublishType<TInterface>(instanceFactory);
        }

        public void PublishByName<TInterface, TInstance>(string name) where TInstance : TInterface, new()
        {
            EnsureServer();
            // Keyed by the given name rather than the interface name, so several implementations
            // of one interface can be published under different names.
            Func<TInterface> instanceFactory = () => new TInstance();
            Server.PublishTypeByName<TInterface>(name, instanceFactory);
        }

        public void PublishByName<TInterface>(string name, Func<TInterface> instanceFactory)
        {
            EnsureServer();
            Server.PublishTypeByName<TInterface>(name, instanceFactory);
        }

        public TInstance PublishSingletonByName<TInterface, TInstance>(string name) where TInstance : TInterface, new()
        {
            EnsureServer();
            var instance = new TInstance();
            PublishSingletonByName<TInterface>(name, instance);
            return instance;
        }

        public void PublishSingletonByName<TInterface>(string name, TInterface instance)
        {
            EnsureServer();

            if (instance == null)
            {
                throw new ArgumentNullException("instance");
            }

            Func<TInterface> instanceFactory = () => instance;
            Server.PublishTypeByName<TInterface>(name, instanceFactory);
        }

        void IRemotingCore.PublishPrivateHost(IRemotingHost host)
        {
            Server.PublishPrivateHost(host);
        }

        void IRemotingCore.UnpublishPrivateHost(IRemotingHost host)
        {
            Server.UnpublishPrivateHost(host);
        }

        /// <summary>
        /// Returns the type's interfaces in reflection order. For an interface type, the type
        /// itself goes first, because GetInterfaces on an interface excludes that interface. For
        /// example, IFoo extending IBar gives [IFoo, IBar], while a class Foo implementing IFoo
        /// gives IFoo and IBar without Foo.
        /// </summary>
        Type[] IRemotingCore.CollectInterfaces(Type type)
        {
            var interfaces = type.GetInterfaces();

            if (!type.IsInterface)
            {
                return interfaces;
            }

            var result = new Type[interfaces.Length + 1];
            result[0] = type;
            interfaces.CopyTo(result, 1);

            return result;
        }

        internal void TerminateActiveServerChannelsWithoutDispose()
        {
            // Ends every reserved data pipe without disposing it. The entries stay in
            // ReservedServers, and the server's Dispose still disposes them later.
            foreach (var pipeServer in Server.ReservedServers.Values)
            {
                pipeServer.TerminateWithoutDispose();
            }
        }

        private void EnsureServer()
        {
            if (Server == null)
            {
                throw new InvalidOperationException("This remoting service instance is not allowed to run a server.");
            }
        }

        /// <summary>
        /// Serves both ProcessExit and CancelKeyPress. The cancel handler's ConsoleCancelEventArgs
        /// parameter accepts this EventArgs method through delegate contravariance.
        /// </summary>
        private void OnAppExit(object sender, EventArgs e)
        {
            Dispose();
        }

        object IRemotingCore.GetOrCreateRemotingProxy(RemoteObjectId remoteObjectId, Func<object> createProxy)
        {
            // Lookup, pruning, creation and registration all happen under one lock. Two threads
            // reading the same id therefore get the same proxy, and createProxy runs while the
            // lock is held.
            using (var state = State.Enter())
            {
                var proxies = state.State.Proxies;

                // A hit needs both an entry and a live target. An entry whose proxy was collected
                // falls through and is replaced below.
                if (proxies.TryGetValue(remoteObjectId, out var weakReference)
                    && weakReference.TryGetTarget(out var existingProxy))
                {
                    return existingProxy;
                }

                // Drop the entries whose proxies have already been collected
                var collectedEntries = proxies
                    .Where(pair => !pair.Value.TryGetTarget(out _))
                    .ToList();

                foreach (var pair in collectedEntries)
                {
                    proxies.Remove(pair.Key);
                }

                // If createProxy throws, nothing is stored for this id, but the pruned entries
                // stay removed.
                var proxy = createProxy.Invoke();
                proxies[remoteObjectId] = new WeakReference<object>(proxy);

                return proxy;
            }
        }

        bool IRemotingCore.TryGetRemotingProxy(RemoteObjectId remoteObjectId, out object instance)
        {
            // A pure lookup: it neither prunes nor creates. A collected target reports false, just
            // like a missing id.
            using (var state = State.Enter())
            {
                if (state.State.Proxies.TryGetValue(remoteObjectId, out var weakReference)
                    && weakReference.TryGetTarget(out instance))
                {
                    return true;
                }

                instance = null;
                return false;
            }
        }

        internal static class GlobalParameters
        {
            /// <summary>
            /// Read when each RemotingChannel builds its pool, so a change affects only channels
            /// created afterwards.
            /// </summary>
            public static TimeSpan ClientExpirationTime { get; set; }
                = TimeSpan.FromMinutes(1.0);
        }

        /// <summary>
        /// Reads and writes object references in call data. Instances built by the server carry no
        /// client channel, while instances built by a RemotingChannel carry that channel, which
        /// GetChannel reuses when a reference names the same remote.
        /// </summary>
        private sealed class MarshalByRefObjectFormatter : IMarshalByRefObjectFormatter
        {
            private static class Types
            {
                /// <summary>
                /// Tag bytes written before each reference. Deserialize dispatches on them, so the
                /// values must match on both ends of a pipe.
                /// </summary>
                public const byte RemotingObjectReference = 1;
                public const byte RemotingProxy = 2;
                public const byte RemotingEventDelegate = 3;
            }

            public MarshalByRefObjectFormatter(
                IRemotingCore service, RemotingServer server, IClientChannel clientChannel = null)
            {
                Service = service;
                Server = server;
                ClientChannel = clientChannel;
            }

            public IRemotingCore Service { get; }
            public RemotingServer Server { get; }
            public IRemotingFactoryService RemotingFactoryService { get { return Service.RemotingFactoryService; } }
            public IClientChannel ClientChannel { get; }

            private static bool IsMarshalByRefObject(object instance)
            {
                // True for a MarshalByRefObject, any delegate, or an instance whose runtime type
                // carries MarshalByRefObjectAttribute. A null instance gives false, because the
                // null-conditional lookup yields null.
                return instance is MarshalByRefObject
                    || instance is Delegate
                    || instance?.GetType()
                        .GetCustomAttribute(typeof(MarshalByRefObjectAttribute)) != null;
            }

            bool IMarshalByRefObjectFormatter.IsMarshalByRefObjectOrProxy(object instance)
            {
                // RemotingObjectReference values count here too, although Serialize writes them
                // through their own branch.
                return instance is RemotingObjectReference
                    || IsMarshalByRefObject(instance);
            }

            void IMarshalByRefObjectFormatter.Deserialize(IBinaryReader reader, Type interfaceType, out object instance)
            {
                // The fields after the tag are read in exactly the order the matching Serialize
                // branch writes them.
                var typeId = reader.ReadByte();

                if (typeId == Types.RemotingProxy)
                {
                    // The received object is a remoting proxy, either representing an object,
                    // event, or a delegate on another application domain
                    var remoteObjectId = RemoteObjectId.Read(reader);
                    var channelName = reader.ReadString();
                    var typeName = reader.ReadString();
                    var interfaceCount = reader.ReadInt32();

                    // A negative count is rejected before any names are read.
                    if (interfaceCount < 0)
                    {
                        throw new InvalidOperationException($"Unexpected interface count for remoting object reference: {interfaceCount}");
                    }

                    var interfaceNameList = new List<string>();

                    for (var i = 0; i < interfaceCount; i++)
                    {
                        interfaceNameList.Add(reader.ReadString());
                    }

                    var interfaceNames = interfaceNameList.ToArray();

                    // A delegate parameter is proxied as IRemotingDelegate, matching Serialize,
                    // which hosts delegates under that interface. Other targets use the declared
                    // type.
                    var marshaledType = typeof(Delegate).IsAssignableFrom(interfaceType)
                        ? typeof(IRemotingDelegate) : interfaceType;

                    // An id hosted by this domain's own server gives the real object rather than a
                    // proxy, whatever channel name came with it.
                    if (Server != null
                        && Server.TryGetRemotingHost(remoteObjectId, out IRemotingHost remotingHost))
                    {
                        // If the connection is in the same application domain, use the instance
                        // directly, even if the channel name refers to a connection towards a
                        // domain with a server operating. This optimization is entirely optional.
                        instance = remotingHost.RealObject;
                    }
                    else
                    {
                        // The unlocked lookup runs first, so the factory lambda, with its type
                        // resolution and channel creation, runs only on a miss and then under the
                        // proxy-table lock.
                        if (!Service.TryGetRemotingProxy(remoteObjectId, out instance))
                        {
                            instance = Service.GetOrCreateRemotingProxy(remoteObjectId, () =>
                            {
                                // Names that do not resolve to a loaded interface are dropped, so
                                // the proxy implements only the interfaces available in this
                                // domain.
                                var interfaceTypes = ResolveInterfaceTypes(interfaceNames);
                                var proxyFactory = RemotingFactoryService.GetRemotingProxyFactory(marshaledType, interfaceTypes);

                                // Reuses this formatter's client channel when the name matches
                                // that channel's remote. Otherwise it creates a new
                                // RemotingChannel that Connect's cache does not track.
                                var channel = GetChannel(channelName);

                                var setup = new RemotingProxySetup(Service, channel,
                                    remoteObjectId, typeName, interfaceNames);
                                var remotingProxy = proxyFactory.CreateProxy(setup);

                                return remotingProxy;
                            });
                        }
                    }
                }
                else if (typeId == Types.RemotingEventDelegate)
                {
                    // The received object is a remoting event delegate that is subscribed to an event on another application domain
                    var remoteObjectId = RemoteObjectId.Read(reader);
                    var channelName = reader.ReadString();
                    var methodToken = reader.ReadInt32();
                    // Event delegates are not cached. Each read creates a new
                    // RemotingEventDelegate bound to the resolved channel and method token.
                    var channel = GetChannel(channelName);

                    instance = new RemotingEventDelegate(channel, remoteObjectId, methodToken);
                }
                else if (typeId == Types.RemotingObjectReference)
                {
                    // The received object reference to an object outside CLR marshaling, for example
                    // a named-pipe based streams that must be shared from the remoting host, i.e.
                    // the side which ChannelName property matches the channel name passed in serialization.

                    var remoteObjectId = RemoteObjectId.Read(reader);
                    var channelName = reader.ReadString();
                    // Like event delegates, these references are rebuilt on every read and are not
                    // deduplicated through the proxy table.
                    var channel = GetChannel(channelName);

                    instance = new RemotingObjectReference(channel, remoteObjectId);
                }
                else
                {
                    throw new InvalidOperationException($"Unexpected type identifier for remoting object reference: {typeId}");
                }

                // Whatever branch ran, an IRemotingDelegate result is turned back into a real
                // delegate. A locally hosted RemotingDelegate gives its stored callback, while a
                // proxy gives a new delegate of interfaceType that forwards to the proxy.
                if (instance is IRemotingDelegate marshaledDelegate)
                {
                    // In the receiving domain, generate an kind of anonymous callback proxy that the remoting delegate uses for forward callbacks.
                    if (instance is RemotingDelegate directDelegate)
                    {
                        instance = directDelegate.Callback;
                    }
                    else if (instance is RemotingProxy proxy)
                    {
                        if (interfaceType == typeof(object))
                        {
                            // When the caller declared only object, the delegate type comes from
                            // the type name sent by the writer. That name is looked up among
                            // loaded assemblies, and interfaces are not required here.
                            interfaceType = ResolveType(proxy.TypeName, false);
                        }

                        instance = RemotingDelegate.CreateProxyDelegate(interfaceType, marshaledDelegate);
                    }
                    else
                    {
                        throw new InvalidOperationException("Unsupported type for marshaled remoting delegate: " + instance.GetType().FullName);
                    }
                }
            }

            void IMarshalByRefObjectFormatter.Serialize(IBinaryWriter writer, Type interfaceType, object instance)
            {
                // Delegates are swapped for their IRemotingDelegate form first, so every later
                // branch sees the swapped instance.
                var delegateInstance = instance as Delegate;

                if (delegateInstance != null)
                {
                    // Marshal the given delegate to compatible IRemotingDelegate representation..
                    instance = RemotingDelegateMarshaler.GetRemotingDelegate(delegateInstance);
                }

                // Branches are tried in order, so the marshal-by-reference test wins for an
                // instance that would also match a later branch. An instance matching no branch
                // writes nothing.
                if (IsMarshalByRefObject(instance))
                {
                    // An object that needs to be marshaled by reference across the app-domain
                    // boundary..
                    if (Server == null)
                    {
                        throw new InvalidOperationException($"Cannot marshal an object by reference, because this remoting service is configured to not have a server.");
                    }

                    var channelName = Server.ChannelName;
                    var instanceType = instance.GetType();
                    // A declared interface type wins over the runtime type, so the host exposes
                    // the declared contract. A parameter declared as object falls back to the
                    // runtime type.
                    var mostDetailedType = interfaceType != typeof(object) ? interfaceType : instanceType;

                    // For delegates, the name written is the declared delegate type. That lets the
                    // reader rebuild that delegate type through ResolveType, while the host itself
                    // is built for IRemotingDelegate.
                    if (instance is IRemotingDelegate)
                    {
                        // Remoting delegate instances are technically non-interfaced object instances.
                        // Ensure a proper format based on the actual delegate type while marshaling the object reference.
                        instanceType = interfaceType;
                        mostDetailedType = typeof(IRemotingDelegate);
                    }

                    // The same instance yields the same id on every call. On first use, a host is
                    // created and registered so that remote calls can reach it.
                    var remoteObjectId = Server.GetRemoteObjectId(instance, mostDetailedType, out var interfaceTypes);

                    // Layout: tag, object id, channel name, type name, interface count, then one
                    // name per interface. Deserialize reads these in the same order.
                    writer.WriteByte(Types.RemotingProxy);
                    remoteObjectId.Write(writer);
                    writer.WriteString(channelName); // Remote won't use this, except to establish
                                                     // a forward communication channel when passed
                                                     // to yet another app-domain, which should have
                                                     // own channel. Technically an optimization..
                    writer.WriteString(instanceType.FullName);
                    // The list comes from CollectInterfaces on mostDetailedType, so for an
                    // interface it starts with that interface.
                    writer.WriteInt32(interfaceTypes.Length);

                    for (int i = 0; i < interfaceTypes.Length; i++)
                    {
                        writer.WriteString(interfaceTypes[i].FullName);
                    }
                }
                else if (instance is RemotingProxy proxy)
                {
                    // Forwarding a proxy keeps the channel name of the domain that hosts the
                    // object, so the receiver talks to that domain directly rather than through
                    // this one.
                    var channelName = proxy.ChannelName;
                    var interfaceNames = proxy.InterfaceNames;
                    var remoteObjectId = proxy.ObjectId;

                    writer.WriteByte(Types.RemotingProxy);
                    remoteObjectId.Write(writer);
                    writer.WriteString(channelName);
                    writer.WriteString(proxy.TypeName);
                    writer.WriteInt32(interfaceNames.Length);

                    for (int i = 0; i < interfaceNames.Length; i++)
                    {
                        writer.WriteString(interfaceNames[i]);
                    }
                }
                else if (instance is RemotingEventDelegate eventDelegate)
                {
                    writer.WriteByte(Types.RemotingEventDelegate);
                    var remoteObjectId = eventDelegate.ObjectId;
                    remoteObjectId.Write(writer);
                    // An event delegate without its own channel name is tagged with this server's
                    // name.
                    writer.WriteString(eventDelegate.ChannelName ?? Server.ChannelName);
                    writer.WriteInt32(eventDelegate.MethodToken);
                }
                else if (instance is RemotingObjectReference objectReference)
                {
                    // Only the exact type is accepted, because the reader always rebuilds a plain
                    // RemotingObjectReference.
                    if (instance.GetType() != typeof(RemotingObjectReference))
                    {
                        throw new InvalidOperationException("Unsupported type for remoting object reference: " + instance.GetType().FullName);
                    }

                    writer.WriteByte(Types.RemotingObjectReference);
                    var remoteObjectId = objectReference.ObjectId;
                    remoteObjectId.Write(writer);
                    writer.WriteString(objectReference.ChannelName);
                }
            }

            private IClientChannel GetChannel(string channelName)
            {
                IClientChannel channel;

                // A null name or the name of this formatter's own remote reuses ClientChannel. On
                // the server formatter, ClientChannel is null, so a null name resolves to null
                // there.
                if (channelName == null || channelName == ClientChannel?.RemoteChannelName)
                {
                    channel = ClientChannel;
                }
                else
                {
                    channel = new RemotingChannel(Service, Server, channelName);
                }

                return channel;
            }

            private Type[] ResolveInterfaceTypes(string[] interfaceNames)
            {
                // Unresolvable or non-interface names are dropped without error. For example,
                // ["IFoo", "IMissing"] with only IFoo loaded gives [IFoo].
                return interfaceNames
                    .Select(item => ResolveType(item, true))
                    .Where(item => item != null)
                    .ToArray();
            }

            private Type ResolveType(string typeName, bool onlyInterface = false)
            {
                // Every loaded assembly is searched, and the first match in GetAssemblies order
                // wins. Assembly.GetType returns null for a miss, and OfType filters those out.
                IEnumerable<Type> typeCandidates = AppDomain.CurrentDomain.GetAssemblies()
                    .Select(item => item.GetType(typeName))
                    .OfType<Type>();

                if (onlyInterface)
                {
                    typeCandidates = typeCandidates.Where(item => item.IsInterface);
                }

                // Returns null when no loaded assembly has the name.
                return typeCandidates.FirstOrDefault();
            }
        }

        /// <summary>
        /// The name of the running pipe of the remote object, that can be
        /// reserved for a channel to demand instantiation.
        /// </summary>
        [DebuggerDisplay("{DebuggerDisplay,nq}")]
        public sealed class RemotingChannel : IRemotingChannel, IClientChannel, IDisposable
        {
            /// <summary>
            /// Lock-guarded state for a client channel to one remote name. Create and invoke calls
            /// borrow a pooled pipe connection, while ref-count and reservation calls open a
            /// one-shot connection to the remote's control pipe.
            /// </summary>
            private sealed class ProtectedState
            {
                public ProtectedState(RemotingChannel owner)
                {
                    Owner = owner;
                    // Idle data clients wait here. Each one that expires after
                    // ClientExpirationTime is passed to the owner's ReleaseClient, which disposes
                    // it and asks the server to drop the matching reserved pipe.
                    FreeClients = new ExpiringCollection<PipeClient>(GlobalParameters.ClientExpirationTime, Owner.ReleaseClient);
                }
                public ExpiringCollection<PipeClient> FreeClients { get; }

                private RemotingChannel Owner { get; }
            }

            /// <summary>
            /// Used as the releaser of data commands, so finishing a command returns its pipe
            /// client to the pool instead of closing it.
            /// </summary>
            private sealed class ClientReleaser : IDisposable
            {
                public ClientReleaser(RemotingChannel channel, PipeClient client)
                {
                    Channel = channel;
                    Client = client;
                }

                public RemotingChannel Channel { get; }
                public PipeClient Client { get; }

                public void Dispose()
                {
                    // The client is reset before it goes back to the pool, and it is added under
                    // the channel lock.
                    Client.Reset();

                    using (var state = Channel.State.Enter())
                    {
                        state.State.FreeClients.Add(Client);
                    }
                }
            }

            internal RemotingChannel(IRemotingCore service, RemotingServer server, string remoteChannelName)
            {
                Service = service;
                Server = server;
                RemoteChannelName = remoteChannelName;

                // The formatter gets this channel, so references in replies that name this
                // channel's remote are routed back through this channel.
                MbroFormatter = new MarshalByRefObjectFormatter(service, server, this);
                State = new Synchronized<ProtectedState>(new ProtectedState(this), new MonitorSynchronizer());
            }

            private IRemotingCore Service { get; }
            private RemotingServer Server { get; }
            private string LocalChannelName { get { return Service.ChannelName; } }
            private string RemoteChannelName { get; }
            private IRemotingFactoryService RemotingFactoryService { get { return Service.RemotingFactoryService; } }
            private MarshalByRefObjectFormatter MbroFormatter { get; }
            private Synchronized<ProtectedState> State { get; }
            private string DebuggerDisplay { get { return $"{LocalChannelName} -> {RemoteChannelName}"; } }

            string IClientChannel.LocalChannelName { get { return LocalChannelName; } }
            string IClientChannel.RemoteChannelName { get { return RemoteChannelName; } }

            public void Dispose()
            {
                // Acts only on the idle pool and only under the channel lock.
                using (var state = State.Enter())
                {
                    state.State.FreeClients.ExpireAll(true);
                }
            }

            public T CreateInstance<T>() where T : class
            {
                // Returns null if the created proxy does not implement T.
                return CreateInstance(typeof(T)) as T;
            }

            public object CreateInstance(Type interfaceType)
            {
                var typeName = interfaceType.FullName;
                var interfaceTypes = Service.CollectInterfaces(interfaceType);
                // The proxy factory is resolved before the remote call, so a type problem here
                // surfaces before the server creates anything.
                var proxyFactory = RemotingFactoryService.GetRemotingProxyFactory(interfaceType, interfaceTypes);
                var remoteObjectId = CreateInstanceCore(typeName);
                // The proxy records only the requested interface name, so forwarding it to another
                // domain carries just that one name.
                var setup = new RemotingProxySetup(Service, this, remoteObjectId, typeName, new[] { typeName });

                return proxyFactory.CreateProxy(setup);
            }

            public T CreateInstanceByName<T>(string name) where T : class
            {
                return CreateInstanceByName(typeof(T), name) as T;
            }

            public object CreateInstanceByName(Type interfaceType, string name)
            {
                var typeName = interfaceType.FullName;
                // Unlike CreateInstance, the remote object is created before the proxy factory is
                // resolved.
                var remoteObjectId = CreateInstanceByNameCore(name);
                var interfaceTypes = Service.CollectInterfaces(interfaceType);
                var proxyFactory = RemotingFactoryService.GetRemotingProxyFactory(interfaceType, interfaceTypes);
                var setup = new RemotingProxySetup(Service, this, remoteObjectId, typeName, new[] { typeName });

                return proxyFactory.CreateProxy(setup);
            }

            private RemoteObjectId CreateInstanceCore(string typeName)
            {
                // Routed through the IClientChannel implementation, which opens a data command.
                return ((IClientChannel)this).CreateInstance(typeName);
            }

            private RemoteObjectId CreateInstanceByNameCore(string name)
            {
                return ((IClientChannel)this).CreateInstanceByName(name);
            }

            private bool IsRemoteAlive()
            {
                // Only probes whether the remote control pipe exists.
                return PipeClient.Exists(RemoteChannelName);
            }

            private IRemoteConnection NewCommand(CommandType commandType)
            {
                PipeClient stream;
                IDisposable releaser;

                // Control commands open a fresh connection to the remote's main pipe, which is
                // closed when the connection is disposed. Data commands borrow a pooled or newly
                // reserved client.
                if (IsControlCommand(commandType))
                {
                    stream = PipeClient.Connect(RemoteChannelName);
                    releaser = stream;
                }
                else
                {
                    stream = GetAvailableClient();
                    releaser = new ClientReleaser(this, stream);
                }

                var connection = new RemoteConnection(stream.Stream, releaser, MbroFormatter);

                // The server reads the version and then the command number in this order, and it
                // rejects any other version.
                connection.Serialize(RemotingServer.ProtocolVersion);
                connection.Serialize((int)commandType);

                return connection;
            }

            private bool IsControlCommand(CommandType commandType)
            {
                // The split must match the server. Control commands are handled by
                // OnControlConnection on the main pipe, and data commands by OnDataConnection on
                // reserved pipes. Unknown values throw.
                switch (commandType)
                {
                    case CommandType.CreateInstance:
                    case CommandType.CreateInstanceByName:
                    case CommandType.InvokeMember:
                        return false;

                    case CommandType.DecrementRefCount:
                    case CommandType.IncrementRefCount:
                    case CommandType.ReserveChannel:
                    case CommandType.ReleaseChannel:
                        return true;

                    default:
                        throw new NotSupportedException($"Unexpected command type '{commandType}'");
                }
            }

            private PipeClient GetAvailableClient()
            {
                // Each pooled client gets a reconnect attempt of up to
                // ClientReconnectTimeoutInMilliseconds. Clients that fail are released, which also
                // tells the server to drop their pipe, and the loop tries the next one. An empty
                // pool falls through to a new reservation.
                while (TryTakeClientFromPool(out var client))
                {
                    if (client.TryReconnect(ClientReconnectTimeoutInMilliseconds))
                    {
                        return client;
                    }
                    else
                    {
                        ReleaseClient(client);
                    }
                }

                return ReserveNewClient();
            }

            private PipeClient ReserveNewClient()
            {
                // Reservation is itself a control command, so it does not recurse into
                // GetAvailableClient. The server answers with the name of a pipe it started for
                // this client, and the client then connects to it.
                using (var connection = NewCommand(CommandType.ReserveChannel))
                {
                    ReserveChannelRequest.Serialize(connection);
                    ReserveChannelResponse.Deserialize(connection, out var reservedChannelName);

                    // The new client enters the pool only when the command that borrowed it is
                    // disposed through ClientReleaser.
                    return PipeClient.Connect(reservedChannelName);
                }
            }

            private void ReleaseClient(PipeClient client)
            {
                // The local end is disposed first. The server-side pipe is released only if the
                // remote still exists.
                client.Dispose();

                if (IsRemoteAlive())
                {
                    // The server process stream is not closed, so demand additional
                    // psuedo-dispose on the server-end channel itself..
                    try
                    {
                        // The ReleaseChannel command names the pipe, so the server can remove and
                        // dispose its reserved server with that name.
                        using (var connection = NewCommand(CommandType.ReleaseChannel))
                        {
                            ReleaseChannelCommand.Serialize(connection, client.Name);
                        }
                    }
                    catch (Exception e)
                    {
                        // Failures are traced rather than thrown, because this runs from pool
                        // expiry and from the reconnect loop in GetAvailableClient.
                        System.Diagnostics.Trace.TraceError("Brimeto.Remoting: Failed to release expired channel: {0}", e);
                    }
                }
            }

            private static readonly int ClientReconnectTimeoutInMilliseconds = 10;

            /// <summary>
            /// Kept static so TryTake gets the same predicate instance on every call.
            /// </summary>
            private static readonly Predicate<PipeClient> IsClientReadyToReconnect
                = (PipeClient client) => { return client.IsReadyToReconnect; };

            private bool TryTakeClientFromPool(out PipeClient client)
            {
                using (var state = State.Enter())
                {
                    // Clients that report they are ready to reconnect are preferred. Otherwise any
                    // pooled client is taken.
                    return state.State.FreeClients.TryTake(IsClientReadyToReconnect, out client)
                        || state.State.FreeClients.TryTake(out client);
                }
            }

            RemoteObjectId IClientChannel.CreateInstance(string typeName)
            {
                using (var connection = NewCommand(CommandType.CreateInstance))
                {
                    CreateInstanceRequest.Serialize(connection, typeName);
                    // The reply carries the server's id for the new object. Server errors are
                    // written in the same reply format by the server's error callback.
                    CreateInstanceResponse.Deserialize(connection, out var remoteObjectId);

                    return remoteObjectId;
                }
            }

            RemoteObjectId IClientChannel.CreateInstanceByName(string name)
            {
                using (var connection = NewCommand(CommandType.CreateInstanceByName))
                {
                    CreateInstanceRequest.Serialize(connection, name);
                    CreateInstanceResponse.Deserialize(connection, out var remoteObjectId);

                    return remoteObjectId;
                }
            }

            void IClientChannel.DecrementRefCount(RemoteObjectId objectId)
            {
                // An empty id is rejected before any pipe is opened.
                if (objectId.IsEmpty)
                {
                    throw new ArgumentException("Cannot decrement ref count for an empty remote object id.");
                }

                // Skipped when the remote pipe no longer exists, so dropping a proxy after the
                // remote has gone does not fail here. IncrementRefCount has no such check.
                if (IsRemoteAlive())
                {
                    using (var command = NewCommand(CommandType.DecrementRefCount))
                    {
                        DecrementRefCountCommand.Serialize(command, objectId);
                    }
                }
            }

            void IClientChannel.IncrementRefCount(RemoteObjectId objectId)
            {
                if (objectId.IsEmpty)
                {
                    throw new ArgumentException("Cannot increment ref count for an empty remote object id.");
                }

                using (var command = NewCommand(CommandType.IncrementRefCount))
                {
                    IncrementRefCountCommand.Serialize(command, objectId);
                }
            }

            IRemoteConnection IClientChannel.NewCommand(CommandType commandType)
            {
                return NewCommand(commandType);
            }
        }

        /// <summary>
        /// Provides remoting server endpoint for our service instances that need to
        /// handle demands for creating new MarshalByRefObject instances. The instances
        /// are kept alive within the application domain until last client proxy drops its
        /// reference.
        /// </summary>
        [DebuggerDisplay("{DebuggerDisplay,nq}")]
        internal sealed class RemotingServer : IDisposable
        {
            /// <summary>
            /// Version sent as the first value of every command and checked by both connection
            /// handlers. The server accepts control commands on its named pipe and data commands on
            /// per-client reserved pipes, and it maps each hosted object to an id in both
            /// directions.
            /// </summary>
            internal static readonly int ProtocolVersion = 1;
            private enum KeyType { TypeName, Name }

            /// <summary>
            /// Separates type-name publications from name publications, so a name "X" and a type
            /// named "X" never collide.
            /// </summary>
            private readonly struct Key : IEquatable<Key>
            {
                public Key(KeyType keyType, string value)
                {
                    KeyType = keyType;
                    Value = value;
                }

                public KeyType KeyType { get; }
                public string Value { get; }

                public static Key ForName(string name)
                {
                    return new Key(KeyType.Name, name);
                }

                public static Key ForTypeName(Type type)
                {
                    return ForTypeName(type.FullName);
                }

                public static Key ForTypeName(string typeName)
                {
                    return new Key(KeyType.TypeName, typeName);
                }

                public override int GetHashCode()
                {
                    // The value hash is xored with the kind. For example, the same string under
                    // TypeName and under Name gives hashes that differ in the lowest bit, and
                    // Equals also compares the kind.
                    return this.Value.GetHashCode() ^ (int)this.KeyType;
                }

                public override bool Equals(object obj)
                {
                    if (obj is Key key)
                    {
                        return Equals(key);
                    }

                    return false;
                }

                public bool Equals(Key other)
                {
                    return this.KeyType == other.KeyType
                        && this.Value == other.Value;
                }

                public override string ToString()
                {
                    return $"{this.KeyType} = {this.Value}";
                }
            }

            /// <summary>
            /// Holds request delegates built once in the constructor and reused by every handler
            /// through TryCatchThrow.
            /// </summary>
            private readonly struct ActionStore
            {
                public ActionStore(RemotingServer owner)
                {
                    CreateInstance = owner.CreateInstance;
                    CreateReservedServer = owner.CreateReservedServer;
                    GetRemotingHost = owner.GetRemotingHost;
                    // Each error callback writes a normal-shaped reply carrying the exception (an
                    // empty id, a zero header or a null name), so the client gets an answer before
                    // the server rethrows.
                    OnCreateInstanceException = (e, c) =>
                        CreateInstanceResponse.Serialize(c, RemoteObjectId.Empty, e);
                    OnInvokeMemberException = (e, c) =>
                        InvokeMemberResponse.SerializeHeader(c, 0, e);
                    OnReserveChannelException = (e, c) =>
                        ReserveChannelResponse.Serialize(c, null, e);
                }

                public Func<Key, RemoteObjectId> CreateInstance { get; }
                public Func<PipeServer> CreateReservedServer { get; }
                public Func<RemoteObjectId, IRemotingHost> GetRemotingHost { get; }
                public Action<Exception, IRemoteConnection> OnCreateInstanceException { get; }
                public Action<Exception, IRemoteConnection> OnInvokeMemberException { get; }
                public Action<Exception, IRemoteConnection> OnReserveChannelException { get; }
            }

            public RemotingServer(
                IRemotingCore service, string channelName, IRemotingFactoryService remotingFactoryService)
            {
                Service = service;
                ChannelName = channelName;
                RemotingFactoryService = remotingFactoryService;
                MbroFormatter = new MarshalByRefObjectFormatter(Service, this);
                Actions = new ActionStore(this);

                // OnRemoteHostDestruction is given to the ref counter as its callback and removes
                // a host from both id tables.
                RemotingHostRefCounts = new RefCount<RemoteObjectId, object>(null, OnRemoteHostDestruction);
                // The control pipe listens on the service's channel name, and each accepted
                // connection is handled by OnControlConnection.
                ControlServer = PipeServer.Start(ChannelName, 256, 32, OnControlConnection);
            }

            public IRemotingCore Service { get; }
            public string ChannelName { get; }
            private IRemotingFactoryService RemotingFactoryService { get; }

            private PipeServer ControlServer { get; }
            /// <summary>
            /// Reserved data pipes keyed by pipe name. Create and release change the dictionary
            /// under a lock on the dictionary itself.
            /// </summary>
            internal Dictionary<string, PipeServer> ReservedServers { get; } = new Dictionary<string, PipeServer>();

            private RefCount<RemoteObjectId, object> RemotingHostRefCounts { get; }
            private RemotingService.MarshalByRefObjectFormatter MbroFormatter { get; }

            /// <summary>
            /// All published types on this server (using any interface type or name available on a shared contract assembly
            /// of this and remote client .NET application).
            /// </summary>
            ConcurrentDictionary<Key, PublishedType> PublishedTypes { get; }
                = new ConcurrentDictionary<Key, PublishedType>();

            /// <summary>
            /// All the objects that are currently active as hosts in the server-end state.
            /// </summary>
            ConcurrentDictionary<RemoteObjectId, IRemotingHost> RemotingHostsById { get; }
                = new ConcurrentDictionary<RemoteObjectId, IRemotingHost>();

            /// <summary>
            /// The reverse map keeps each hosted instance tied to a single id.
            /// </summary>
            ConcurrentDictionary<object, RemoteObjectId> RemoteObjectIdsByInstance { get; }
                = new ConcurrentDictionary<object, RemoteObjectId>();

            /// <summary>
            /// Keeps the last 128 released ids only so GetRemotingHost can say the object was
            /// released recently.
            /// </summary>
            HistoryBuffer<RemoteObjectId> RecentlyReleasedHosts { get; }
                = new HistoryBuffer<RemoteObjectId>(128);

            private ActionStore Actions { get; }
            private string DebuggerDisplay { get { return $"RemotingServer: {ChannelName}"; } }
            /// <summary>
            /// Makes the two-table updates in GetRemoteObjectId and OnRemoteHostDestruction happen
            /// as one step with respect to each other.
            /// </summary>
            private object CollectionModificationSyncRoot { get; }
                = new object();

            public void Dispose()
            {
                // The control pipe is closed before the reserved data pipes.
                ControlServer?.Dispose();

                foreach (var channel in ReservedServers.Values)
                {
                    channel.Dispose();
                }

                ReservedServers.Clear();
            }

            public bool TryGetRemotingHost(RemoteObjectId objectId, out IRemotingHost host)
            {
                return RemotingHostsById.TryGetValue(objectId, out host);
            }

            public IRemotingHost GetRemotingHost(RemoteObjectId objectId)
            {
                // A missing id throws. The message says whether the id is among the recently
                // released ones.
                if (!RemotingHostsById.TryGetValue(objectId, out IRemotingHost host))
                {
                    if (RecentlyReleasedHosts.Contains(objectId))
                    {
                        throw new InvalidOperationException($"Cannot find remote object with id {objectId}, because it has been released recently.");
                    }
                    else
                    {
                        throw new InvalidOperationException($"Cannot find remote object with id {objectId}.");
                    }
                }

                return host;
            }

            public void PublishType<TInterface>(Func<TInterface> instanceFactory)
            {
                var publishedType = new PublishedType<TInterface>(typeof(TInterface).Name, instanceFactory);
                // The key uses the interface's full name, taken from the base constructor, which
                // matches the full name that RemotingChannel.CreateInstance sends. The short name
                // passed here only becomes PublishedName.
                PublishedTypes[Key.ForTypeName(publishedType.TypeName)] = publishedType;
            }

            public void PublishTypeByName<TInterface>(string name, Func<TInterface> instanceFactory)
            {
                if (name == null)
                {
                    throw new ArgumentNullException("name");
                }

                var publishedType = new PublishedType<TInterface>(name, instanceFactory);
                // A null name is rejected before it can reach Key's hash code.
                PublishedTypes[Key.ForName(name)] = publishedType;
            }

            internal void PublishPrivateHost(IRemotingHost remotingHost)
            {
                if (remotingHost == null)
                {
                    throw new ArgumentNullException("remotingHost");
                }

                // The host is registered under its own id, and its count starts with this
                // increment. It stays hosted until UnpublishPrivateHost decrements it.
                RemotingHostsById[remotingHost.ObjectId] = remotingHost;
                RemotingHostRefCounts.Increment(remotingHost.ObjectId);
            }

            internal void UnpublishPrivateHost(IRemotingHost remotingHost)
            {
                if (remotingHost == null)
                {
                    throw new ArgumentNullException("remotingHost");
                }

                RemotingHostRefCounts.Decrement(remotingHost.ObjectId);
            }

            internal RemoteObjectId GetRemoteObjectId(object instance, Type type, out Type[] interfaceTypes)
            {
                // The interface list is computed on every call, even when the instance already has
                // an id.
                interfaceTypes = Service.CollectInterfaces(type);

                if (!RemoteObjectIdsByInstance.TryGetValue(instance, out RemoteObjectId remoteObjectId))
                {
                    // On a miss, a new id and host are created before the lock, so two threads
                    // racing on one instance can both reach this point.
                    remoteObjectId = RemoteObjectId.Create();

                    var factory = RemotingFactoryService.GetRemotingHostFactory(type, interfaceTypes);
                    var setup = new RemotingHostSetup(Service, remoteObjectId, instance);
                    var proxy = factory.CreateProxy(setup);

                    RemotingHostsById[remoteObjectId] = proxy;

                    // The purpose is to avoid having a same instance mapped to two or more ids..
                    lock (CollectionModificationSyncRoot)
                    {
                        // Only one thread wins TryAdd. A loser removes its own host and returns
                        // the winner's id instead, so each instance ends with one id and one host.
                        if (!RemoteObjectIdsByInstance.TryAdd(instance, remoteObjectId))
                        {
                            RemotingHostsById.TryRemove(remoteObjectId, out IRemotingHost removhost);

                            if (!RemoteObjectIdsByInstance.TryGetValue(instance, out remoteObjectId))
                            {
                                throw new InvalidOperationException(
                                    $"The collection has been modified unexpectedly.");
                            }
                        }
                    }
                }

                return remoteObjectId;
            }

            private static TResult TryCatchThrow<T, TResult, TContext>(
                Func<T, TResult> action, T value, Action<Exception, TContext> onException, TContext context)
            {
                try
                {
                    return action.Invoke(value);
                }
                catch (Exception e)
                {
                    onException.Invoke(e, context);
                    throw;
                }
            }

            private static TResult TryCatchThrow<TResult, TContext>(
                Func<TResult> action, Action<Exception, TContext> onException, TContext context)
            {
                try
                {
                    return action.Invoke();
                }
                catch (Exception e)
                {
                    onException.Invoke(e, context);
                    throw;
                }
            }

            private void OnControlConnection(Stream stream)
            {
                // Each connection carries one command. The connection has no releaser and is
                // disposed when the command finishes.
                using (var connection = new RemoteConnection(stream, null, MbroFormatter))
                {
                    connection.Deserialize(out int protocolVersion);

                    if (protocolVersion != ProtocolVersion)
                    {
                        throw new RemotingException($"Unsupported version {protocolVersion} in remoting data structure. Version {ProtocolVersion} is required.");
                    }

                    connection.Deserialize(out int commandValue);

                    var command = (CommandType)commandValue;

                    switch (command)
                    {
                        case CommandType.DecrementRefCount:
                            HandleDecrementRefCount(connection);
                            break;
                        case CommandType.IncrementRefCount:
                            HandleIncrementRefCount(connection);
                            break;
                        case CommandType.ReserveChannel:
                            HandleReserveChannel(connection);
                            break;
                        case CommandType.ReleaseChannel:
                            HandleReleaseChannel(connection);
                            break;
                        default:
                            // Data commands arriving on the control pipe end up here and throw.
                            throw new RemotingException($"Unsupported command type: {command}");
                    }
                }
            }

            private void OnDataConnection(Stream stream)
            {
                // Reserved pipes carry create and invoke commands, one per connection. The client
                // keeps the pipe and reconnects to it for later commands.
                using (var connection = new RemoteConnection(stream, null, MbroFormatter))
                {
                    connection.Deserialize(out int protocolVersion);

                    if (protocolVersion != ProtocolVersion)
                    {
                        throw new RemotingException($"Unsupported version {protocolVersion} in remoting data structure. Version {ProtocolVersion} is required.");
                    }

                    connection.Deserialize(out int commandValue);

                    var command = (CommandType)commandValue;

                    switch (command)
                    {
                        case CommandType.CreateInstance:
                            HandleCreateInstance(connection);
                            break;
                        case CommandType.CreateInstanceByName:
                            HandleCreateInstanceByName(connection);
                            break;
                        case CommandType.InvokeMember:
                            HandleInvokeMember(connection);
                            break;
                        default:
                            throw new RemotingException($"Unsupported command type: {command}");
                    }
                }
            }

            private void HandleCreateInstance(IRemoteConnection c)
            {
                CreateInstanceRequest.Deserialize(c, out string typeName);
                // An unpublished name makes CreateInstance throw, and the error callback then
                // sends an empty id with the exception.
                var remoteObjectId = TryCatchThrow(Actions.CreateInstance,
                        Key.ForTypeName(typeName), Actions.OnCreateInstanceException, c);
                CreateInstanceResponse.Serialize(c, remoteObjectId);
            }

            private void HandleCreateInstanceByName(IRemoteConnection c)
            {
                CreateInstanceRequest.Deserialize(c, out string name);
                var remoteObjectId = TryCatchThrow(Actions.CreateInstance,
                        Key.ForName(name), Actions.OnCreateInstanceException, c);
                CreateInstanceResponse.Serialize(c, remoteObjectId);
            }

            private void HandleInvokeMember(IRemoteConnection c)
            {
                // The server routes the calls to hosted objects via their object id tokens.
                InvokeMemberRequest.DeserializeHeader(c, out var remoteObjectId, out var methodToken, out string memberName);
                // An unknown id gets an error header in reply before the exception propagates.
                var host = TryCatchThrow(Actions.GetRemotingHost, remoteObjectId, Actions.OnInvokeMemberException, c);

                if (methodToken == 0) // methodToken is 0 if memberName is not null
                {
                    try
                    {
                        // Name resolution failures are reported to the client the same way as a
                        // missing host.
                        methodToken = host.ResolveMemberToken(memberName);
                    }
                    catch (Exception e)
                    {
                        // Commit a response back..
                        InvokeMemberResponse.SerializeHeader(c, 0, e);
                        throw;
                    }
                }

                // The host reads the arguments and writes the reply itself on the same connection.
                host.InvokeMember(c, methodToken);
            }

            private void HandleDecrementRefCount(IRemoteConnection c)
            {
                // The client is losing a reference to a remote object. All the client instances
                // can be remote and they all should have access to do this. Local object don't
                // count, since the object that is not used locally, and has no published references
                // in the local domain, does not constitute the client to keep the remote object
                // alive..
                DecrementRefCountCommand.Deserialize(c, out var remoteObjectId);
                // Ids are taken from the wire as they come. When a count reaches its end,
                // OnRemoteHostDestruction removes the host.
                RemotingHostRefCounts.Decrement(remoteObjectId);
            }

            private void HandleIncrementRefCount(IRemoteConnection c)
            {
                IncrementRefCountCommand.Deserialize(c, out var remoteObjectId);
                RemotingHostRefCounts.Increment(remoteObjectId);
            }

            private void HandleReserveChannel(IRemoteConnection c)
            {
                ReserveChannelRequest.Deserialize(c);
                // The command is to reserve a named pipe instance unique to the
                // client connection, both performance wise, but also because while
                // the bridging is going on, the client end is setting up the remote
                // channel objects in its end.
                var pipeServer = TryCatchThrow(
                    Actions.CreateReservedServer, Actions.OnReserveChannelException, c);

                ReserveChannelResponse.Serialize(c, pipeServer.Name); // Provide the channel name for the client
            }

            private void HandleReleaseChannel(IRemoteConnection c)
            {
                ReleaseChannelCommand.Deserialize(c, out var name);
                PipeServer reservedServer;

                lock (ReservedServers)
                {
                    // An unknown name, for example from a second release of the same pipe, is
                    // traced and ignored.
                    if (!ReservedServers.TryGetValue(name, out reservedServer))
                    {
                        Trace.TraceError("Brimeto.Remoting: Server cannot release non-existent channel '{0}'.", name);
                        return;
                    }

                    ReservedServers.Remove(name);
                }

                // Disposal happens outside the lock, after the entry is already gone.
                reservedServer.Dispose();
            }

            private PipeServer CreateReservedServer()
            {
                // Each reserved pipe gets a random GUID name. It is registered before the name is
                // returned, so a later ReleaseChannel can find it.
                var pipeServer = PipeServer.Start(RemotingGuid.NewGuid().ToString(), 1024, 32, OnDataConnection);
                lock (this.ReservedServers)
                {
                    this.ReservedServers.Add(pipeServer.Name, pipeServer);
                }

                return pipeServer;
            }

            /// <summary>
            /// A published factory together with its interface. TypeName is always the interface's
            /// full name, whatever name was given at publication.
            /// </summary>
            private abstract class PublishedType
            {
                public abstract object CreateInstance();

                public PublishedType(string name, Type interfaceType)
                {
                    PublishedName = name;
                    TypeName = interfaceType.FullName;
                    InterfaceType = interfaceType;
                }

                public PublishedType(Type interfaceType)
                {
                    TypeName = interfaceType.FullName;
                    InterfaceType = interfaceType;
                }

                public string PublishedName { get; }
                public string TypeName { get; }
                public Type InterfaceType { get; }
            }

            // Used for published types
            private sealed class PublishedType<T> : PublishedType
            {
                public PublishedType(string name, Func<T> instanceFactory) : base(name, typeof(T))
                {
                    InstanceFactory = instanceFactory;
                }

                public Func<T> InstanceFactory { get; }

                public override object CreateInstance()
                {
                    return InstanceFactory.Invoke();
                }
            }

            private RemoteObjectId CreateInstance(Key key)
            {
                // An unpublished key throws, and the handler turns that into an error reply.
                if (!PublishedTypes.TryGetValue(key, out var type))
                {
                    throw new InvalidOperationException($"No published type for {key}.");
                }

                // The factory runs on every request. Singleton factories return the same object,
                // so GetRemoteObjectId hands back the same id while that object is hosted.
                var instance = type.CreateInstance();
                return GetRemoteObjectId(instance, type.InterfaceType, out var _);
            }

            private void OnRemoteHostDestruction(RemoteObjectId id, object context)
            {
                // Removes the host, records its id as recently released, and removes the reverse
                // mapping, all under the same lock that GetRemoteObjectId uses.
                lock (CollectionModificationSyncRoot)
                {
                    var isHostRemoved = RemotingHostsById.TryRemove(id, out var host);
                    var isInstanceRemoved = false;

                    if (isHostRemoved)
                    {
                        RecentlyReleasedHosts.Add(id);
                        // A host without a real object counts as fully removed, since it has no
                        // reverse entry.
                        isInstanceRemoved = (host.RealObject == null
                            || RemoteObjectIdsByInstance.TryRemove(host.RealObject, out var _));
                    }

                    // Throws when the host was already gone or its instance had no reverse entry.
                    // The message reports both flags.
                    if (isInstanceRemoved == false)
                    {
                        throw new InvalidOperationException($"Cannot remove object {id} (IsHostReleased = {isHostRemoved}, IsInstanceReleased = {isInstanceRemoved})");
                    }
                }
            }
        }
    }
}
