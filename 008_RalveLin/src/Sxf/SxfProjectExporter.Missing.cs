using System;
using System.Collections.Generic;

namespace RalveLin.Sxf {
  public static partial class SxfProjectExporter {
    private sealed partial class ExportContext {
      /// <summary>
      /// One single-line text per line of a multi-line text, placed one line distance apart.
      /// </summary>
      static IEnumerable<GeoObject.IGeoObject> SplitTextLines(GeoObject.Text text) {
        throw new NotImplementedException();
      }
    }
  }
}
