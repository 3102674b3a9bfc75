using System;
using System.Collections.Generic;

namespace RalveLin.Sxf {
  public static partial class SxfProjectExporter {
    private sealed partial class ExportContext {
      /// <summary>
      /// One single-line text per line of a multi-line text, placed one line distance apart (empty lines are skipped but keep their place).
      /// </summary>
      static IEnumerable<GeoObject.IGeoObject> SplitTextLines(GeoObject.Text text) {
        string[] lines = text.TextString.Replace("\r\n", "\n").Split('\n', '\r');
        GeoVector down = text.GlyphDirection;
        for (int i = 0; i < lines.Length; i++) {
          if (lines[i].Length == 0) continue;
          var line = (GeoObject.Text)text.Clone();
          line.TextString = lines[i];
          // 1.2 text heights per line, as MText spaces its lines
          line.Location = text.Location - (i * 1.2) * down;
          yield return line;
        }
      }
    }
  }
}
