/*
 * Collects the remaining text elements of a TextElementEnumerator into an array, one string per
 * grapheme cluster.
 */
using System.Globalization;
namespace RalveLin.Sxf;
internal static class SxfTextElements {
    internal static string[] AsStrings(this TextElementEnumerator enumerator) {
        var result=new List<string>();
        while(enumerator.MoveNext())result.Add(enumerator.GetTextElement());
        return result.ToArray();
    }
}
