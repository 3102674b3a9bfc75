using System;
using System.Collections.Generic;
using System.Drawing.Printing;
using System.Globalization;
using System.Linq;
using RalveLin.UserInterface;

namespace RalveLin.Forms
{
	/// <summary>
	/// The paper sizes offered for printing: those of the chosen printer (when it can be asked), the
	/// usual ISO/JIS/US sizes, and the size the drawing asks for if it is none of them.
	/// </summary>
	public static class PaperSizeCatalog
	{
		public sealed class Entry
		{
			public Entry(string label, double widthMillimeters, double heightMillimeters)
			{
				Label = label;
				WidthMillimeters = widthMillimeters;
				HeightMillimeters = heightMillimeters;
			}

			public string Label { get; }
			public double WidthMillimeters { get; }
			public double HeightMillimeters { get; }
			public override string ToString() => Label;
		}

		private static readonly Entry[] standardSizes =
		{
			new Entry("A0", 841, 1189), new Entry("A1", 594, 841), new Entry("A2", 420, 594), new Entry("A3", 297, 420), new Entry("A4", 210, 297),
			new Entry("B4 (JIS)", 257, 364), new Entry("B5 (JIS)", 182, 257), new Entry("Letter", 215.9, 279.4), new Entry("Legal", 215.9, 355.6),
		};

		/// <summary>Printer sizes first, then the standard sizes it lacks (portrait widths, within 0.5 mm counted as one size), then
		/// the preferred size as it is oriented, which the print page selects: a listed size turned (A4 横 for 297 x 210) or a user-defined one.</summary>
		public static IReadOnlyList<Entry> Build(PrinterSettings printerSettings, double preferredWidthMillimeters, double preferredHeightMillimeters)
		{
			List<Entry> result = new List<Entry>();
			foreach (Entry entry in PrinterSizes(printerSettings).Concat(standardSizes)) AddDistinct(result, entry);
			if (preferredWidthMillimeters > 0 && preferredHeightMillimeters > 0 && !result.Any(e => Same(e, preferredWidthMillimeters, preferredHeightMillimeters) && (e.WidthMillimeters > e.HeightMillimeters) == (preferredWidthMillimeters > preferredHeightMillimeters)))
			{
				Entry turned = result.FirstOrDefault(e => Same(e, preferredWidthMillimeters, preferredHeightMillimeters));
				string label = turned != null ? turned.Label + " " + DialogText.Get(preferredWidthMillimeters > preferredHeightMillimeters ? "横" : "縦") : DialogText.Get("ユーザー定義") + string.Format(CultureInfo.InvariantCulture, " ({0:0.#} x {1:0.#} mm)", preferredWidthMillimeters, preferredHeightMillimeters);
				result.Add(new Entry(label, preferredWidthMillimeters, preferredHeightMillimeters));
			}
			return result;
		}

		private static IEnumerable<Entry> PrinterSizes(PrinterSettings printerSettings)
		{
			List<Entry> sizes = new List<Entry>();
			if (printerSettings == null) return sizes;
			try
			{
				foreach (PaperSize size in printerSettings.PaperSizes)
				{
					if (size.Width <= 0 || size.Height <= 0 || size.Kind == PaperKind.Custom) continue;
					// PaperSize is in hundredths of an inch
					sizes.Add(new Entry(size.PaperName, Math.Round(size.Width * 0.254, 1), Math.Round(size.Height * 0.254, 1)));
				}
			}
			catch (Exception ex) when (ex is InvalidPrinterException or InvalidOperationException or NotSupportedException or System.ComponentModel.Win32Exception)
			{
				// no printer to ask: the standard sizes remain
			}
			return sizes;
		}

		private static void AddDistinct(List<Entry> list, Entry entry)
		{
			if (!list.Any(e => Same(e, entry.WidthMillimeters, entry.HeightMillimeters))) list.Add(entry);
		}

		private static bool Same(Entry e, double width, double height)
		{
			double w = Math.Min(width, height), h = Math.Max(width, height);
			return Math.Abs(Math.Min(e.WidthMillimeters, e.HeightMillimeters) - w) < 0.5 && Math.Abs(Math.Max(e.WidthMillimeters, e.HeightMillimeters) - h) < 0.5;
		}
	}
}
