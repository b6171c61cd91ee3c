/*
 * Builds an id-to-comment map from the XML documentation file that sits beside this assembly, and
 * computes the same kind of ids for reflected types, properties and methods so callers can look
 * comments up. EndpointDocumentation.Load runs once, when Cache is first touched. It parses each
 * member element into an XmlComment, keyed by its name attribute with any "~ReturnType" tail
 * removed by StripReturnType. DocIdExtensions builds "T:", "P:" and "M:" ids through one recursive
 * TypeName. Its flag chooses between generic arity ("List`1") for declaring types and brace-listed
 * arguments ("List{System.Int32}") for parameter types.
 */
using System.Reflection;
using System.Text;
using System.Xml.Linq;

#nullable enable

namespace OpenApiExtensions
{
    // What A.cs calls: the XML documentation comments by member id (read from the assembly's .xml
    // documentation file beside it, when it was built with one) and the ids of the members.
    internal sealed record XmlParameterComment(string? Name, string? Description, string? Example, bool Deprecated);

    internal sealed record XmlResponseComment(string Code, string? Description, string? Example);

    internal sealed record XmlComment(string? Summary, string? Description, string? Remarks, string? Returns, string? Value,
        bool Deprecated, List<string>? Examples, List<XmlParameterComment>? Parameters, List<XmlResponseComment>? Responses);

    internal static class EndpointDocumentation
    {
        /// <summary>
        /// Filled once by the static initializer; with no .xml file beside the assembly it stays
        /// empty and every lookup misses.
        /// </summary>
        public static readonly Dictionary<string, XmlComment> Cache = Load();

        private static Dictionary<string, XmlComment> Load()
        {
            var cache = new Dictionary<string, XmlComment>();
            string file = Path.ChangeExtension(typeof(EndpointDocumentation).Assembly.Location, ".xml");
            if (!File.Exists(file)) return cache;
            // Collapses every whitespace run, line breaks included, into one space and trims the
            // ends, so "\n   Gets  the\n id " becomes "Gets the id". Value joins all nested text,
            // so a tag such as <see/> that has no text adds nothing.
            static string? Text(XElement? e) => e == null ? null : string.Join(" ", e.Value.Split((char[]?)null, StringSplitOptions.RemoveEmptyEntries));
            foreach (var m in XDocument.Load(file).Descendants("member"))
            {
                string? name = (string?)m.Attribute("name");
                if (name == null) continue;
                // Text cannot return null here because each element passed to it exists.
                var examples = m.Elements("example").Select(e => Text(e)!).ToList();
                var parameters = m.Elements("param").Select(p => new XmlParameterComment((string?)p.Attribute("name"), Text(p),
                    (string?)p.Attribute("example"), (string?)p.Attribute("deprecated") == "true")).ToList();
                // A response without a code attribute is kept with an empty code.
                var responses = m.Elements("response").Select(r => new XmlResponseComment((string?)r.Attribute("code") ?? "", Text(r), null)).ToList();
                // Indexer assignment rather than Add, so a repeated id keeps the last member read
                // instead of throwing.
                cache[DocIdExtensions.StripReturnType(name)] = new XmlComment(Text(m.Element("summary")), null, Text(m.Element("remarks")),
                    Text(m.Element("returns")), Text(m.Element("value")), m.Element("deprecated") != null, examples, parameters, responses);
            }
            return cache;
        }
    }

    internal static class DocIdExtensions
    {
        public static string GetTypeDocId(Type type) => "T:" + TypeName(type, false);

        /// <summary>
        /// Built from a name alone with no parameter list, so it matches only non-indexed
        /// properties.
        /// </summary>
        public static string GetPropertyDocIdByName(Type containerType, string propertyName) => "P:" + TypeName(containerType, false) + "." + propertyName;

        public static string GetPropertyDocId(PropertyInfo property)
        {
            var index = property.GetIndexParameters();
            // Indexers list their parameter types: an int indexer named Item on Ns.C gives
            // "P:Ns.C.Item(System.Int32)".
            return "P:" + TypeName(property.DeclaringType!, false) + "." + property.Name +
                (index.Length == 0 ? "" : "(" + string.Join(",", index.Select(p => TypeName(p.ParameterType, true))) + ")");
        }

        public static string GetMethodDocId(MethodInfo method)
        {
            // Dots in the method name become '#', as for explicit interface implementations whose
            // name carries the interface's full name.
            var sb = new StringBuilder("M:").Append(TypeName(method.DeclaringType!, false)).Append('.').Append(method.Name.Replace('.', '#'));
            // Generic methods add their arity after two backticks: M<T> gives "M``1".
            if (method.IsGenericMethod) sb.Append("``").Append(method.GetGenericArguments().Length);
            var ps = method.GetParameters();
            // A method with no parameters gets no parentheses. Example: void M<T>(List<T> x) on
            // Ns.C gives "M:Ns.C.M``1(System.Collections.Generic.List{``0})".
            if (ps.Length > 0) sb.Append('(').Append(string.Join(",", ps.Select(p => TypeName(p.ParameterType, true)))).Append(')');
            // Conversion operators can differ only in return type, so their id adds "~" and that
            // type.
            if (method.Name is "op_Implicit" or "op_Explicit") sb.Append('~').Append(TypeName(method.ReturnType, true));
            return sb.ToString();
        }

        /// <summary>Drops the "~ReturnType" tail that conversion operators carry in their id.</summary>
        public static string StripReturnType(string docId)
        {
            int i = docId.IndexOf('~');
            return i < 0 ? docId : docId.Substring(0, i);
        }

        // Names as the C# compiler writes them in documentation ids: nested types with '.', generic
        // definitions with `n, constructed generics with {args}, by-ref with @.
        private static string TypeName(Type t, bool constructed)
        {
            // By-ref parameters (ref, out, in) end in "@".
            if (t.IsByRef) return TypeName(t.GetElementType()!, constructed) + "@";
            // One-dimensional arrays give "[]"; higher ranks list a "0:" per dimension, so int[,]
            // gives "System.Int32[0:,0:]".
            if (t.IsArray) return TypeName(t.GetElementType()!, constructed) + (t.GetArrayRank() == 1 ? "[]" : "[" + string.Join(",", Enumerable.Repeat("0:", t.GetArrayRank())) + "]");
            if (t.IsPointer) return TypeName(t.GetElementType()!, constructed) + "*";
            // Method type parameters are "``" plus their position, type parameters a single "`":
            // in C<T>.M<U>, T is "`0" and U is "``0".
            if (t.IsGenericParameter) return (t.DeclaringMethod != null ? "``" : "`") + t.GenericParameterPosition;
            // Nested types hang off their declaring type with '.', not the '+' reflection uses;
            // types outside any namespace get no prefix.
            string outer = t.IsNested ? TypeName(t.DeclaringType!, false) + "." : (string.IsNullOrEmpty(t.Namespace) ? "" : t.Namespace + ".");
            string name = t.Name;
            // Only constructed generics with the flag set lose the "`n" tail and list their
            // arguments; definitions and declaring types keep t.Name, such as "List`1".
            if (constructed && t.IsGenericType && !t.IsGenericTypeDefinition)
            {
                int tick = name.IndexOf('`');
                if (tick >= 0) name = name.Substring(0, tick);
                return outer + name + "{" + string.Join(",", t.GetGenericArguments().Select(a => TypeName(a, true))) + "}";
            }
            return outer + name;
        }
    }
}
