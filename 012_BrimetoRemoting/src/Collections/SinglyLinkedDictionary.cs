using System;
using System.Collections;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;

namespace Brimeto.Remoting.Collections
{
		/// <summary>Fast, but consumes more memory, singly linked list that implements <see cref="ICollection{T}"/>.</summary>
		/// <typeparam name="TKey">The type of the keys in the dictionary. It must implement <see cref="IEquatable{T}"/>.</typeparam>
		/// <typeparam name="TValue">The type of the values in the dictionary.</typeparam>
		[DebuggerDisplay( "{DebuggerDisplay,nq}" )]
		public class SinglyLinkedDictionary<TKey, TValue> : IDictionary<TKey, TValue>
						where TKey : IEquatable<TKey>
		{
				/// <summary>
				/// A singly linked list with linear lookup; every key operation scans from Head.
				/// New entries go to the front, so enumeration runs from newest to oldest.
				/// </summary>
				public SinglyLinkedDictionary()
						: this( null )
				{
				}

				/// <summary>
				/// The comparer is used only for keys. Values are always compared with
				/// EqualityComparer&lt;TValue&gt;.Default.
				/// </summary>
				public SinglyLinkedDictionary( IEqualityComparer<TKey> comparer )
				{
						Comparer = comparer ?? EqualityComparer<TKey>.Default;
				}

				public TValue this[TKey key]
				{
						get { return GetValue( key ); }
						// Setting through the indexer adds or overwrites with the same value, so
						// it never throws on a duplicate key.
						set { AddOrUpdate( key, value, value ); }
				}

				/// <summary>
				/// Returns a new list on each call. Later changes to the dictionary do not show in
				/// it.
				/// </summary>
				public ICollection<TKey> Keys => this.Select( item => item.Key ).ToList();

				public ICollection<TValue> Values => this.Select( item => item.Value ).ToList();

				public int Count { get; private set; }

				public bool IsReadOnly => false;

				private IEqualityComparer<TKey> Comparer { get; }

				private Entry Head { get; set; }

				private string DebuggerDisplay => $"Count = {Count}";

				/// <summary>Adds an item that has the specified key and value.</summary>
				/// <param name="key">The key.</param>
				/// <param name="value">The value.</param>
				/// <exception cref="ArgumentNullException"><paramref name="key"/> is <see langword="null"/>.</exception>
				/// <exception cref="ArgumentException">An item that has the specified key already exists.</exception>
				public void Add( TKey key, TValue value )
				{
						// Insertion does not check for duplicates, so the scan must come first.
						if ( FindEntry( key ) != null )
								throw new ArgumentException( $"An element with the same key already exists (Key = {key}).", nameof( key ) );

						InsertNewEntry( key, value );
				}

				/// <summary>Adds an item.</summary>
				/// <param name="item">The item.</param>
				/// <exception cref="ArgumentNullException">Key of <paramref name="item"/> is <see langword="null"/>.</exception>
				/// <exception cref="ArgumentException">An item that has the specified key already exists.</exception>
				public void Add( KeyValuePair<TKey, TValue> item )
				{
						Add( item.Key, item.Value );
				}

				/// <summary>Adds or updates the value for the specified key using value factory delegates.</summary>
				/// <param name="key">The key.</param>
				/// <param name="addValueFactory">The add value factory.</param>
				/// <param name="updateValueFactory">The update value factory.</param>
				/// <exception cref="ArgumentNullException"><paramref name="key"/> or <paramref name="updateValueFactory"/> is <see langword="null"/>.</exception>
				public void AddOrUpdate( TKey key, Func<TKey, TValue> addValueFactory, Func<TKey, TValue, TValue> updateValueFactory )
				{
						// The lookup happens before either factory runs. If addValueFactory
						// throws, nothing is inserted.
						Entry entry = FindEntry( key );
						if ( entry != null )
						{
								entry.Value = updateValueFactory( key, entry.Value );
						}
						else
						{
								InsertNewEntry( key, addValueFactory( key ) );
						}
				}

				/// <summary>Adds or updates the value for the specified key with an argument supplied to accommodate value factory delegates.</summary>
				/// <param name="key">The key.</param>
				/// <param name="addValue">The value to add if the key does not exist yet.</param>
				/// <param name="updateValue">The value to update if the key already exists.</param>
				/// <exception cref="ArgumentNullException"><paramref name="key"/> is <see langword="null"/>.</exception>
				public void AddOrUpdate( TKey key, TValue addValue, TValue updateValue )
				{
						Entry entry = FindEntry( key );
						if ( entry != null )
						{
								entry.Value = updateValue;
						}
						else
						{
								InsertNewEntry( key, addValue );
						}
				}

				/// <summary>Adds or updates the value for the specified key using value factory delegates.</summary>
				/// <param name="key">The key.</param>
				/// <param name="updateValueFactory">The update value factory.</param>
				/// <exception cref="ArgumentNullException"><paramref name="key"/> or <paramref name="updateValueFactory"/> is <see langword="null"/>.</exception>
				public void AddOrUpdate( TKey key, TValue value, Func<TKey, TValue, TValue> updateValueFactory )
				{
						Entry entry = FindEntry( key );
						if ( entry != null )
						{
								entry.Value = updateValueFactory( key, entry.Value );
						}
						else
						{
								InsertNewEntry( key, value );
						}
				}

				/// <summary>Adds or updates the value for the specified key with an argument supplied to accommodate value factory delegates.</summary>
				/// <param name="key">The key.</param>
				/// <param name="addValueFactory">The add value factory.</param>
				/// <param name="updateValueFactory">The update value factory.</param>
				/// <exception cref="ArgumentNullException"><paramref name="key"/> or <paramref name="updateValueFactory"/> is <see langword="null"/>.</exception>
				public void AddOrUpdate<TArg>( TKey key, Func<TKey, TArg, TValue> addValueFactory, Func<TKey, TArg, TValue, TValue> updateValueFactory, TArg factoryArgument )
				{
						Entry entry = FindEntry( key );
						if ( entry != null )
						{
								entry.Value = updateValueFactory( key, factoryArgument, entry.Value );
						}
						else
						{
								InsertNewEntry( key, addValueFactory( key, factoryArgument ) );
						}
				}

				/// <summary>
				/// Only the head reference is dropped; entries are unreachable afterwards.
				/// </summary>
				public void Clear()
				{
						Head = null;
						Count = 0;
				}

				/// <summary>Determines whether the collection contains a specific value.</summary>
				/// <param name="item">The item.</param>
				/// <returns>
				/// true if item is found in the collection; otherwise, false.
				/// </returns>
				public bool Contains( KeyValuePair<TKey, TValue> item )
				{
						Entry entry = FindEntry( item.Key );
						if ( entry != null )
						{
								return EqualityComparer<TValue>.Default.Equals( item.Value, entry.Value );
						}

						return false;
				}

				/// <summary>Determines whether the collection contains an element with the specified key.</summary>
				/// <param name="key">The key.</param>
				public bool ContainsKey( TKey key )
				{
						return FindEntry( key ) != null;
				}

				public void CopyTo( KeyValuePair<TKey, TValue>[] array, int arrayIndex )
				{
						if ( array == null )
						{
								throw new ArgumentNullException( nameof( array ) );
						}

						if ( arrayIndex < 0 )
						{
								throw new ArgumentOutOfRangeException( nameof( arrayIndex ) );
						}

						// The entries fill array positions arrayIndex up to arrayIndex + Count - 1
						// in enumeration order.
						if ( array.Length < arrayIndex + Count )
						{
								throw new ArgumentException( "The number of elements is greater than the available space in the array.", nameof( array ) );
						}

						int i = arrayIndex;
						foreach ( KeyValuePair<TKey, TValue> item in this )
								array[i++] = item;
				}

				public TValue GetOrAdd( TKey key, TValue value )
				{
						if ( TryGetValue( key, out TValue result ) )
								return result;
						InsertNewEntry( key, value );
						return value;
				}

				public TValue GetOrAdd( TKey key, Func<TKey, TValue> valueFactory )
				{
						// The key is not looked up again after the factory returns. A factory that
						// adds the same key leaves two entries for it, and lookups then find only
						// the newer one.
						if ( !TryGetValue( key, out TValue result ) )
						{
								result = valueFactory( key );
								InsertNewEntry( key, result );
						}

						return result;
				}

				public TValue GetOrAdd<TArg>( TKey key, Func<TKey, TArg, TValue> valueFactory, TArg factoryArgument )
				{
						if ( !TryGetValue( key, out TValue result ) )
						{
								result = valueFactory( key, factoryArgument );
								InsertNewEntry( key, result );
						}

						return result;
				}

				/// <summary>Removes the specified key.</summary>
				/// <param name="key">The key.</param>
				/// <returns>
				/// true if the value is successfully found and removed; otherwise, false.
				/// </returns>
				/// <exception cref="ArgumentNullException"><paramref name="key"/> is <see langword="null"/>.</exception>
				public bool Remove( TKey key )
				{
						Entry entry = FindEntry( key, out Entry previous );
						if ( entry != null )
						{
								// A null previous means the match is Head.
								if ( previous == null )
										Head = entry.Next;
								else
										previous.Next = entry.Next;
								// The removed entry's Next is cleared. An enumeration paused on it
								// therefore ends instead of continuing down the list.
								entry.Next = null;
								--Count;
								return true;
						}

						return false;
				}

				/// <summary>Removes the specified item.</summary>
				/// <param name="item">The item.</param>
				/// <returns>
				///   <c>true</c> if the specified item is removed; otherwise, <c>false</c>.
				/// </returns>
				/// <exception cref="ArgumentNullException">Key of <paramref name="item"/> is <see langword="null"/>.</exception>
				public bool Remove( KeyValuePair<TKey, TValue> item )
				{
						Entry entry = FindEntry( item.Key );
						// The value must also match; Remove(key) then scans a second time to
						// unlink it.
						if ( entry != null && EqualityComparer<TValue>.Default.Equals( item.Value, entry.Value ) )
						{
								Remove( item.Key );
								return true;
						}

						return false;
				}

				/// <summary>Tries to get the value associated with the specified key.</summary>
				/// <param name="key">The key.</param>
				/// <param name="value">When this method returns, contains the object from the dictionary that has the
				/// specified key, or the default value for the type of the value parameter if the operation failed. </param>
				/// <returns>
				/// true if key was found in the dictionary; otherwise, false.
				/// </returns>
				public bool TryGetValue( TKey key, out TValue value )
				{
						Entry entry = FindEntry( key );
						if ( entry != null )
						{
								value = entry.Value;
								return true;
						}

						value = default( TValue );
						return false;
				}

				/// <summary>Returns an enumerator that iterates through the collection.</summary>
				/// <returns>An enumerator that can be used to iterate through the collection.</returns>
				public IEnumerator<KeyValuePair<TKey, TValue>> GetEnumerator()
				{
						// There is no version check, so changes made during enumeration are not
						// detected.
						for ( Entry current = Head; current != null; current = current.Next )
						{
								yield return current.AsKeyValuePair();
						}
				}

				IEnumerator IEnumerable.GetEnumerator()
				{
						return GetEnumerator();
				}

				private TValue GetValue( TKey key )
				{
						if ( !TryGetValue( key, out TValue result ) )
								throw new KeyNotFoundException( nameof( key ) );
						return result;
				}

				private Entry FindEntry( TKey key )
				{
						return FindEntry( key, out Entry previous );
				}

				private Entry FindEntry( TKey key, out Entry previous )
				{
						// Null keys throw even when the dictionary is empty. For value-type keys
						// this check never fires.
						if ( key == null )
						{
								throw new ArgumentNullException( nameof( key ) );
						}

						previous = null;
						for ( Entry current = Head; current != null; current = current.Next )
						{
								if ( Comparer.Equals( key, current.Key ) )
								{
										return current;
								}

								previous = current;
						}

						return null;
				}

				/// <summary>
				/// Prepends in constant time and does not check for duplicates; every caller looks
				/// the key up before calling it.
				/// </summary>
				private void InsertNewEntry( TKey key, TValue value )
				{
						if ( key == null )
						{
								throw new ArgumentNullException( nameof( key ) );
						}

						Head = new Entry( key, value, Head );
						++Count;
				}

				[DebuggerDisplay( "{DebuggerDisplay,nq}" )]
				private sealed class Entry
				{
						public Entry( TKey key, TValue value, Entry next )
						{
								Key = key;
								Value = value;
								Next = next;
						}

						public Entry Next { get; set; }

						public TKey Key { get; set; }

						public TValue Value { get; set; }

						private string DebuggerDisplay => $"Key = {Key}, Value = {Value}, HasNext = {Next != null}";

						public KeyValuePair<TKey, TValue> AsKeyValuePair()
						{
								return new KeyValuePair<TKey, TValue>( Key, Value );
						}
				}
		}
}
