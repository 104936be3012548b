/*
 * Turns an object graph into a flat, tagged byte format and rebuilds a graph from it, using
 * reflection over readable properties, dictionary entries and collection items. Serialize walks
 * the graph depth-first through BuildTypeInfo and SerializeGraph. Each node becomes one
 * BaseTypeInfo record in the shared items list, holding the index of its parent record, while
 * typeNames and cachedObjects collect distinct type names and distinct reference-type instances.
 * Only after the walk is the stream written: the type table, the object-reference table, then one
 * record per item through StreamData. Deserialize reads the same three sections in that order,
 * creating instances and constructor arguments in a first pass. A second pass attaches each record
 * to its parent by property, dictionary slot or collection Add, and Clone chains the two.
 */
using System;
using System.Collections.Generic;
using System.Reflection;
using System.Collections;
using System.Linq;
using System.Text;
using System.IO;

namespace GalviNor.EnterpriseLibrary.Core.Serialization
{
	public class BinaryFormatter
	{
		/// <summary>
		/// Records in depth-first visiting order; a record's ParentId is the index of its parent in
		/// this list, and the position here becomes the record's index when Deserialize reads it
		/// back.
		/// </summary>
		private List<BaseTypeInfo> items = new List<BaseTypeInfo>();
		/// <summary>
		/// Distinct assembly-qualified type names in first-seen order; value records refer to their
		/// type by its index here.
		/// </summary>
		private List<string> typeNames = new List<string>();
		/// <summary>
		/// Distinct reference-type instances found during the walk, compared through List.Contains
		/// (Equals); an instance's index is its ObjRefId, so a second sighting points back at the
		/// first. Deserialize reuses the list as its id-to-instance table.
		/// </summary>
		private List<object> cachedObjects = new List<object>();

		/// <summary>
		/// Output buffer for Serialize, replaced by a new stream on each call.
		/// </summary>
		private MemoryStream stream;

		#region Serialize
		/// <summary>
		/// Serializes the specified graph.
		/// </summary>
		/// <param name="graph">The graph.</param>
		/// <returns></returns>
		public byte[] Serialize(object graph)
		{
			// The lists are fields, so data from an earlier call is cleared first; otherwise
			// record indices and ParentIds would be offset by the old entries.
			items.Clear();
			typeNames.Clear();
			cachedObjects.Clear();
			stream = new MemoryStream();

			if (graph != null)
			{
				// The root becomes record 0 with ParentId -1, which is why SerializeGraph starts
				// its children with parent id 0. A null graph leaves the stream empty, and
				// Deserialize turns an empty buffer back into null.
				BuildTypeInfo(graph, -1, null, -1, DictionaryPartTypes.None, -1);
				SerializeGraph(graph, 0);

				// The walk above only fills lists, so nothing has been written yet and writing
				// begins at the start of the stream.
				stream.Position = 0;

				byte[] bytes = null;

				// Type table: per name the tag "<type>", a 4-byte length in BitConverter's
				// (machine) byte order, then the UTF-8 bytes; the reader loops while it sees this
				// tag.
				foreach (string typeName in typeNames)
				{
					bytes = Encoding.UTF8.GetBytes("<type>".ToCharArray());
					stream.Write(bytes, 0, bytes.Length);

					bytes = Encoding.UTF8.GetBytes(typeName.ToCharArray());
					stream.Write(BitConverter.GetBytes(bytes.Length), 0, 4);
					stream.Write(bytes, 0, bytes.Length);
				}

				// Object-reference table: one "<objref>" entry per cached instance in ObjRefId
				// order, holding its type-name index, so the reader knows each id's type before
				// any record arrives.
				foreach (Object cachedObject in cachedObjects)
				{
					string typeName = cachedObject.GetType().AssemblyQualifiedName;

					bytes = Encoding.UTF8.GetBytes("<objref>".ToCharArray());
					stream.Write(bytes, 0, bytes.Length);
					bytes = BitConverter.GetBytes(typeNames.IndexOf(typeName));
					stream.Write(bytes, 0, bytes.Length);
				}

				// Records follow in items order, so their positions match the ParentId values
				// stored in them.
				foreach (BaseTypeInfo item in items)
				{
					StreamData(item, ref bytes);
				}
			}
			// GetBuffer returns the stream's whole underlying array, which can be longer than the
			// bytes written; Deserialize stops at the first position that does not read as a
			// record tag.
			return stream.GetBuffer();
		}

		/// <summary>
		/// Determines whether the specified item is dictionary.
		/// </summary>
		/// <param name="item">The item.</param>
		/// <returns>
		/// 	<c>true</c> if the specified item is dictionary; otherwise, <c>false</c>.
		/// </returns>
		private bool IsDictionary(object item)
		{
			// Matches by substring of each interface's full name, so the generic IDictionary`2 and
			// any other interface with IDictionary in its name count, not only the non-generic
			// IDictionary.
			Type[] interfaces = item.GetType().GetInterfaces();
			if (interfaces != null)
			{
				foreach (Type interfaceType in interfaces)
				{
					if (interfaceType.FullName.Contains("IDictionary"))
						return true;
				}
			}
			return false;
		}

		/// <summary>
		/// Determines whether the specified item is collection.
		/// </summary>
		/// <param name="item">The item.</param>
		/// <returns>
		/// 	<c>true</c> if the specified item is collection; otherwise, <c>false</c>.
		/// </returns>
		private bool IsCollection(object item)
		{
			// Same substring test for ICollection, which also catches ICollection`1.
			Type[] interfaces = item.GetType().GetInterfaces();
			if (interfaces != null)
			{
				foreach (Type interfaceType in interfaces)
				{
					if (interfaceType.FullName.Contains("ICollection"))
						return true;
				}
			}
			return false;
		}

		/// <summary>
		/// Serializes the graph.
		/// </summary>
		/// <param name="graph">The graph.</param>
		/// <param name="parentId">The parent id.</param>
		private void SerializeGraph(object graph, int parentId)
		{
			if (graph != null)
			{
				Type type = graph.GetType();

				List<string> properties = new List<string>();

				#region Get All Properties(Include)
				// Names come from the public and non-public instance properties first, then any
				// public ones still missing, which can include static properties.
				foreach (PropertyInfo property in type.GetProperties(BindingFlags.Public | BindingFlags.NonPublic | BindingFlags.Instance))
				{
					properties.Add(property.Name);
				}
				foreach (PropertyInfo property in type.GetProperties())
				{
					if (!properties.Contains(property.Name)) properties.Add(property.Name);
				}
				#endregion

				foreach (string propertyName in properties)
				{
					PropertyInfo propertyInfo = null;
					try
					{
						// GetProperty(name) searches public members only and throws
						// AmbiguousMatchException when the name occurs more than once in the
						// hierarchy; the retry with explicit flags is the fallback for that case.
						// A name that matches only a non-public property yields null here and is
						// skipped.
						propertyInfo = graph.GetType().GetProperty(propertyName);
					}
					catch (AmbiguousMatchException)
					{
						propertyInfo = graph.GetType().GetProperty(propertyName, BindingFlags.Public | BindingFlags.NonPublic | BindingFlags.Instance);
					}
					// Indexers are excluded because GetValue with null index arguments cannot read
					// them.
					if (propertyInfo != null && propertyInfo.CanRead && propertyInfo.GetIndexParameters().Length == 0)
					{
						if (propertyInfo.GetValue(graph, null) != null)
						{
							object item = propertyInfo.GetValue(graph, null);
							// Checked before BuildTypeInfo, which adds a first-seen instance to
							// cachedObjects; so the first sighting recurses into its properties
							// and later sightings leave only a reference record.
							bool cachedObject = cachedObjects.Contains(item);
							// BuildTypeInfo reads the property from graph itself; it returns null
							// for a value-type or string property that cannot be written, which is
							// then neither recorded nor walked.
							BaseTypeInfo info = BuildTypeInfo(graph, parentId, propertyInfo, -1, DictionaryPartTypes.None, -1);
							if (info is ComplexTypeInfo)
							{
								if (!cachedObject)
								{
									// A complex property record carries no constructor arguments,
									// so the record just appended is the last item and its index
									// becomes the child's parent id.
									int childId = items.Count - 1;
									SerializeGraph(item, childId);
								}

							}
						}
					}
				}

				// Dictionaries are tested first because they also implement ICollection; parentId
				// here is the id of graph's own record, so entries become its children.
				if (IsDictionary(graph))
					SerializeDictionary(graph, parentId);
				else if (IsCollection(graph))
					SerializeCollection(graph, parentId);
			}
		}

		/// <summary>
		/// Serializes the dictionary.
		/// </summary>
		/// <param name="graph">The graph.</param>
		/// <param name="parentId">The parent id.</param>
		private void SerializeDictionary(object graph, int parentId)
		{
			// Each key and its value are recorded as separate children of the dictionary, marked
			// Key or Value and sharing the same index, which Deserialize uses to pair them by key
			// order.
			IDictionary dictionary = (IDictionary)graph;
			int index = 0;
			foreach (object key in dictionary.Keys)
			{
				if (BuildTypeInfo(key, parentId, null, -1, DictionaryPartTypes.Key, index) != null)
				{
					SerializeGraph(key, items.Count - 1);
				}

				// A null value still gets a record from BuildTypeInfo's null branch;
				// SerializeGraph then does nothing for it.
				if (BuildTypeInfo(dictionary[key], parentId, null, -1, DictionaryPartTypes.Value, index) != null && key != null)
				{
					SerializeGraph(dictionary[key], items.Count - 1);
				}

				index++;

			}
		}

		/// <summary>
		/// Serializes the collection.
		/// </summary>
		/// <param name="graph">The graph.</param>
		/// <param name="parentId">The parent id.</param>
		private void SerializeCollection(object graph, int parentId)
		{
			IEnumerable list = (IEnumerable)graph;
			int index = 0;
			foreach (object item in list)
			{
				// An object already written elsewhere is referenced, not written again.
				bool cachedObject = cachedObjects.Contains(item);
				// Null items still get a record from BuildTypeInfo's null branch; SerializeGraph
				// only walks non-null items.
				if (BuildTypeInfo(item, parentId, null, -1, DictionaryPartTypes.None, index) != null && item != null && !cachedObject)
				{
					SerializeGraph(item, items.Count - 1);
				}
				index++;
			}
		}

		/// <summary>
		/// Builds the type info.
		/// </summary>
		/// <param name="graph">The graph.</param>
		/// <param name="parentId">The parent id.</param>
		/// <param name="propertyInfo">The property info.</param>
		private BaseTypeInfo BuildTypeInfo(object graph, int parentId, PropertyInfo propertyInfo, int constructorArgsIndex, DictionaryPartTypes dictionaryPartType, int collectionIndex)
		{
			// Creates the record for one node, appends it to items, registers its type name and
			// returns it, or returns null when nothing is recorded, such as a property whose value
			// is null or a value-like property that cannot be written. With propertyInfo null the
			// node is graph itself; otherwise graph is the owner and the node is the property's
			// value. DateTimeOffset nodes get two extra child records for their constructor
			// arguments.
			BaseTypeInfo info = null;
			List<object> constructorArgs = new List<object>();
			#region Set BaseTypeInfo
			///Set BaseTypeInfo

			if (graph == null && propertyInfo == null)
			{
				info = new ValueTypeInfo();
				info.ParentId = parentId;
				info.TypeName = "";
				info.PropertyName = "";
				info.CreateInstance = false;
			}
			else
			{
				Type graphType = graph.GetType();



				if (!graphType.IsAbstract)
				{
					info = null;
					#region If the object is not at property
					if (propertyInfo == null)
					{
						// DateTime and TimeSpan are stored as their tick count, a long, and
						// rebuilt from ticks in Deserialize.
						if (graphType == typeof(DateTime))
						{
							info = new ValueTypeInfo();
							((ValueTypeInfo)info).Value = ((DateTime)graph).Ticks;
						}
						else if (graphType == typeof(TimeSpan))
						{
							info = new ValueTypeInfo();
							((ValueTypeInfo)info).Value = ((TimeSpan)graph).Ticks;
						}
						else if (graphType == typeof(DateTimeOffset) || graphType == typeof(DateTimeOffset?))
						{
							// DateTimeOffset is stored without a value; its ticks and offset
							// become child records at constructor-argument positions 0 and 1, from
							// which Deserialize calls the (long, TimeSpan) constructor.
							info = new ValueTypeInfo();
							((ValueTypeInfo)info).Value = null;
							constructorArgs = new List<object>();
							constructorArgs.Add(((DateTimeOffset)graph).Ticks);
							constructorArgs.Add(((DateTimeOffset)graph).Offset);
						}
						else if (graphType.IsValueType || graphType == typeof(string))
						{
							info = new ValueTypeInfo();
							((ValueTypeInfo)info).Value = graph;
						}
						else
						{
							// Reference-type node: registered in cachedObjects on first sight, and
							// its ObjRefId is its index there.
							info = new ComplexTypeInfo();
							if (!cachedObjects.Contains(graph))
								cachedObjects.Add(graph);
							else
								info.CreateInstance = false;
							((ComplexTypeInfo)info).ObjRefId = cachedObjects.IndexOf(graph);
						}

						info.ParentId = parentId;
						info.TypeName = graphType.AssemblyQualifiedName;
						info.PropertyName = "";
						info.CreateInstance = true;
					}
					#endregion
					#region If the object is at property
					else
					{
						// Property case: the node is the property's value read from the owner; a
						// null value records nothing.
						object value = propertyInfo.GetValue(graph, null);
						if (value != null)
						{
							Type propertyType = value.GetType();
							string assemblyQualifiedName = propertyType.AssemblyQualifiedName;
							#region If the property type is DateTime
							if (propertyType == typeof(DateTime) || propertyType == typeof(DateTime?))
							{
								// Read-only DateTime and TimeSpan properties produce no record,
								// since Deserialize could not assign them.
								if (propertyInfo.CanWrite)
								{
									info = new ValueTypeInfo();
									info.TypeName = assemblyQualifiedName;
									info.CreateInstance = true;
									((ValueTypeInfo)info).Value = ((DateTime)value).Ticks;
								}
							}
							#endregion
							#region If the property type is TimeSpan
							else
								if (propertyType == typeof(TimeSpan) || propertyType == typeof(TimeSpan?))
								{
									if (propertyInfo.CanWrite)
									{
										info = new ValueTypeInfo();
										info.TypeName = assemblyQualifiedName;
										info.CreateInstance = true;
										((ValueTypeInfo)info).Value = ((TimeSpan)value).Ticks;
									}
								}
							#endregion
							#region If the property type is DateTimeOffset
								else
									if (propertyInfo.PropertyType == typeof(DateTimeOffset) || propertyInfo.PropertyType == typeof(DateTimeOffset?))
									{
										// Same constructor-argument scheme as the non-property
										// DateTimeOffset case.
										if (propertyInfo.CanWrite)
										{
											info = new ValueTypeInfo();
											info.TypeName = assemblyQualifiedName;
											info.CreateInstance = true;
											((ValueTypeInfo)info).Value = null;
											constructorArgs = new List<object>();
											constructorArgs.Add(((DateTimeOffset)value).Ticks);
											constructorArgs.Add(((DateTimeOffset)value).Offset);
										}
									}
							#endregion
							#region If the property type is value type(Current)
									else
									if (propertyInfo.PropertyType.IsValueType || propertyInfo.PropertyType == typeof(string))
									{
										// This branch tests the declared property type, so an
										// object-typed property holding a number falls through to
										// the next branch, which tests the value itself.
										if (propertyInfo.CanWrite)
										{
											info = new ValueTypeInfo();
											info.TypeName = assemblyQualifiedName;
											info.CreateInstance = true;
											((ValueTypeInfo)info).Value = value;
										}
									}
							#endregion
							#region If the property value type is value type
									else
										if ((value.GetType().IsValueType || value is string) && value != null)
										{
											if (propertyInfo.CanWrite)
											{
												info = new ValueTypeInfo();
												info.TypeName = assemblyQualifiedName;
												info.CreateInstance = true;
												((ValueTypeInfo)info).Value = value;
											}
										}
							#endregion
							#region If the property value type is complex type
										else
										{
											// Complex property values are recorded even when
											// read-only, so Deserialize can fill the existing
											// instance through the getter; CreateInstance follows
											// CanWrite and is cleared for an instance already
											// seen, so the reader reuses that instance.
											info = new ComplexTypeInfo();
											if (value == null)
											{
												info.TypeName = assemblyQualifiedName;
												info.CreateInstance = propertyInfo.CanWrite;
											}
											else
											{
												info.TypeName = assemblyQualifiedName;
												info.CreateInstance = propertyInfo.CanWrite;
												if (!cachedObjects.Contains(value))
												{
													cachedObjects.Add(value);
												}
												else
													info.CreateInstance = false;

												((ComplexTypeInfo)info).ObjRefId = cachedObjects.IndexOf(value);
											}
										}
							#endregion
							if (info != null)
							{
								info.ParentId = parentId;
								info.PropertyName = propertyInfo.Name;
							}
						}
					}
					#endregion
				}
			}
			#endregion
			// Fields shared by every record kind; the record is appended before its constructor
			// arguments so those can name it as parent.
			if (info != null)
			{
				info.ConstructorArgsIndex = constructorArgsIndex;
				info.DictionaryPartType = dictionaryPartType;
				info.CollectionIndex = collectionIndex;
				info.ConstructorArgsCount = constructorArgs.Count;
				items.Add(info);
				if (!typeNames.Contains(info.TypeName))
				{
					typeNames.Add(info.TypeName);
				}
				#region Serialize constuctor agrs
				if (constructorArgs.Count > 0)
				{
					// Constructor-argument records point at this record; e.g. a DateTimeOffset
					// stored as record 3 gets ticks as record 4 and offset as record 5, both with
					// ParentId 3 and indices 0 and 1.
					parentId = items.Count - 1;
					int index = 0;
					foreach (object constructorArg in constructorArgs)
					{
						if (BuildTypeInfo(constructorArg, parentId, null, index, DictionaryPartTypes.None, -1) != null && constructorArg != null)
						{
							SerializeGraph(constructorArg, items.Count - 1);
						}

						index++;
					}
				}
				#endregion
			}
			return info;
		}


		/// <summary>
		/// Writes one record: "&lt;obj&gt;", a kind (0 value, 1 complex), the type index or
		/// ObjRefId, a one-byte CreateInstance flag, then ParentId, ConstructorArgsCount,
		/// ConstructorArgsIndex, DictionaryPartType and CollectionIndex as 4-byte ints, a
		/// length-prefixed UTF-8 property name, and for value records a payload. Deserialize reads
		/// the fields in exactly this order, so both sides must change together.
		/// </summary>
		private void StreamData(BaseTypeInfo item, ref byte[] bytes)
		{
			bytes = System.Text.Encoding.UTF8.GetBytes("<obj>".ToCharArray());
			stream.Write(bytes, 0, bytes.Length);

			if (item is ValueTypeInfo)
			{
				bytes = BitConverter.GetBytes(0);
				stream.Write(bytes, 0, bytes.Length);

				bytes = BitConverter.GetBytes(typeNames.IndexOf(item.TypeName));
				stream.Write(bytes, 0, bytes.Length);
			}
			else
			{
				bytes = BitConverter.GetBytes(1);
				stream.Write(bytes, 0, bytes.Length);

				bytes = BitConverter.GetBytes(((ComplexTypeInfo)item).ObjRefId);
				stream.Write(bytes, 0, bytes.Length);
			}

			// BitConverter writes a bool as a single byte, matching the reader's i++.
			bytes = BitConverter.GetBytes(item.CreateInstance);
			stream.Write(bytes, 0, bytes.Length);

			bytes = BitConverter.GetBytes(item.ParentId);
			stream.Write(bytes, 0, bytes.Length);

			bytes = BitConverter.GetBytes(item.ConstructorArgsCount);
			stream.Write(bytes, 0, bytes.Length);

			bytes = BitConverter.GetBytes(item.ConstructorArgsIndex);
			stream.Write(bytes, 0, bytes.Length);

			bytes = BitConverter.GetBytes((int)item.DictionaryPartType);
			stream.Write(bytes, 0, bytes.Length);

			bytes = BitConverter.GetBytes(item.CollectionIndex);
			stream.Write(bytes, 0, bytes.Length);

			// Byte count rather than character count, so names with multi-byte characters read
			// back whole.
			bytes = BitConverter.GetBytes(Encoding.UTF8.GetByteCount(item.PropertyName));
			stream.Write(bytes, 0, bytes.Length);

			bytes = Encoding.UTF8.GetBytes(item.PropertyName.ToCharArray());
			stream.Write(bytes, 0, bytes.Length);

			if (item is ValueTypeInfo)
			{
				object value = ((ValueTypeInfo)item).Value;
				if (value != null)
				{
					Type barseType = value.GetType();

					bytes = null;

					// Enums are written as their underlying integer type; the reader likewise
					// narrows enum type names to the underlying type.
					if (value is Enum)
					{
						barseType = Enum.GetUnderlyingType(barseType);
					}

					if (barseType == typeof(string))
					{
						// Strings alone carry a 4-byte length prefix; every other payload has a
						// size fixed by its type.
						bytes = Encoding.UTF8.GetBytes(((string)value).ToCharArray());
						stream.Write(BitConverter.GetBytes(bytes.Length), 0, 4);
					}
					else if (barseType == typeof(bool))
					{
						bytes = BitConverter.GetBytes((bool)value);
					}
					else if (barseType == typeof(char))
					{
						bytes = BitConverter.GetBytes((char)value);
					}
					else if (barseType == typeof(double))
					{
						bytes = BitConverter.GetBytes((double)value);
					}
					else if (barseType == typeof(float))
					{
						bytes = BitConverter.GetBytes((float)value);
					}
					else if (barseType == typeof(int))
					{
						bytes = BitConverter.GetBytes((int)value);
					}
					else if (barseType == typeof(long))
					{
						bytes = BitConverter.GetBytes((long)value);
					}
					else if (barseType == typeof(short))
					{
						bytes = BitConverter.GetBytes((short)value);
					}
					else if (barseType == typeof(uint))
					{
						bytes = BitConverter.GetBytes((uint)value);
					}
					else if (barseType == typeof(ulong))
					{
						bytes = BitConverter.GetBytes((ulong)value);
					}
					else if (barseType == typeof(ushort))
					{
						bytes = BitConverter.GetBytes((ushort)value);
					}
					else if (barseType == typeof(decimal))
					{
						// Decimal is written as the four 32-bit parts from GetBits, each
						// least-significant byte first; e.g. 1.5m gives parts 15, 0, 0 and 65536
						// (scale 1 in bits 16 to 23), so byte 0 is 15, byte 14 is 1 and the rest
						// are zero.
						bytes = new byte[16];
						Int32[] bits = Decimal.GetBits((decimal)value);
						int lo = bits[0];
						int mid = bits[1];
						int hi = bits[2];
						int flags = bits[3];

						bytes[0] = (byte)lo;
						bytes[1] = (byte)(lo >> 8);
						bytes[2] = (byte)(lo >> 16);
						bytes[3] = (byte)(lo >> 24);
						bytes[4] = (byte)mid;
						bytes[5] = (byte)(mid >> 8);
						bytes[6] = (byte)(mid >> 16);
						bytes[7] = (byte)(mid >> 24);
						bytes[8] = (byte)hi;
						bytes[9] = (byte)(hi >> 8);
						bytes[10] = (byte)(hi >> 16);
						bytes[11] = (byte)(hi >> 24);
						bytes[12] = (byte)flags;
						bytes[13] = (byte)(flags >> 8);
						bytes[14] = (byte)(flags >> 16);
						bytes[15] = (byte)(flags >> 24);

					}

					// A value matched by no branch, or a null Value as used for DateTimeOffset,
					// adds no payload bytes.
					if (bytes != null)
						stream.Write(bytes, 0, bytes.Length);
				}
			}
		}

		#endregion

		#region Deserialize
		/// <summary>
		/// Deserializes the specified buffer.
		/// </summary>
		/// <param name="buffer">The buffer.</param>
		/// <returns></returns>
		public object Deserialize(byte[] buffer)
		{
			// Parses the three sections into parallel lists indexed by record position
			// (stackItems, deserializedObjects, constructorArguments), then makes a second pass
			// that attaches each value to its parent. The result is the object built for record 0,
			// or null for a null or empty buffer.
			object value = null;
			if (buffer != null && buffer.Length > 0)
			{
				#region Create Items from buffer

				///Create Items from buffer
				List<BaseTypeInfo> stackItems = new List<BaseTypeInfo>();
				List<int> typeNamesIndices = new List<int>();
				List<object> deserializedObjects = new List<object>();
				List<object[]> constructorArguments = new List<object[]>();

				int i = 0;
				string nextElement = "";
				string typeName = "";

				// typeNames and cachedObjects are reused here as the type table and the
				// ObjRefId-to-instance table.
				typeNames.Clear();
				cachedObjects.Clear();

				while (true)
				{
					// Each section is read until the next bytes are not its tag; the peek does not
					// advance i, so the next loop rereads the same position.
					nextElement = Encoding.UTF8.GetString(buffer, i, 6); if (nextElement != "<type>") break;
					i += 6;
					int typeNameSize = BitConverter.ToInt32(buffer, i);
					i += 4;
					typeName = Encoding.UTF8.GetString(buffer, i, typeNameSize);
					i += typeNameSize;
					typeNames.Add(typeName);
				}

				while (true)
				{
					// One null placeholder per ObjRefId; the first record for an id stores its
					// instance here and later records take it back.
					nextElement = Encoding.UTF8.GetString(buffer, i, 8); if (nextElement != "<objref>") break;
					i += 8;
					int typeNameIndex = BitConverter.ToInt32(buffer, i);
					i += 4;
					typeNamesIndices.Add(typeNameIndex);
					cachedObjects.Add(null);
				}


				// Stops near the end of the buffer or at bytes that are not a record tag, such as
				// the unused tail left by GetBuffer.
				while (i + 5 < buffer.Length)
				{
					BaseTypeInfo item = null;
					Type type = null;

					nextElement = Encoding.UTF8.GetString(buffer, i, 5); if (nextElement != "<obj>") break;
					i += 5;

					int idx = BitConverter.ToInt32(buffer, i);
					i += 4;

					int typeIdx = BitConverter.ToInt32(buffer, i);
					i += 4;

					// Kind 0 carries a type-name index directly; kind 1 carries an ObjRefId, whose
					// type comes from the object-reference table.
					if (idx == 0)
					{
						item = new ValueTypeInfo();
						item.TypeName = typeNames[typeIdx];
					}
					else
					{
						item = new ComplexTypeInfo();
						item.TypeName = typeNames[typeNamesIndices[typeIdx]];
						((ComplexTypeInfo)item).ObjRefId = typeIdx;
					}

					item.CreateInstance = BitConverter.ToBoolean(buffer, i);
					i++;

					item.ParentId = BitConverter.ToInt32(buffer, i);
					i += 4;

					item.ConstructorArgsCount = BitConverter.ToInt32(buffer, i);
					i += 4;

					item.ConstructorArgsIndex = BitConverter.ToInt32(buffer, i);
					i += 4;

					int len = BitConverter.ToInt32(buffer, i);
					i += 4;
					item.DictionaryPartType = (DictionaryPartTypes)len;

					item.CollectionIndex = BitConverter.ToInt32(buffer, i);
					i += 4;

					len = BitConverter.ToInt32(buffer, i);
					i += 4;
					item.PropertyName = Encoding.UTF8.GetString(buffer, i, len);
					i += len;

					// Type.GetType resolves the assembly-qualified names written by Serialize; an
					// unresolved type leaves value null.
					type = Type.GetType(item.TypeName);
					value = null;

					if (type != null)
					{
						// Enum and nullable-enum types are narrowed to their underlying integer
						// type so the payload read below matches what StreamData wrote.
						if (type.BaseType == typeof(Enum))
							type = Enum.GetUnderlyingType(type);
						else if (Nullable.GetUnderlyingType(type) != null && Nullable.GetUnderlyingType(type).IsEnum)
							type = Enum.GetUnderlyingType(Nullable.GetUnderlyingType(type));

						// Creates a starting instance: fixed defaults for string and the date and
						// time types, or the parameterless constructor for other types; types
						// without one stay null until filled by constructor arguments or a
						// parent's getter.
						if (item.CreateInstance)
						{
							if (type == typeof(string))
							{
								value = string.Empty;
							}
							else if (type == typeof(DateTime))
							{
								value = new DateTime(0);
							}
							else if (type == typeof(TimeSpan))
							{
								value = new TimeSpan(0);
							}
							else if (type == typeof(DateTimeOffset))
							{
								value = new DateTimeOffset(new DateTime(0));
							}
							else
							{
								// If the object type has a default constructor, create it
								if (type.GetConstructor(Type.EmptyTypes) != null)
								{
									value = Activator.CreateInstance(Type.GetType(item.TypeName));
								}
							}
						}

						// Each branch advances i by the bytes StreamData wrote for that type; e.g.
						// a long or a DateTime's ticks moves it by 8, a char by 2.
						if (item is ValueTypeInfo)
						{
							if (type == typeof(string))
							{
								len = BitConverter.ToInt32(buffer, i);
								i += 4;
								byte[] valueBytes = new byte[len];

								for (int ii = 0; ii < valueBytes.Length; ii++)
								{
									valueBytes[ii] = buffer[i + ii];
								}
								value = Encoding.UTF8.GetString(valueBytes, 0, valueBytes.Length);
								i += len;
							}
							else if (type == typeof(DateTime) || type == typeof(DateTime?))
							{
								value = new DateTime(BitConverter.ToInt64(buffer, i));
								i += 8;
							}
							else if (type == typeof(TimeSpan) || type == typeof(TimeSpan?))
							{
								value = new TimeSpan(BitConverter.ToInt64(buffer, i));
								i += 8;
							}
							else if (type == typeof(bool) || type == typeof(bool?))
							{
								value = BitConverter.ToBoolean(buffer, i);
								i++;
							}
							else if (type == typeof(char) || type == typeof(char?))
							{
								value = BitConverter.ToChar(buffer, i);
								i += 2;
							}
							else if (type == typeof(double) || type == typeof(double?))
							{
								value = BitConverter.ToDouble(buffer, i);
								i += 8;
							}
							else if (type == typeof(float) || type == typeof(float?))
							{
								value = BitConverter.ToSingle(buffer, i);
								i += 4;
							}
							else if (type == typeof(int) || type == typeof(int?))
							{
								value = BitConverter.ToInt32(buffer, i);
								i += 4;
							}
							else if (type == typeof(long) || type == typeof(long?))
							{
								value = BitConverter.ToInt64(buffer, i);
								i += 8;
							}
							else if (type == typeof(short) || type == typeof(short?))
							{
								value = BitConverter.ToInt16(buffer, i);
								i += 2;
							}
							else if (type == typeof(uint) || type == typeof(uint?))
							{
								value = BitConverter.ToUInt32(buffer, i);
								i += 4;
							}
							else if (type == typeof(ulong) || type == typeof(ulong?))
							{
								value = BitConverter.ToUInt64(buffer, i);
								i += 8;
							}
							else if (type == typeof(ushort) || type == typeof(ushort?))
							{
								value = BitConverter.ToUInt16(buffer, i);
								i += 2;
							}
							else if (type == typeof(decimal) || type == typeof(decimal?))
							{
								// Reassembles the four GetBits parts from least-significant-first
								// bytes, the inverse of the writer's shifts.
								Int32[] bits = new int[4];
								byte[] valueBytes = new byte[16];

								for (int ii = 0; ii < valueBytes.Length; ii++)
								{
									valueBytes[ii] = buffer[i + ii];
								}

								bits[0] = valueBytes[0] | (valueBytes[1] << 8) | (valueBytes[2] << 16) | (valueBytes[3] << 24);
								bits[1] = valueBytes[4] | (valueBytes[5] << 8) | (valueBytes[6] << 16) | (valueBytes[7] << 24);
								bits[2] = valueBytes[8] | (valueBytes[9] << 8) | (valueBytes[10] << 16) | (valueBytes[11] << 24);
								bits[3] = valueBytes[12] | (valueBytes[13] << 8) | (valueBytes[14] << 16) | (valueBytes[15] << 24);

								value = (new Decimal(bits));
								i += 16;
							}
							((ValueTypeInfo)item).Value = value;
						}
						else if (cachedObjects[typeIdx] == null)
						{
							// The first record for this ObjRefId registers its instance, which is
							// still null when it will come from the parent's getter.
							cachedObjects[typeIdx] = value;
						}
						else
						{
							// A later reference to the same id reuses the first instance, so
							// shared objects stay shared.
							value = cachedObjects[typeIdx];
						}
					}

					// The three lists grow together, so index k in each belongs to record k, the
					// same numbering ParentId uses.
					stackItems.Add(item);
					deserializedObjects.Add(value);
					constructorArguments.Add(null);

					if (item.ConstructorArgsCount > 0)
					{
						constructorArguments[constructorArguments.Count - 1] = new object[item.ConstructorArgsCount];
					}

					if (item.ConstructorArgsIndex >= 0)
					{
						// Constructor arguments follow their owner, so its array already exists;
						// once the last index arrives the owner is built, e.g. a DateTimeOffset
						// from (ticks, offset).
						constructorArguments[item.ParentId][item.ConstructorArgsIndex] = value;
						if (item.ConstructorArgsIndex == constructorArguments[item.ParentId].Length - 1)
						{
							// A Nullable<DateTimeOffset> type name is built as plain
							// DateTimeOffset from the same arguments.
							if (Type.GetType(stackItems[item.ParentId].TypeName) == typeof(DateTimeOffset?))
							{
								deserializedObjects[item.ParentId] = Activator.CreateInstance(typeof(DateTimeOffset), constructorArguments[item.ParentId]);
							}
							else
							{
								deserializedObjects[item.ParentId] = Activator.CreateInstance(Type.GetType(stackItems[item.ParentId].TypeName), constructorArguments[item.ParentId]);
							}
						}
					}
				}

				#endregion
				#region Set values to PropertyInfos, Fields, etc
				// Second pass: records are visited in write order, so a parent's object exists
				// before its children are attached.
				int j = 0;

				foreach (BaseTypeInfo item in stackItems)
				{
					object instanceObject = null;
					Type instanceType = null;
					PropertyInfo property = null;

					value = deserializedObjects[j];


					if (item.ParentId >= 0)
					{
						if (deserializedObjects[item.ParentId] != null)
						{
							instanceObject = deserializedObjects[item.ParentId];
							instanceType = instanceObject.GetType();

							if (instanceType != null && !string.IsNullOrEmpty(item.PropertyName))
							{
								try
								{
									property = instanceType.GetProperty(item.PropertyName);
								}
								catch (AmbiguousMatchException)
								{
									property = instanceType.GetProperty(item.PropertyName, BindingFlags.Public | BindingFlags.NonPublic | BindingFlags.Instance);
								}
							}

							// With no value of its own, for example a read-only property or a type
							// without a parameterless constructor, the record takes the instance
							// the parent already holds and stores it, so its own children attach
							// to that instance.
							if (value == null && instanceObject != null && property != null)
							{
								value = property.GetValue(instanceObject, null);
								deserializedObjects[j] = value;
							}
						}
					}

					if (instanceObject != null)
					{
						if (property != null)
						{
							if (value != null)
							{
								// Nullable enum properties get the integer converted back with
								// Enum.ToObject; an exception from the setter is swallowed and the
								// pass continues.
								try
								{
									Type enumType = Nullable.GetUnderlyingType(property.PropertyType);
									property.SetValue(instanceObject, enumType != null && enumType.IsEnum ? Enum.ToObject(enumType, value) : value, null);
								}
								catch { }
							}
							else
							{
								value = property.GetValue(instanceObject, null);
							}
						}
						else if (item.DictionaryPartType == DictionaryPartTypes.Key)
						{
							// A value-type value slot starts at its default, since the dictionary refuses null there.
							Type[] dictionaryTypes = instanceType.GetGenericArguments();
							// Key records add the key right away, before its value record arrives,
							// and skip keys already present.
							if (!((IDictionary)instanceObject).Contains(value))
								((IDictionary)instanceObject).Add(value, dictionaryTypes.Length == 2 && dictionaryTypes[1].IsValueType ? Activator.CreateInstance(dictionaryTypes[1]) : null);
						}
						else if (item.DictionaryPartType == DictionaryPartTypes.Value)
						{
							// The value is matched to its key by position in the dictionary's key
							// order, using the CollectionIndex shared with its key record.
							int idx = 0;
							foreach (Object key in ((IDictionary)instanceObject).Keys)
							{
								if (idx == item.CollectionIndex)
								{
									((IDictionary)instanceObject)[key] = value;
									break;
								}

								idx++;
							}
						}
						else
						{
							// Other children of a collection are passed to the type's public Add
							// method, found once an interface whose name contains IList or
							// ICollection is seen; records arrive in enumeration order, so item
							// order is kept.
							Type[] interfaces = instanceType.GetInterfaces();
							foreach (Type interfaceType in interfaces)
							{
								if (interfaceType.FullName.Contains("IList") || interfaceType.FullName.Contains("ICollection"))
								{
									MethodInfo addMethod = instanceType.GetMethod("Add");
									if (addMethod != null)
									{
										addMethod.Invoke(instanceObject, new object[] { value });
										break;
									}
								}
							}
						}
					}

					j++;
				}
				#endregion

				// Record 0 is the root, the first record written by Serialize.
				if (deserializedObjects.Count > 0)
					value = deserializedObjects[0];
			}
			return value;
		}
		#endregion

		/// <summary>
		/// Deep copy by round-tripping through this format, so it copies only what Serialize
		/// records and Deserialize can rebuild.
		/// </summary>
		public object Clone(object graph)
		{
			return this.Deserialize(this.Serialize(graph));
		}
	}
}
