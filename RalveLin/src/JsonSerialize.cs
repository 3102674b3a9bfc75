/*
 * Turns an object graph into JSON text and back. Writing walks the graph depth first through
 * WriteValue, which picks a form for each value: a JSON literal for strings, bools, ints and
 * doubles, a wrapper with $Value for other scalars, a reference for an object already written, and
 * otherwise an object whose members come from the type's Kind. Reading parses with JsonDocument
 * and mirrors this in ReadValue, registering each object under its id before its members are read,
 * then runs the callbacks in FinishReading. Static caches are shared by all threads under locks,
 * while each instance serves a single pass and holds that pass's ids and objects.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Reflection;
using System.Runtime.Serialization;
using System.Text;
using System.Text.Json;
using System.Threading;

namespace RalveLin
{
    /// <summary>
    /// Writes and reads object graphs of IJsonSerialize objects as JSON text.
    /// An object is written through its own IJsonSerialize methods; an object without them through
    /// ISerializable (when it has the deserialization constructor), otherwise through its serializable
    /// fields, like the binary formatter. Every object is written once with "$Type" and "$Id"; later
    /// occurrences are {"$Ref": id}. Values other than int, double, bool and string carry their type,
    /// so a graph reads back with the same types. A back reference to an owner (a field of type
    /// IGeoObjectOwner or Project) is written only if the owner is part of the written graph.
    /// </summary>
    public class JsonSerialize
    {
        /// <summary>
        /// Maps each written type name to the resolved type. ResolveType fills it while holding a
        /// lock on the dictionary itself.
        /// </summary>
        private static readonly Dictionary<string, Type> typeRegistry = new Dictionary<string, Type>();
        /// <summary>
        /// Field lists per type, built by FieldsOf under a lock on this dictionary.
        /// </summary>
        private static readonly Dictionary<Type, FieldInfo[]> fieldCache = new Dictionary<Type, FieldInfo[]>();
        /// <summary>
        /// Keyed by the object's runtime type and the attribute type, so each kind of callback is
        /// looked up once per type.
        /// </summary>
        private static readonly Dictionary<(Type, Type), MethodInfo[]> callbackCache = new Dictionary<(Type, Type), MethodInfo[]>();
        /// <summary>
        /// Handed to every serialization constructor, every ISerializable.GetObjectData call and
        /// every callback method.
        /// </summary>
        private static readonly StreamingContext context = new StreamingContext(StreamingContextStates.File | StreamingContextStates.Persistence);
        // deep graphs (faces, edges and their neighbours) recurse deeply: reading and writing run on a thread with a large stack
        private const int StackSize = 256 * 1024 * 1024;

        /// <summary>
        /// Compares by identity, so distinct objects that are Equal still get their own ids. Ids
        /// start at 1, and on reading 0 means no id.
        /// </summary>
        private readonly Dictionary<object, int> writtenIds = new Dictionary<object, int>(ReferenceComparer.Instance);
        private readonly Dictionary<int, object> readObjects = new Dictionary<int, object>();
        /// <summary>
        /// Every object, array and list made while reading, in creation order, for FinishReading.
        /// </summary>
        private readonly List<object> createdObjects = new List<object>();
        /// <summary>
        /// doneCallbacks keeps the order of registration, and doneRegistered only stops the same
        /// object from being added twice.
        /// </summary>
        private readonly List<IJsonSerializeDone> doneCallbacks = new List<IJsonSerializeDone>();
        private readonly HashSet<IJsonSerializeDone> doneRegistered = new HashSet<IJsonSerializeDone>(ReferenceComparer.Instance);

        public JsonSerialize()
        {
        }

        /// <summary>
        /// The JSON text of the object and everything it refers to.
        /// </summary>
        public static string ToString(object toSerialize)
        {
            // Writing runs on the worker thread with the large stack; see OnLargeStack.
            return OnLargeStack(() =>
            {
                StringBuilder sb = new StringBuilder();
                new JsonSerialize().WriteValue(sb, toSerialize);
                return sb.ToString();
            });
        }

        /// <summary>
        /// The object read from JSON text written by ToString.
        /// </summary>
        public static object FromString(string json)
        {
            // Null, empty or blank text reads as null without starting a thread.
            if (string.IsNullOrWhiteSpace(json)) return null;
            return OnLargeStack(() =>
            {
                // MaxDepth is lifted because the parser's default nesting limit would reject the
                // deep graphs this class writes.
                using (JsonDocument document = JsonDocument.Parse(json, new JsonDocumentOptions { MaxDepth = int.MaxValue }))
                {
                    JsonSerialize reader = new JsonSerialize();
                    object res = reader.ReadValue(document.RootElement);
                    // Callbacks run only after the whole graph is read, when every referenced
                    // object exists.
                    reader.FinishReading();
                    return res;
                }
            });
        }

        /// <summary>
        /// Set only on the worker thread; since it is ThreadStatic, it stays false on every other
        /// thread.
        /// </summary>
        [ThreadStatic]
        private static bool onLargeStack;

        private static T OnLargeStack<T>(Func<T> work)
        {
            if (onLargeStack) return work(); // called while writing or reading (e.g. from SetObjectData)
            T res = default(T);
            Exception failure = null;
            // Exceptions do not pass between threads by themselves, so the worker stores the one
            // it caught and the caller rethrows it after Join.
            Thread thread = new Thread(() =>
            {
                onLargeStack = true;
                try { res = work(); }
                catch (Exception ex) { failure = ex; }
            }, StackSize);
            // The worker uses the invariant culture, so culture-dependent formatting inside
            // callbacks and GetObjectData does not depend on the caller's settings.
            thread.CurrentCulture = CultureInfo.InvariantCulture;
            thread.Start();
            thread.Join();
            // Parse errors become SerializationException. A TargetInvocationException from a
            // reflection call, such as a constructor or callback, is unwrapped to the exception
            // thrown inside it.
            if (failure is JsonException json) throw new SerializationException("Invalid JSON data: " + json.Message, json);
            if (failure != null) throw failure is TargetInvocationException tie && tie.InnerException != null ? tie.InnerException : failure;
            return res;
        }

        #region type registry
        /// <summary>
        /// The name under which a type is written: the full name for the kernel's and the framework's
        /// types, with the assembly name for the types of other assemblies.
        /// </summary>
        private static string TypeName(Type type)
        {
            // A type from any other assembly is written as its full name, a comma and the
            // assembly's simple name, with no version or key.
            if (type.Assembly == typeof(JsonSerialize).Assembly || type.Assembly == typeof(object).Assembly) return type.FullName;
            return type.FullName + ", " + type.Assembly.GetName().Name;
        }

        /// <summary>
        /// The type written under the name; searched in the loaded assemblies once and then kept.
        /// </summary>
        private static Type ResolveType(string name)
        {
            lock (typeRegistry)
            {
                if (typeRegistry.TryGetValue(name, out Type known)) return known;
                // Type.GetType handles assembly-qualified names; when it finds nothing, every
                // loaded assembly is searched.
                Type res = Type.GetType(name, false);
                if (res == null)
                {
                    // Generic names containing "[[" carry assembly names inside the brackets, and
                    // splitting them at the first comma would cut them apart, so such names are
                    // searched whole.
                    string fullName = name.Contains("[[") ? name : name.Split(',')[0].Trim();
                    foreach (Assembly assembly in AppDomain.CurrentDomain.GetAssemblies())
                    {
                        res = assembly.GetType(fullName, false);
                        if (res != null) break;
                    }
                }
                // A name that no loaded assembly defines is an error. A type that is found is
                // cached under the exact written name.
                if (res == null) throw new SerializationException("Unknown type in JSON data: " + name);
                typeRegistry[name] = res;
                return res;
            }
        }

        #endregion

        #region kinds
        /// <summary>
        /// Decides how an object's members are written and read: through IJsonSerialize, through
        /// ISerializable with a SerializationInfo, or field by field.
        /// </summary>
        private enum Kind { Json, Serializable, Fields }
        private static readonly Dictionary<Type, Kind> kindCache = new Dictionary<Type, Kind>();

        private static Kind KindOf(Type type)
        {
            lock (kindCache)
            {
                if (!kindCache.TryGetValue(type, out Kind kind)) kindCache[type] = kind = FindKind(type);
                return kind;
            }
        }

        private static Kind FindKind(Type type)
        {
            if (typeof(IJsonSerialize).IsAssignableFrom(type))
            {
                // IGeoObjectImpl's own JSON methods hold only the common attributes: an object that adds
                // nothing to them is written as a whole through its other protocol
                MethodInfo target = type.GetInterfaceMap(typeof(IJsonSerialize)).TargetMethods
                    .First(m => m.GetParameters()[0].ParameterType == typeof(IJsonWriteData));
                if (target.DeclaringType != typeof(GeoObject.IGeoObjectImpl)) return Kind.Json;
            }
            // ISerializable alone is not enough, because reading needs the (SerializationInfo,
            // StreamingContext) constructor.
            if (typeof(ISerializable).IsAssignableFrom(type) && SerializationConstructor(type) != null) return Kind.Serializable;
            return Kind.Fields;
        }

        private static ConstructorInfo SerializationConstructor(Type type)
        {
            // Public and non-public constructors are both found; null when the type has none.
            return type.GetConstructor(BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic, null,
                new[] { typeof(SerializationInfo), typeof(StreamingContext) }, null);
        }

        /// <summary>
        /// The serializable instance fields of the type and its base types (no delegates, no pointers).
        /// </summary>
        private static FieldInfo[] FieldsOf(Type type)
        {
            lock (fieldCache)
            {
                if (fieldCache.TryGetValue(type, out FieldInfo[] known)) return known;
                List<FieldInfo> res = new List<FieldInfo>();
                // Walks from the type up to object or ValueType. DeclaredOnly lists each field
                // only at its declaring level, so each field appears once even when private fields
                // on different levels share a name.
                for (Type t = type; t != null && t != typeof(object) && t != typeof(ValueType); t = t.BaseType)
                {
                    foreach (FieldInfo fi in t.GetFields(BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic | BindingFlags.DeclaredOnly))
                    {
                        // Leaves out fields marked [NonSerialized], delegates, pointers, IntPtr
                        // and UIntPtr.
                        if (fi.IsNotSerialized || typeof(Delegate).IsAssignableFrom(fi.FieldType) || fi.FieldType.IsPointer
                            || fi.FieldType == typeof(IntPtr) || fi.FieldType == typeof(UIntPtr)) continue;
                        res.Add(fi);
                    }
                }
                FieldInfo[] arr = res.ToArray();
                fieldCache[type] = arr;
                return arr;
            }
        }

        /// <summary>
        /// The fields of the serializable base classes that an ISerializable class does not write:
        /// above the topmost class that implements ISerializable (e.g. the layer and style that
        /// IGeoObjectImpl holds for a curve).
        /// </summary>
        private static FieldInfo[] BaseFieldsOf(Type type)
        {
            // A base of an ISerializable class that does not itself implement ISerializable has no
            // ISerializable ancestors. The first such base therefore ends the search, and FieldsOf
            // covers it and everything above it. A base not marked [Serializable] contributes
            // nothing.
            for (Type t = type.BaseType; t != null && t != typeof(object); t = t.BaseType)
            {
                if (typeof(ISerializable).IsAssignableFrom(t)) continue;
                return t.IsSerializable ? FieldsOf(t) : new FieldInfo[0];
            }
            return new FieldInfo[0];
        }

        private static string FieldKey(Type type, FieldInfo fi)
        {
            // Own fields use the bare name and inherited ones get the declaring class's short name
            // as a prefix, so a field count declared in a base class Base is keyed Base.count and
            // does not clash with a count declared lower down.
            return fi.DeclaringType == type ? fi.Name : fi.DeclaringType.Name + "." + fi.Name;
        }

        private static bool IsBackReference(FieldInfo fi)
        {
            // Only fields declared with exactly these types count; a field of a derived or
            // different owner type is written normally.
            return fi.FieldType == typeof(IGeoObjectOwner) || fi.FieldType == typeof(Project);
        }

        private static bool IsPlainList(Type type)
        {
            // Only List<T> itself qualifies; a subclass of List<T> is written according to its
            // Kind.
            return type.IsGenericType && (type.GetGenericTypeDefinition() == typeof(List<>));
        }

        #endregion

        #region writing
        private void WriteValue(StringBuilder sb, object value)
        {
            // Scalars are handled before the reference check, so equal strings and boxed numbers
            // are written in full each time.
            switch (value)
            {
                case null: sb.Append("null"); return;
                case string s: WriteString(sb, s); return;
                case bool b: sb.Append(b ? "true" : "false"); return;
                case int i: sb.Append(i.ToString(CultureInfo.InvariantCulture)); return;
                case double d:
                    // NaN and the infinities have no JSON number form, so they go into a typed
                    // wrapper.
                    if (double.IsNaN(d) || double.IsInfinity(d))
                    {
                        WriteTyped(sb, typeof(double), d.ToString("R", CultureInfo.InvariantCulture));
                        return;
                    }
                    // "R" keeps enough digits to read back the same double. A whole number such as
                    // 3.0 prints as 3, so .0 is appended, and ReadValue uses the same three
                    // characters to tell doubles from ints.
                    string text = d.ToString("R", CultureInfo.InvariantCulture);
                    sb.Append(text);
                    if (text.IndexOfAny(new[] { '.', 'E', 'e' }) < 0) sb.Append(".0");
                    return;
            }
            Type type = value.GetType();
            // Enums are written by name. Floats, other primitives such as long, byte or char, and
            // decimal carry their type, so they read back as that type and not as int or double.
            if (type.IsEnum) { WriteTyped(sb, type, value.ToString()); return; }
            if (value is float f) { WriteTyped(sb, type, f.ToString("R", CultureInfo.InvariantCulture)); return; }
            if (type.IsPrimitive || type == typeof(decimal)) { WriteTyped(sb, type, Convert.ToString(value, CultureInfo.InvariantCulture)); return; }
            switch (value)
            {
                // These formats are read back by ParseTyped: DateTime and TimeSpan with the
                // matching patterns, Guid and Type by parsing and resolving the text.
                case DateTime dt: WriteTyped(sb, type, dt.ToString("o", CultureInfo.InvariantCulture)); return;
                case TimeSpan ts: WriteTyped(sb, type, ts.ToString("c", CultureInfo.InvariantCulture)); return;
                case Guid g: WriteTyped(sb, type, g.ToString()); return;
                case Type t: WriteTyped(sb, typeof(Type), TypeName(t)); return;
                // Delegates are never written and read back as null.
                case Delegate _: sb.Append("null"); return;
            }
            // Value types are never recorded, so a boxed struct that occurs twice is written twice
            // and reads back as two copies.
            if (!type.IsValueType && writtenIds.TryGetValue(value, out int existing))
            {
                sb.Append("{\"$Ref\":").Append(existing.ToString(CultureInfo.InvariantCulture)).Append('}');
                return;
            }
            if (!type.IsSerializable && !(value is IJsonSerialize) && !type.IsArray)
            {
                sb.Append("null"); // runtime state (views, locks, caches of non serializable types) is not written
                return;
            }
            sb.Append("{\"$Type\":");
            WriteString(sb, TypeName(type));
            if (!type.IsValueType)
            {
                // The id is recorded before any member is written, so a member that leads back to
                // this object becomes a reference and the recursion stops. Ids count up from 1 in
                // order of first occurrence.
                int id = writtenIds.Count + 1;
                writtenIds[value] = id;
                sb.Append(",\"$Id\":").Append(id.ToString(CultureInfo.InvariantCulture));
            }
            // [OnSerializing] methods run after the id is assigned and before any member is taken
            // from the object.
            CallMethodsWith<OnSerializingAttribute>(value);
            if (value is Array array)
            {
                // Arrays of more than one dimension also store their lengths, and WriteItems lists
                // the elements in the array's own enumeration order, with the last index fastest:
                // a 2×3 array writes [0,0], [0,1], [0,2], [1,0] and so on.
                if (array.Rank > 1)
                {
                    sb.Append(",\"$Lengths\":[");
                    for (int r = 0; r < array.Rank; ++r) sb.Append(r > 0 ? "," : "").Append(array.GetLength(r).ToString(CultureInfo.InvariantCulture));
                    sb.Append(']');
                }
                WriteItems(sb, array);
            }
            else if (IsPlainList(type)) WriteItems(sb, (IEnumerable)value);
            else
            {
                switch (KindOf(type))
                {
                    case Kind.Json:
                        JsonWriteData data = new JsonWriteData();
                        ((IJsonSerialize)value).GetObjectData(data);
                        // $Version comes from the type's JsonVersionAttribute, if it has one;
                        // ReadValue skips it like every other $ property.
                        JsonVersionAttribute version = type.GetCustomAttribute<JsonVersionAttribute>();
                        if (version != null) sb.Append(",\"$Version\":").Append(version.Version.ToString(CultureInfo.InvariantCulture));
                        // Properties are written in the order AddProperty received them,
                        // duplicates included.
                        foreach (KeyValuePair<string, object> property in data.Properties) WriteProperty(sb, property.Key, property.Value);
                        break;
                    case Kind.Serializable:
                        // The object's own GetObjectData entries come first, then the fields of
                        // its non-ISerializable base classes, keyed as FieldKey gives them.
                        SerializationInfo info = new SerializationInfo(type, new FormatterConverter());
                        ((ISerializable)value).GetObjectData(info, context);
                        foreach (SerializationEntry entry in info) WriteProperty(sb, entry.Name, entry.Value);
                        WriteFields(sb, value, type, BaseFieldsOf(type));
                        break;
                    default:
                        WriteFields(sb, value, type, FieldsOf(type));
                        break;
                }
            }
            sb.Append('}');
        }

        private void WriteFields(StringBuilder sb, object value, Type type, FieldInfo[] fields)
        {
            foreach (FieldInfo fi in fields)
            {
                // An owner is recorded in writtenIds before its members are written, so an owner
                // reached from above is already known here and is kept, while an owner never
                // reached is written as null.
                object fieldValue = fi.GetValue(value);
                // an owner outside the written graph is not followed
                if (fieldValue != null && IsBackReference(fi) && !writtenIds.ContainsKey(fieldValue)) fieldValue = null;
                WriteProperty(sb, FieldKey(type, fi), fieldValue);
            }
        }

        private void WriteItems(StringBuilder sb, IEnumerable items)
        {
            // Item arrays always follow $Type, or $Id, hence the leading comma.
            sb.Append(",\"$Values\":[");
            bool first = true;
            foreach (object item in items)
            {
                if (!first) sb.Append(',');
                first = false;
                WriteValue(sb, item);
            }
            sb.Append(']');
        }

        private void WriteProperty(StringBuilder sb, string name, object value)
        {
            // Each property starts with a comma because $Type is always written first.
            sb.Append(',');
            WriteString(sb, name);
            sb.Append(':');
            WriteValue(sb, value);
        }

        /// <summary>
        /// Used for values that have no JSON literal of their own. These wrappers carry no $Id, so
        /// such values are never shared.
        /// </summary>
        private static void WriteTyped(StringBuilder sb, Type type, string value)
        {
            sb.Append("{\"$Type\":");
            WriteString(sb, TypeName(type));
            sb.Append(",\"$Value\":");
            WriteString(sb, value);
            sb.Append('}');
        }

        private static void WriteString(StringBuilder sb, string s)
        {
            sb.Append('"');
            foreach (char c in s)
            {
                switch (c)
                {
                    case '"': sb.Append("\\\""); break;
                    case '\\': sb.Append("\\\\"); break;
                    case '\n': sb.Append("\\n"); break;
                    case '\r': sb.Append("\\r"); break;
                    case '\t': sb.Append("\\t"); break;
                    default:
                        if (c < 0x20) sb.Append("\\u").Append(((int)c).ToString("x4"));
                        else sb.Append(c);
                        break;
                }
            }
            sb.Append('"');
        }
        #endregion

        #region reading
        private object ReadValue(JsonElement element)
        {
            switch (element.ValueKind)
            {
                case JsonValueKind.Null:
                case JsonValueKind.Undefined: return null;
                case JsonValueKind.True: return true;
                case JsonValueKind.False: return false;
                case JsonValueKind.String: return element.GetString();
                case JsonValueKind.Number:
                    string raw = element.GetRawText();
                    // Mirrors the writer's .0 rule: text containing '.', 'E' or 'e' is a double;
                    // otherwise an int if it fits, else a long. So 5 reads as int, 5.0 as double
                    // and 3000000000 as long.
                    if (raw.IndexOfAny(new[] { '.', 'E', 'e' }) >= 0) return element.GetDouble();
                    if (element.TryGetInt32(out int i)) return i;
                    return element.GetInt64();
                case JsonValueKind.Array:
                    // A bare JSON array has no type. It becomes a List<object>, which ConvertTo
                    // can later turn into the field's array or list type.
                    List<object> list = new List<object>();
                    foreach (JsonElement item in element.EnumerateArray()) list.Add(ReadValue(item));
                    return list;
            }
            if (element.TryGetProperty("$Ref", out JsonElement reference))
            {
                // A reference must point to an object read earlier in document order. The writer
                // always puts the full object before its first reference.
                if (readObjects.TryGetValue(reference.GetInt32(), out object known)) return known;
                throw new SerializationException("JSON data refers to an object that was not read: " + reference.GetInt32());
            }
            if (!element.TryGetProperty("$Type", out JsonElement typeElement))
            {
                // an object without a type: its properties as a dictionary
                Dictionary<string, object> dict = new Dictionary<string, object>();
                foreach (JsonProperty property in element.EnumerateObject()) dict[property.Name] = ReadValue(property.Value);
                return dict;
            }
            Type type = ResolveType(typeElement.GetString());
            // Typed scalars carry no $Id.
            if (element.TryGetProperty("$Value", out JsonElement valueElement)) return ParseTyped(type, valueElement.GetString());
            // A missing $Id reads as 0, as it does for boxed structs.
            int id = element.TryGetProperty("$Id", out JsonElement idElement) ? idElement.GetInt32() : 0;
            if (type.IsArray)
            {
                List<JsonElement> items = element.GetProperty("$Values").EnumerateArray().ToList();
                Array array;
                // Multi-dimensional arrays take their lengths from $Lengths, and one-dimensional
                // arrays from the item count.
                if (element.TryGetProperty("$Lengths", out JsonElement lengths)) array = Array.CreateInstance(type.GetElementType(), lengths.EnumerateArray().Select(l => l.GetInt32()).ToArray());
                else array = Array.CreateInstance(type.GetElementType(), items.Count);
                // The array is registered before its items are read, so an item that refers back
                // to it resolves.
                Register(id, array);
                int[] index = new int[array.Rank];
                for (int k = 0; k < items.Count; ++k)
                {
                    // Item k becomes an index with the last dimension fastest, the order
                    // WriteItems used. For a 2×3 array, k = 4 gives index[1] = 4 % 3 = 1, then
                    // rest 1 gives index[0] = 1, so the item goes to [1,1].
                    int rest = k;
                    for (int r = array.Rank - 1; r >= 0; --r)
                    {
                        index[r] = rest % array.GetLength(r);
                        rest /= array.GetLength(r);
                    }
                    array.SetValue(ConvertTo(ReadValue(items[k]), type.GetElementType()), index);
                }
                return array;
            }
            if (element.TryGetProperty("$Values", out JsonElement values))
            {
                // A non-array with $Values is a list written through IsPlainList. It is created
                // empty by its parameterless constructor and filled with items converted to its
                // element type.
                IList list = (IList)Activator.CreateInstance(type);
                Register(id, list);
                Type itemType = type.IsGenericType ? type.GetGenericArguments()[0] : typeof(object);
                foreach (JsonElement item in values.EnumerateArray()) list.Add(ConvertTo(ReadValue(item), itemType));
                return list;
            }
            object obj;
            Kind kind = KindOf(type);
            // IJsonSerialize reference types that have a parameterless constructor are built with
            // it, so their field initializers run. Every other type is created without running any
            // constructor.
            if (kind == Kind.Json && !type.IsValueType && type.GetConstructor(BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic, null, Type.EmptyTypes, null) is ConstructorInfo ctor)
                obj = ctor.Invoke(null);
            else obj = FormatterServices.GetUninitializedObject(type);
            // The object is registered before its properties are read, so a cycle through it
            // resolves to this instance even though it is still unfilled at that moment.
            Register(id, obj);
            CallMethodsWith<OnDeserializingAttribute>(obj);
            switch (kind)
            {
                case Kind.Json:
                    {
                        JsonReadData data = new JsonReadData(this);
                        foreach (JsonProperty property in element.EnumerateObject())
                        {
                            // Meta properties such as $Type, $Id and $Version are skipped. All
                            // other properties are read first and then handed over together.
                            if (property.Name.StartsWith("$", StringComparison.Ordinal)) continue;
                            data.Properties[property.Name] = ReadValue(property.Value);
                        }
                        ((IJsonSerialize)obj).SetObjectData(data);
                        break;
                    }
                case Kind.Serializable:
                    {
                        SerializationInfo info = new SerializationInfo(type, new FormatterConverter());
                        // Properties whose keys match base-class fields go straight into those
                        // fields. The rest form the SerializationInfo, each entry typed by its
                        // read value, or by object when the value is null.
                        Dictionary<string, FieldInfo> baseFields = BaseFieldsOf(type).ToDictionary(fi => FieldKey(type, fi));
                        List<KeyValuePair<FieldInfo, object>> baseValues = new List<KeyValuePair<FieldInfo, object>>();
                        foreach (JsonProperty property in element.EnumerateObject())
                        {
                            if (property.Name.StartsWith("$", StringComparison.Ordinal)) continue;
                            object value = ReadValue(property.Value);
                            if (baseFields.TryGetValue(property.Name, out FieldInfo baseField)) baseValues.Add(new KeyValuePair<FieldInfo, object>(baseField, value));
                            else info.AddValue(property.Name, value, value?.GetType() ?? typeof(object));
                        }
                        // The serialization constructor runs on the instance already registered,
                        // so references made to it while its members were read stay valid. Base
                        // fields are set afterwards, so assignments in the constructor do not
                        // override the stored values.
                        SerializationConstructor(type).Invoke(obj, new object[] { info, context });
                        foreach (KeyValuePair<FieldInfo, object> baseValue in baseValues) baseValue.Key.SetValue(obj, ConvertTo(baseValue.Value, baseValue.Key.FieldType));
                        break;
                    }
                default:
                    {
                        Dictionary<string, FieldInfo> fields = FieldsOf(type).ToDictionary(fi => FieldKey(type, fi));
                        // Properties with no matching field are ignored, and fields with no
                        // property keep their zero default.
                        foreach (JsonProperty property in element.EnumerateObject())
                        {
                            if (property.Name.StartsWith("$", StringComparison.Ordinal)) continue;
                            object value = ReadValue(property.Value);
                            // a field moved into a base class since the file was written is found by its bare name
                            if (fields.TryGetValue(property.Name, out FieldInfo fi) || (fi = FieldsOf(type).FirstOrDefault(f => f.Name == property.Name)) != null) fi.SetValue(obj, ConvertTo(value, fi.FieldType));
                        }
                        break;
                    }
            }
            // An IObjectReference placeholder is swapped for the object it stands for, and later
            // references to this id get that object. IJsonSerialize objects are kept as they are.
            if (obj is IObjectReference objectReference && !(obj is IJsonSerialize))
            {
                obj = objectReference.GetRealObject(context);
                if (id != 0) readObjects[id] = obj;
            }
            return obj;
        }

        private void Register(int id, object obj)
        {
            // Objects without an id cannot be reached by a reference, but they still get their
            // callbacks in FinishReading.
            if (id != 0) readObjects[id] = obj;
            createdObjects.Add(obj);
        }

        private static object ParseTyped(Type type, string text)
        {
            // Every other primitive and decimal goes through Convert.ChangeType, so "42" typed
            // long becomes 42L. A char takes the first character of its text.
            if (type.IsEnum) return Enum.Parse(type, text);
            if (type == typeof(double)) return double.Parse(text, NumberStyles.Float, CultureInfo.InvariantCulture);
            if (type == typeof(DateTime)) return DateTime.Parse(text, CultureInfo.InvariantCulture, DateTimeStyles.RoundtripKind);
            if (type == typeof(TimeSpan)) return TimeSpan.ParseExact(text, "c", CultureInfo.InvariantCulture);
            if (type == typeof(Guid)) return Guid.Parse(text);
            if (type == typeof(Type)) return ResolveType(text);
            if (type == typeof(char)) return text[0];
            return Convert.ChangeType(text, type, CultureInfo.InvariantCulture);
        }

        /// <summary>
        /// Calls the [OnDeserialized] methods, then IDeserializationCallback, then the registered
        /// IJsonSerializeDone callbacks (framework collections first, so that dictionaries and sets are
        /// usable when the objects' callbacks run).
        /// </summary>
        private void FinishReading()
        {
            // Objects that registered an IJsonSerializeDone callback are left out of
            // IDeserializationCallback and get SerializationDone instead. Each callback receives
            // this serializer as its argument.
            foreach (object obj in createdObjects) CallMethodsWith<OnDeserializedAttribute>(obj);
            HashSet<object> registered = new HashSet<object>(doneCallbacks, ReferenceComparer.Instance);
            List<IDeserializationCallback> callbacks = createdObjects.OfType<IDeserializationCallback>().Where(o => !registered.Contains(o)).ToList();
            foreach (IDeserializationCallback callback in callbacks.Where(IsFrameworkType)) callback.OnDeserialization(this);
            foreach (IDeserializationCallback callback in callbacks.Where(o => !IsFrameworkType(o))) callback.OnDeserialization(this);
            foreach (IJsonSerializeDone done in doneCallbacks) done.SerializationDone(this);
        }

        private static bool IsFrameworkType(object obj)
        {
            Assembly assembly = obj.GetType().Assembly;
            // Framework types are the types from the assemblies of object, Uri and Enumerable.
            return assembly == typeof(object).Assembly || assembly == typeof(Uri).Assembly || assembly == typeof(Enumerable).Assembly;
        }

        private static void CallMethodsWith<T>(object obj) where T : System.Attribute
        {
            MethodInfo[] methods;
            lock (callbackCache)
            {
                // The lookup is cached for each pair of runtime type and attribute, and the
                // methods are invoked outside the lock.
                if (!callbackCache.TryGetValue((obj.GetType(), typeof(T)), out methods))
                {
                    List<MethodInfo> found = new List<MethodInfo>();
                    // The walk stops at types from the core library, so callback methods declared
                    // there are not looked up here.
                    for (Type t = obj.GetType(); t != null && t != typeof(object) && t.Assembly != typeof(object).Assembly; t = t.BaseType)
                    {
                        found.AddRange(t.GetMethods(BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic | BindingFlags.DeclaredOnly).Where(mi => mi.IsDefined(typeof(T), false)));
                    }
                    methods = found.ToArray();
                    callbackCache[(obj.GetType(), typeof(T))] = methods;
                }
            }
            // Each method receives the shared context as its only argument.
            foreach (MethodInfo mi in methods) mi.Invoke(obj, new object[] { context });
        }

        /// <summary>
        /// The value as the given type: numbers converted, lists and arrays converted element by element.
        /// </summary>
        internal static object ConvertTo(object value, Type type)
        {
            if (value == null)
            {
                // Null becomes the default of a non-nullable value type, such as 0 for int, and
                // stays null for other types.
                if (type.IsValueType && Nullable.GetUnderlyingType(type) == null) return Activator.CreateInstance(type);
                return null;
            }
            if (type.IsInstanceOfType(value)) return value;
            // A Nullable<T> target is handled as T.
            Type underlying = Nullable.GetUnderlyingType(type) ?? type;
            if (underlying.IsInstanceOfType(value)) return value;
            // An enum value comes from its name or from a number, such as the int 2 read for an
            // enum field.
            if (underlying.IsEnum)
            {
                if (value is string s) return Enum.Parse(underlying, s);
                return Enum.ToObject(underlying, Convert.ToInt64(value, CultureInfo.InvariantCulture));
            }
            // Numbers read as int or double are converted to the field's primitive type, so int 5
            // in a double field gives 5.0. A value out of the target's range makes
            // Convert.ChangeType throw.
            if (value is IConvertible && (underlying.IsPrimitive || underlying == typeof(decimal) || underlying == typeof(string)))
                return Convert.ChangeType(value, underlying, CultureInfo.InvariantCulture);
            // Untyped lists become arrays or concrete IList types element by element, so a
            // List<object> holding 1 and 2 gives [1.0, 2.0] for a double[] field.
            if (value is IEnumerable items && !(value is string))
            {
                if (underlying.IsArray)
                {
                    Type elementType = underlying.GetElementType();
                    List<object> all = items.Cast<object>().ToList();
                    Array array = Array.CreateInstance(elementType, all.Count);
                    for (int i = 0; i < all.Count; ++i) array.SetValue(ConvertTo(all[i], elementType), i);
                    return array;
                }
                if (typeof(IList).IsAssignableFrom(underlying) && !underlying.IsAbstract && !underlying.IsInterface)
                {
                    IList list = (IList)Activator.CreateInstance(underlying);
                    Type itemType = underlying.IsGenericType ? underlying.GetGenericArguments()[0] : typeof(object);
                    foreach (object item in items) list.Add(ConvertTo(item, itemType));
                    return list;
                }
            }
            return value; // the caller gets the value as it is (and fails with a clear cast error)
        }
        #endregion

        private sealed class JsonWriteData : IJsonWriteData
        {
            /// <summary>
            /// A list and not a dictionary, so the order of AddProperty calls and any repeated
            /// names are kept.
            /// </summary>
            public readonly List<KeyValuePair<string, object>> Properties = new List<KeyValuePair<string, object>>();

            public void AddProperty(string name, object value)
            {
                Properties.Add(new KeyValuePair<string, object>(name, value));
            }
        }

        private sealed class JsonReadData : IJsonReadData
        {
            /// <summary>
            /// Gives RegisterForSerializationDoneCallback access to the serializer's callback
            /// lists.
            /// </summary>
            private readonly JsonSerialize owner;
            /// <summary>
            /// Filled by ReadValue before SetObjectData is called; a name read twice keeps its last
            /// value.
            /// </summary>
            public readonly Dictionary<string, object> Properties = new Dictionary<string, object>();

            public JsonReadData(JsonSerialize owner)
            {
                this.owner = owner;
            }

            public bool HasProperty(string name)
            {
                return Properties.ContainsKey(name);
            }

            public object GetProperty(string name)
            {
                // A missing name gives null.
                return Properties.TryGetValue(name, out object value) ? value : null;
            }

            public T GetProperty<T>(string name)
            {
                // A missing name for a value type gives that type's default, through the null case
                // of ConvertTo.
                return (T)ConvertTo(GetProperty(name), typeof(T));
            }

            public T GetPropertyOrDefault<T>(string name)
            {
                // A missing name, a null value, or a value that ConvertTo leaves unconverted all
                // give default(T) in place of a cast error.
                if (!Properties.TryGetValue(name, out object value) || value == null) return default(T);
                object converted = ConvertTo(value, typeof(T));
                return converted is T t ? t : default(T);
            }

            public double GetDoubleProperty(string name)
            {
                return GetProperty<double>(name);
            }

            public int GetIntProperty(string name)
            {
                return GetProperty<int>(name);
            }

            public string GetStringProperty(string name)
            {
                // A value that is not a string gives null.
                return GetProperty(name) as string;
            }

            public void RegisterForSerializationDoneCallback(IJsonSerializeDone toCall)
            {
                // Registration is by identity and only an object's first registration counts, so
                // its callback runs once, in the order of first registration.
                if (toCall != null && owner.doneRegistered.Add(toCall)) owner.doneCallbacks.Add(toCall);
            }
        }

        private sealed class ReferenceComparer : IEqualityComparer<object>
        {
            public static readonly ReferenceComparer Instance = new ReferenceComparer();
            /// <summary>
            /// Uses identity and the runtime's identity hash, and ignores any Equals or GetHashCode
            /// the objects override.
            /// </summary>
            public new bool Equals(object x, object y) => ReferenceEquals(x, y);
            public int GetHashCode(object obj) => System.Runtime.CompilerServices.RuntimeHelpers.GetHashCode(obj);
        }
    }
}
