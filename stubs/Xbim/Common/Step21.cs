// Stands in for the Xbim toolkit's STEP part 21 writer and parser (Xbim.IO / Xbim.Common.Step21; the package is not
// served here): an IFC model written as an ISO 10303-21 physical file (header, #n=ENTITY(...) instances with their
// attribute values in schema order) and read back into entity instances. Written from CyneVia.Ifc's calls.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Text;
using Xbim.Ifc;

namespace Xbim.Common.Step21
{
    internal static class StepWriter
    {
        /// <summary>
        /// Whatever the extension of the path, the model is written here as STEP text; the Xbim
        /// store's SaveAs instead chooses IfcXML or zipped output when the path ends in .ifcxml or
        /// .ifczip.
        /// </summary>
        public static void Write(IfcStore model, string fileName, TextWriter w)
        {
            // In this stub the header is rebuilt from the editor credentials on every save, so a
            // store made by Open, which has no credentials, is written with empty author and
            // application fields; the Xbim store keeps a header object of its own, read from an
            // opened file and written back when saving.
            XbimEditorCredentials c = model.Credentials ?? new XbimEditorCredentials();
            w.Write("ISO-10303-21;\nHEADER;\n");
            w.Write("FILE_DESCRIPTION(('ViewDefinition [CoordinationView]'),'2;1');\n");
            w.Write("FILE_NAME(" + Text(fileName) + "," + Text(DateTime.Now.ToString("yyyy-MM-ddTHH:mm:ss", CultureInfo.InvariantCulture)) + ",(" +
                Text(c.EditorsFamilyName ?? "") + "),(" + Text(c.EditorsOrganisationName ?? "") + ")," + Text("Xbim stand-in") + "," +
                Text(((c.ApplicationFullName ?? "") + " " + (c.ApplicationVersion ?? "")).Trim()) + "," + Text("") + ");\n");
            w.Write("FILE_SCHEMA((" + Text(model.SchemaVersion == XbimSchemaVersion.Ifc4 ? "IFC4" : "IFC2X3") + "));\nENDSEC;\n\nDATA;\n");
            foreach (PersistEntity entity in model.Instances.Cast<PersistEntity>().OrderBy(e => e.EntityLabel))
            {
                Type type = entity.GetType();
                w.Write("#" + entity.EntityLabel + "=" + type.Name.ToUpperInvariant() + "(");
                PropertyInfo[] attributes = PersistEntity.AttributesOf(type);
                for (int i = 0; i < attributes.Length; i++)
                {
                    if (i > 0) w.Write(',');
                    bool optional = attributes[i].IsDefined(typeof(OptionalAttribute));
                    w.Write(PersistEntity.IsDerived(type, attributes[i]) ? "*" : Value(attributes[i].GetValue(entity), attributes[i].PropertyType, optional));
                }
                w.Write(");\n");
            }
            w.Write("ENDSEC;\nEND-ISO-10303-21;\n");
        }

        private static string Value(object value, Type declared, bool optional)
        {
            switch (value)
            {
                case null: return Nullable.GetUnderlyingType(declared) == typeof(bool) && !optional ? ".U." : "$";
                case PersistEntity e: return "#" + e.EntityLabel;
                case string s: return Text(s);
                case bool b: return b ? ".T." : ".F.";
                case Enum e: return "." + e + ".";
                case double d: return Real(d);
                case float f: return Real(f);
                case int or long: return Convert.ToString(value, CultureInfo.InvariantCulture);
                case ExpressValue v: return v.GetType().Name.ToUpperInvariant() + "(" + Value(v.Value, v.Value?.GetType() ?? typeof(object), false) + ")";
                case IList list:
                    if (list.Count == 0 && optional) return "$";
                    Type item = declared.IsGenericType ? declared.GetGenericArguments()[0] : typeof(object);
                    return "(" + string.Join(",", list.Cast<object>().Select(o => Value(o, item, false))) + ")";
                default: throw new InvalidOperationException("No STEP form for " + value.GetType().FullName);
            }
        }

        /// <summary>A REAL always has a decimal point: 1 is written "1.", 1E-05 "1.E-05".</summary>
        private static string Real(double d)
        {
            string s = d.ToString("R", CultureInfo.InvariantCulture);
            if (s.Contains('.')) return s;
            int e = s.IndexOf('E');
            return e < 0 ? s + "." : s.Substring(0, e) + "." + s.Substring(e);
        }

        /// <summary>
        /// A STRING in quotes: ' and \ are doubled, characters outside printable ASCII are written as \X2\hhhh\X0\.
        /// </summary>
        internal static string Text(string s)
        {
            var sb = new StringBuilder("'");
            for (int i = 0; i < s.Length; i++)
            {
                char ch = s[i];
                if (ch == '\'') sb.Append("''");
                else if (ch == '\\') sb.Append("\\\\");
                else if (ch >= 32 && ch < 127) sb.Append(ch);
                else
                {
                    sb.Append("\\X2\\");
                    while (i < s.Length && (s[i] < 32 || s[i] >= 127)) sb.Append(((int)s[i++]).ToString("X4"));
                    i--;
                    sb.Append("\\X0\\");
                }
            }
            return sb.Append('\'').ToString();
        }
    }

    internal static class StepReader
    {
        public static XbimSchemaVersion Schema(string text)
        {
            int at = text.IndexOf("FILE_SCHEMA", StringComparison.Ordinal);
            if (at < 0) throw new InvalidDataException("No FILE_SCHEMA in the IFC header.");
            string header = text.Substring(at, text.IndexOf(';', at) - at).ToUpperInvariant();
            if (header.Contains("IFC2X3")) return XbimSchemaVersion.Ifc2X3;
            if (header.Contains("IFC4")) return XbimSchemaVersion.Ifc4;
            throw new InvalidDataException("Schema not supported: " + header);
        }

        private sealed record Ref(int Label);
        private sealed record Typed(string Name, object Value);
        private sealed record EnumText(string Name);
        private sealed class Derived { }

        /// <summary>Creates every instance of the DATA section, then fills their attributes (references resolved).</summary>
        public static void Read(IfcStore model, string text)
        {
            Assembly schema = IfcStore.SchemaAssembly(model.SchemaVersion);
            Dictionary<string, Type> types = schema.GetTypes().Where(t => t.IsPublic && !t.IsAbstract &&
                (typeof(PersistEntity).IsAssignableFrom(t) || typeof(ExpressValue).IsAssignableFrom(t)))
                .ToDictionary(t => t.Name.ToUpperInvariant());
            int data = text.IndexOf("DATA;", StringComparison.Ordinal);
            if (data < 0) throw new InvalidDataException("No DATA section in the IFC file.");
            var parser = new Parser(text, data + 5);
            var read = new List<(PersistEntity entity, List<object> args)>();
            var byLabel = new Dictionary<int, PersistEntity>();
            while (parser.NextInstance(out int label, out string name, out List<object> args))
            {
                if (!types.TryGetValue(name, out Type type) || !typeof(PersistEntity).IsAssignableFrom(type))
                    throw new InvalidDataException("Unknown entity " + name + " (#" + label + ").");
                var entity = (PersistEntity)Activator.CreateInstance(type);
                model.Instances.Add(entity, label);
                byLabel.Add(label, entity);
                read.Add((entity, args));
            }
            foreach ((PersistEntity entity, List<object> args) in read)
            {
                PropertyInfo[] attributes = PersistEntity.AttributesOf(entity.GetType());
                if (attributes.Length != args.Count)
                    throw new InvalidDataException($"#{entity.EntityLabel}: {args.Count} values for {attributes.Length} attributes.");
                for (int i = 0; i < args.Count; i++)
                {
                    if (args[i] is Derived || args[i] == null) continue;
                    PropertyInfo p = attributes[i];
                    if (typeof(IList).IsAssignableFrom(p.PropertyType)) Fill((IList)p.GetValue(entity), p.PropertyType, args[i], byLabel, types);
                    else p.SetValue(entity, Convert(args[i], p.PropertyType, byLabel, types));
                }
            }
        }

        private static void Fill(IList target, Type listType, object value, Dictionary<int, PersistEntity> byLabel, Dictionary<string, Type> types)
        {
            Type item = listType.GetGenericArguments()[0];
            foreach (object v in (List<object>)value)
            {
                if (typeof(IList).IsAssignableFrom(item))
                {
                    var inner = (IList)Activator.CreateInstance(item);
                    Fill(inner, item, v, byLabel, types);
                    target.Add(inner);
                }
                else target.Add(Convert(v, item, byLabel, types));
            }
        }

        private static object Convert(object value, Type target, Dictionary<int, PersistEntity> byLabel, Dictionary<string, Type> types)
        {
            target = Nullable.GetUnderlyingType(target) ?? target;
            switch (value)
            {
                case null: return null;
                case Ref r: return byLabel.TryGetValue(r.Label, out PersistEntity e) ? e : throw new InvalidDataException("Missing instance #" + r.Label);
                case Typed t:
                    if (!types.TryGetValue(t.Name, out Type valueType)) throw new InvalidDataException("Unknown value type " + t.Name);
                    ConstructorInfo ctor = valueType.GetConstructors().Single(c => c.GetParameters().Length == 1);
                    return ctor.Invoke([Convert(t.Value, ctor.GetParameters()[0].ParameterType, byLabel, types)]);
                case EnumText en:
                    if (target == typeof(bool)) return en.Name == "T" ? true : en.Name == "F" ? false : null;
                    return Enum.Parse(target, en.Name);
                default: return target == typeof(object) ? value : System.Convert.ChangeType(value, target, CultureInfo.InvariantCulture);
            }
        }

        private sealed class Parser(string text, int position)
        {
            private int i = position;

            private void White()
            {
                while (i < text.Length)
                {
                    if (char.IsWhiteSpace(text[i])) i++;
                    else if (text[i] == '/' && i + 1 < text.Length && text[i + 1] == '*') { int end = text.IndexOf("*/", i + 2, StringComparison.Ordinal); i = end < 0 ? text.Length : end + 2; }
                    else break;
                }
            }

            private void Expect(char c)
            {
                White();
                if (i >= text.Length || text[i] != c) throw new InvalidDataException($"'{c}' expected at {i} of the IFC file.");
                i++;
            }

            private string Word()
            {
                White();
                int s = i;
                while (i < text.Length && (char.IsLetterOrDigit(text[i]) || text[i] == '_' || text[i] == '-')) i++;
                return text.Substring(s, i - s);
            }

            public bool NextInstance(out int label, out string name, out List<object> args)
            {
                label = 0; name = null; args = null;
                White();
                if (i >= text.Length || text[i] != '#') return false;
                i++;
                label = int.Parse(Word(), CultureInfo.InvariantCulture);
                Expect('=');
                name = Word().ToUpperInvariant();
                args = List();
                Expect(';');
                return true;
            }

            private List<object> List()
            {
                Expect('(');
                var values = new List<object>();
                White();
                if (text[i] == ')') { i++; return values; }
                while (true)
                {
                    values.Add(Value());
                    White();
                    if (text[i] == ',') { i++; continue; }
                    Expect(')');
                    return values;
                }
            }

            private object Value()
            {
                White();
                char c = text[i];
                if (c == '(') return List();
                if (c == '$') { i++; return null; }
                if (c == '*') { i++; return new Derived(); }
                if (c == '#') { i++; return new Ref(int.Parse(Word(), CultureInfo.InvariantCulture)); }
                if (c == '\'') return Text();
                if (c == '.') { i++; int s = i; while (text[i] != '.') i++; return new EnumText(text.Substring(s, i++ - s)); }
                if (char.IsLetter(c)) { string name = Word().ToUpperInvariant(); Expect('('); object v = Value(); Expect(')'); return new Typed(name, v); }
                int start = i;
                while (i < text.Length && (char.IsDigit(text[i]) || text[i] is '+' or '-' or '.' or 'E' or 'e')) i++;
                string number = text.Substring(start, i - start);
                if (number.Length == 0) throw new InvalidDataException($"Value expected at {start} of the IFC file.");
                if (number.IndexOfAny(['.', 'E', 'e']) < 0) return long.Parse(number, CultureInfo.InvariantCulture);
                return double.Parse(number.Replace(".E", ".0E").Replace(".e", ".0e"), CultureInfo.InvariantCulture);
            }

            /// <summary>A STRING: '' is a quote, \\ a backslash, \X2\hhhh...\X0\ UCS-2 characters, \X\hh one byte.</summary>
            private string Text()
            {
                // Only the doubled quote, the doubled backslash, \X2\ and \X\ are decoded here, so
                // the \S\ and \X4\ escapes of ISO 10303-21 stay in the string as plain text,
                // unlike Xbim's reader, which decodes them.
                i++;
                var sb = new StringBuilder();
                while (i < text.Length)
                {
                    char c = text[i++];
                    if (c == '\'')
                    {
                        if (i < text.Length && text[i] == '\'') { sb.Append('\''); i++; continue; }
                        return sb.ToString();
                    }
                    if (c == '\\' && i < text.Length)
                    {
                        if (text[i] == '\\') { sb.Append('\\'); i++; continue; }
                        if (string.CompareOrdinal(text, i, "X2\\", 0, 3) == 0)
                        {
                            i += 3;
                            while (text[i] != '\\') { sb.Append((char)System.Convert.ToInt32(text.Substring(i, 4), 16)); i += 4; }
                            i += 4; // \X0\
                            continue;
                        }
                        if (string.CompareOrdinal(text, i, "X\\", 0, 2) == 0) { sb.Append((char)System.Convert.ToInt32(text.Substring(i + 2, 2), 16)); i += 4; continue; }
                    }
                    sb.Append(c);
                }
                throw new InvalidDataException("Unterminated string in the IFC file.");
            }
        }
    }
}
