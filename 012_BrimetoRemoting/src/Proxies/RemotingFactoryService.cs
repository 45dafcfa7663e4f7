/*
 * Finds and caches the proxy and host factories for sets of interface types. Marshalers are held
 * in an array that is replaced, never changed in place, through a compare-and-swap loop, so
 * creation code reads a consistent snapshot without locking. A lookup first checks the concurrent
 * cache, then checks again under SyncRoot and asks each marshaler in order until one returns a
 * factory. Cached factories stay in place when the marshaler list changes later; only keys not yet
 * cached see the new list.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using System.Threading;

namespace Brimeto.Remoting.Proxies
{
	public class RemotingFactoryService : IRemotingFactoryService
	{
		private readonly object SyncRoot = new object();

		/// <summary>
		/// Represents the default set of remoting marshalers.
		/// </summary>
		/// <remarks>
		/// This the default set of remoting marshalers to be used. It can be modified, which will affect all new instances (not just this instance) created after the change. By default it holds a single instance of <see cref="AttributeBasedRemotingServiceMarshaler"/>.
		/// </remarks>
		public static ICollection<IRemotingServiceMarshaler> DefaultMarshalers { get; } = new List<IRemotingServiceMarshaler>() { new AttributeBasedRemotingServiceMarshaler() };

		private ConcurrentDictionary<FactoryKey, IRemotingHostFactory> HostFactories { get; } = new ConcurrentDictionary<FactoryKey, IRemotingHostFactory>();

		private ConcurrentDictionary<FactoryKey, IRemotingProxyFactory> ProxyFactories { get; } = new ConcurrentDictionary<FactoryKey, IRemotingProxyFactory>();

		private IRemotingServiceMarshaler[] _marshalers;

		/// <summary>
		/// The defaults are copied into an array here, so later edits to DefaultMarshalers do not
		/// reach this instance.
		/// </summary>
		public RemotingFactoryService(IEnumerable<IRemotingServiceMarshaler> marshalers = null)
		{
			_marshalers = (marshalers ?? DefaultMarshalers).ToArray();
		}

		/// <summary>
		/// Appended marshalers are tried last; InsertMarshaler puts one first so that it takes
		/// precedence.
		/// </summary>
		public void AddMarshaler(IRemotingServiceMarshaler marshaler)
		{
			UpdateMarshalers(existingMarshalers =>
			{
				var updatedMarshalers = new IRemotingServiceMarshaler[existingMarshalers.Length + 1];
				existingMarshalers.CopyTo(updatedMarshalers, 0);
				updatedMarshalers[existingMarshalers.Length] = marshaler;
				return updatedMarshalers;
			});
		}

		public void InsertMarshaler(IRemotingServiceMarshaler marshaler)
		{
			UpdateMarshalers(existingMarshalers =>
			{
				var updatedMarshalers = new IRemotingServiceMarshaler[existingMarshalers.Length + 1];
				updatedMarshalers[0] = marshaler;
				existingMarshalers.CopyTo(updatedMarshalers, 1);
				return updatedMarshalers;
			});
		}

		/// <summary>
		/// The sequence is materialized once, outside the retry loop, so it is enumerated only once
		/// even if the swap is retried.
		/// </summary>
		public void ReplaceMarshalers(IEnumerable<IRemotingServiceMarshaler> marshalers)
		{
			var newMarshalers = marshalers.ToArray();

			UpdateMarshalers(_ => newMarshalers);
		}

		/// <summary>
		/// The cache key is built from interfaceTypes alone; type reaches the marshalers only when
		/// a key is first created. If creation throws, nothing is stored and the next call tries
		/// again.
		/// </summary>
		public IRemotingHostFactory GetRemotingHostFactory(Type type, Type[] interfaceTypes)
		{
			var key = new FactoryKey(interfaceTypes);
			if (!HostFactories.TryGetValue(key, out var factory))
			{
				lock (SyncRoot)
				{
					if (!HostFactories.TryGetValue(key, out factory))
					{
						factory = CreateRemotingHostFactory(type, interfaceTypes);
						HostFactories[key] = factory;
					}
				}
			}

			return factory;
		}

		public IRemotingProxyFactory GetRemotingProxyFactory(Type type, Type[] interfaceTypes)
		{
			var key = new FactoryKey(interfaceTypes);
			if (!ProxyFactories.TryGetValue(key, out var factory))
			{
				lock (SyncRoot)
				{
					if (!ProxyFactories.TryGetValue(key, out factory))
					{
						factory = CreateRemotingProxyFactory(type, interfaceTypes);
						ProxyFactories[key] = factory;
					}
				}
			}

			return factory;
		}

		/// <summary>
		/// The updater may run several times if another thread swaps the array between the read and
		/// CompareExchange, so it must only build a new array from its argument.
		/// </summary>
		private void UpdateMarshalers(Func<IRemotingServiceMarshaler[], IRemotingServiceMarshaler[]> updater)
		{
			var existingMarshalers = _marshalers;

			while (true)
			{
				var initialMarshalers = existingMarshalers;
				var updatedMarshalers = updater(initialMarshalers);

				existingMarshalers = Interlocked.CompareExchange(ref _marshalers, updatedMarshalers, initialMarshalers);
				if (existingMarshalers == initialMarshalers)
				{
					break;
				}
			}
		}

		private IRemotingHostFactory CreateRemotingHostFactory(Type type, Type[] interfaceTypes)
		{
			var marshalers = Volatile.Read(ref _marshalers);
			foreach (var marshaler in marshalers)
			{
				if (marshaler.TryGetRemotingHostFactory(type, interfaceTypes, out var factory))
				{
					return factory;
				}
			}

			throw new ArgumentException($"No proxy host for type '{type}'.", nameof(type));
		}

		private IRemotingProxyFactory CreateRemotingProxyFactory(Type type, Type[] interfaceTypes)
		{
			var marshalers = Volatile.Read(ref _marshalers);
			foreach (var marshaler in marshalers)
			{
				if (marshaler.TryGetRemotingProxyFactory(type, interfaceTypes, out var factory))
				{
					return factory;
				}
			}

			throw new ArgumentException($"No proxy client for type '{type}'.", nameof(type));
		}

		/// <summary>
		/// Sorting by assembly-qualified name makes the key ignore order: [IB, IA] and [IA, IB]
		/// produce the same sorted array and hash. Equality checks the cached hash first, then
		/// compares the types element by element.
		/// </summary>
		private readonly struct FactoryKey : IEquatable<FactoryKey>
		{
			public FactoryKey(Type[] types)
			{
				Types = types.OrderBy(item => item.AssemblyQualifiedName).ToArray();
				HashCode = Types.Aggregate(types.Length, (acc, item) => (acc, item.FullName.GetHashCode()).GetHashCode());
			}

			public int HashCode { get; }

			public Type[] Types { get; }

			public override int GetHashCode()
			{
				return HashCode;
			}

			public override bool Equals(object obj)
			{
				return obj is FactoryKey item && Equals(item);
			}

			public bool Equals(FactoryKey other)
			{
				return HashCode == other.HashCode && ArraysEqual(Types, other.Types);
			}

			private bool ArraysEqual<T>(T[] a, T[] b)
			{
				return a != null && b != null && a.Length == b.Length && a.SequenceEqual(b);
			}
		}
	}
}
