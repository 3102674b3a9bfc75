using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Text;

namespace RalveLin.GeoObject
{
    /// <summary>
    /// Reads the DATA section of an ISO 10303-21 file into its instances: "#n=NAME(args);" or, for complex instances,
    /// "#n=(NAME1(args)NAME2(args)...);". Values are double, string, <see cref="Enum"/> (.X.), bool (.T./.F.),
    /// <see cref="Ref"/> (#n), <see cref="Entity"/> (typed parameters), List&lt;object&gt; and null ($ and *).
    /// Malformed text throws an InvalidDataException that names the line.
    /// </summary>
    internal class StepParser
    {
        /// <summary>
        /// Holds the instance number exactly as read; whether an instance with that number exists
        /// is not looked up here.
        /// </summary>
        internal sealed class Ref { public int Id; public Ref(int id) { Id = id; } }
        /// <summary>
        /// Holds the text between the dots of an enumeration value, without the dots; .T. and .F.
        /// become bool instead (see Value).
        /// </summary>
        internal sealed class Enum { public string Value; public Enum(string value) { Value = value; } }
        /// <summary>
        /// One named record with its parameter list, used both for the parts of an instance and for
        /// typed parameters nested inside values.
        /// </summary>
        internal sealed class Entity
        {
            public string Name;
            public List<object> Args;
            public Entity(string name, List<object> args) { Name = name; Args = args; }
        }

        /// <summary>
        /// The whole file content; never null, because the constructor maps null to an empty
        /// string.
        /// </summary>
        private readonly string text;
        /// <summary>
        /// The read cursor shared by every reader method: each one starts at i and leaves it just
        /// past what it consumed.
        /// </summary>
        private int i;

        /// <summary>The instances by number; a simple instance is a list of one entity.</summary>
        public Dictionary<int, List<Entity>> Instances { get; } = new Dictionary<int, List<Entity>>();

        public StepParser(string text)
        {
            // With null mapped to an empty text, Parse later fails with the header error instead
            // of a null reference.
            this.text = text ?? "";
        }

        public static StepParser ReadFile(string fileName)
        {
            // Reads the whole file as UTF-8 and parses it immediately, so the returned parser
            // already has Instances filled; a parse error propagates as InvalidDataException.
            StepParser res = new StepParser(File.ReadAllText(fileName, Encoding.UTF8));
            res.Parse();
            return res;
        }

        public void Parse()
        {
            SkipWhite();
            // Only whitespace and comments may come before the header line, and the comparison is
            // ordinal and case-sensitive.
            if (!text.Substring(i).StartsWith("ISO-10303-21;", StringComparison.Ordinal)) throw Error("the file does not start with ISO-10303-21;");
            int data = text.IndexOf("DATA;", i, StringComparison.Ordinal);
            if (data < 0) throw Error("the file has no DATA section");
            // Everything between the header and DATA; is skipped unread, and the cursor moves just
            // past the five characters of DATA;.
            i = data + 5;
            while (true)
            {
                SkipWhite();
                if (i >= text.Length) throw Error("the DATA section is not closed by ENDSEC;");
                if (text[i] != '#')
                {
                    // A token that is not # ends the section only if it is exactly ENDSEC;
                    // (ordinal, upper case); anything else is an error.
                    if (string.CompareOrdinal(text, i, "ENDSEC;", 0, 7) == 0) return;
                    throw Error("an instance must start with #");
                }
                i++;
                // Reads digits only, with no sign; for example "#12=" gives 12.
                int id = Integer();
                SkipWhite();
                Expect('=');
                SkipWhite();
                List<Entity> entities = new List<Entity>();
                // A parenthesis right after = marks a complex instance: a sequence of NAME(args)
                // parts up to the closing parenthesis, each becoming one Entity in order.
                if (text[i] == '(')
                {
                    i++;
                    SkipWhite();
                    // The loop also stops at the end of the text, and Expect then reports the
                    // missing parenthesis.
                    while (i < text.Length && text[i] != ')')
                    {
                        string name = Keyword();
                        entities.Add(new Entity(name, List()));
                        SkipWhite();
                    }
                    Expect(')');
                }
                else
                {
                    // A simple instance is one keyword with its parameter list, stored as a list
                    // of one entity.
                    string name = Keyword();
                    entities.Add(new Entity(name, List()));
                }
                SkipWhite();
                Expect(';');
                // A repeated number is rejected rather than overwriting the first definition.
                if (Instances.ContainsKey(id)) throw Error("the instance #" + id + " is defined twice");
                Instances[id] = entities;
            }
        }

        private InvalidDataException Error(string message)
        {
            int line = 1;
            for (int k = 0; k < Math.Min(i, text.Length); k++) if (text[k] == '\n') line++;
            return new InvalidDataException("STEP line " + line.ToString(CultureInfo.InvariantCulture) + ": " + message + ".");
        }

        private void SkipWhite()
        {
            while (i < text.Length)
            {
                if (char.IsWhiteSpace(text[i])) i++;
                else if (text[i] == '/' && i + 1 < text.Length && text[i + 1] == '*')
                {
                    int end = text.IndexOf("*/", i + 2, StringComparison.Ordinal);
                    // An unclosed comment moves the cursor to the end of the text instead of
                    // throwing; the caller then meets the end.
                    i = end < 0 ? text.Length : end + 2;
                }
                else break;
            }
        }

        private void Expect(char c)
        {
            // Fails at the end of the text as well as on a different character; on success it
            // consumes exactly one character.
            if (i >= text.Length || text[i] != c) throw Error("'" + c + "' expected");
            i++;
        }

        private int Integer()
        {
            int s = i;
            while (i < text.Length && char.IsDigit(text[i])) i++;
            // A sign or leading whitespace gives this error, because only digits are taken;
            // int.Parse throws OverflowException for a number too large for an int.
            if (s == i) throw Error("an instance number expected");
            return int.Parse(text.Substring(s, i - s), CultureInfo.InvariantCulture);
        }

        private string Keyword()
        {
            SkipWhite();
            int s = i;
            while (i < text.Length && (char.IsLetterOrDigit(text[i]) || text[i] == '_' || text[i] == '!')) i++;
            if (s == i) throw Error("an entity name expected");
            // Upper-casing here means callers compare entity names in upper case.
            return text.Substring(s, i - s).ToUpperInvariant();
        }

        private List<object> List()
        {
            SkipWhite();
            // Reads '(' value {',' value} ')'; "()" returns an empty list, and a trailing comma
            // makes Value fail on the ')'.
            Expect('(');
            List<object> res = new List<object>();
            SkipWhite();
            if (i < text.Length && text[i] == ')') { i++; return res; }
            while (true)
            {
                res.Add(Value());
                SkipWhite();
                if (i >= text.Length) throw Error("the list is not closed");
                if (text[i] == ',') { i++; continue; }
                if (text[i] == ')') { i++; return res; }
                throw Error("',' or ')' expected");
            }
        }

        private object Value()
        {
            SkipWhite();
            if (i >= text.Length) throw Error("a value expected");
            char c = text[i];
            // Chooses the value kind from its first character; lists and typed parameters recurse
            // through List.
            switch (c)
            {
                case '(': return List();
                case '$':
                // Unset ($) and derived (*) both become null, so the two cannot be told apart
                // afterwards.
                case '*': i++; return null;
                case '#': i++; return new Ref(Integer());
                case '\'':
                    {
                        i++;
                        StringBuilder s = new StringBuilder();
                        while (true)
                        {
                            if (i >= text.Length) throw Error("the string is not closed");
                            if (text[i] == '\'')
                            {
                                // A doubled quote inside a string stands for one quote, e.g.
                                // 'it''s' reads as it's; no other escape sequence is translated.
                                if (i + 1 < text.Length && text[i + 1] == '\'') { s.Append('\''); i += 2; continue; }
                                i++;
                                return s.ToString();
                            }
                            s.Append(text[i++]);
                        }
                    }
                case '.':
                    {
                        int end = text.IndexOf('.', i + 1);
                        if (end < 0) throw Error("the enumeration is not closed");
                        string e = text.Substring(i + 1, end - i - 1);
                        i = end + 1;
                        // Only the exact texts T and F become bool; everything else is an Enum,
                        // e.g. .CARTESIAN. gives Enum("CARTESIAN").
                        if (e == "T") return true;
                        if (e == "F") return false;
                        return new Enum(e);
                    }
                case '"':
                    {
                        int end = text.IndexOf('"', i + 1);
                        if (end < 0) throw Error("the binary is not closed");
                        string b = text.Substring(i + 1, end - i - 1);
                        i = end + 1;
                        // A binary value comes back as the raw characters between the quotes, the
                        // same type as a string.
                        return b;
                    }
            }
            // A letter starts a typed parameter such as LENGTH_MEASURE(2.5), returned as an Entity
            // with its arguments.
            if (char.IsLetter(c)) return new Entity(Keyword(), List());
            int start = i;
            while (i < text.Length && (char.IsDigit(text[i]) || "+-.eE".IndexOf(text[i]) >= 0)) i++;
            // Digits, signs, dots and exponent letters are taken and must parse as a whole:
            // "1.5E-3" gives 0.0015 and "2." gives 2.0; integers also come back as double.
            if (!double.TryParse(text.Substring(start, i - start), NumberStyles.Float, CultureInfo.InvariantCulture, out double d)) throw Error("a number expected");
            return d;
        }
    }
}
