/*
 * Reads the physical paper size and printable area from the printer driver and converts them to
 * millimetres. Read locks the page settings' DEVMODE, opens a GDI information context on it, and
 * queries device capabilities. It releases every native handle in reverse order of acquisition,
 * even when a step throws. The resulting immutable metrics then answer whether a given paper size
 * matches and which part of it a preview should show as printable.
 */
using System;
using System.Drawing;
using System.Drawing.Printing;
using System.Runtime.InteropServices;

namespace RalveLin.Forms
{
	/// <summary>
	/// Provides the physical paper and printable-area dimensions reported by the printer driver.
	/// </summary>
	public sealed class PrinterPageMetrics
	{
		/// <summary>
		/// Index values passed to GetDeviceCaps; the results are in device pixels, or pixels per
		/// inch for the LOGPIXELS pair.
		/// </summary>
		private const int HORZRES = 8;
		private const int VERTRES = 10;
		private const int LOGPIXELSX = 88;
		private const int LOGPIXELSY = 90;
		private const int PHYSICALWIDTH = 110;
		private const int PHYSICALHEIGHT = 111;
		private const int PHYSICALOFFSETX = 112;
		private const int PHYSICALOFFSETY = 113;

		public SizeF PaperMillimeters { get; }
		public RectangleF PrintableMillimeters { get; }

		private PrinterPageMetrics(SizeF paper, RectangleF printable)
		{
			PaperMillimeters = paper;
			PrintableMillimeters = printable;
		}

		/// <summary>
		/// Each dimension may differ by up to 0.75 mm from the driver-reported paper, absorbing
		/// rounding from the pixel conversion; for example, 209.97 against 210.0 matches.
		/// </summary>
		public bool Matches(double widthMillimeters, double heightMillimeters)
		{
			return
				Math.Abs(PaperMillimeters.Width - widthMillimeters) <= 0.75 &&
				Math.Abs(PaperMillimeters.Height - heightMillimeters) <= 0.75;
		}

		/// <summary>
		/// Returns the printable rectangle in paper millimetres, or the whole paper when the size
		/// does not match these metrics or no usable area remains.
		/// </summary>
		public RectangleF GetPreviewPrintableArea(
			double widthMillimeters,
			double heightMillimeters)
		{
			RectangleF paperRect = new RectangleF(
				0,
				0,
				(float)widthMillimeters,
				(float)heightMillimeters);
			if (!Matches(widthMillimeters, heightMillimeters))
			{
				return paperRect;
			}

			double left = PrintableMillimeters.Left;
			double top = PrintableMillimeters.Top;
			double right = PrintableMillimeters.Right;
			double bottom = PrintableMillimeters.Bottom;
			// Edges within 0.05 mm of the paper border are snapped onto it, so a left offset of
			// 0.03 becomes 0 and a borderless driver yields the full sheet.
			const double edgeTolerance = 0.05;
			if (Math.Abs(left) <= edgeTolerance)
			{
				left = 0;
			}
			if (Math.Abs(top) <= edgeTolerance)
			{
				top = 0;
			}
			if (Math.Abs(right - widthMillimeters) <= edgeTolerance)
			{
				right = widthMillimeters;
			}
			if (Math.Abs(bottom - heightMillimeters) <= edgeTolerance)
			{
				bottom = heightMillimeters;
			}

			RectangleF printableRect = RectangleF.FromLTRB(
				(float)left,
				(float)top,
				(float)right,
				(float)bottom);
			// Clipping to the paper keeps a printable area that overhangs the sheet inside it; an
			// empty or inverted result falls back to the full paper.
			RectangleF visibleRect = RectangleF.Intersect(paperRect, printableRect);
			if (visibleRect.Width <= 0 || visibleRect.Height <= 0)
			{
				return paperRect;
			}
			return visibleRect;
		}

		/// <summary>
		/// Throws Win32Exception when locking or context creation fails, and
		/// InvalidOperationException when the driver reports a zero or negative metric.
		/// </summary>
		public static PrinterPageMetrics Read(PageSettings pageSettings)
		{
			if (pageSettings == null)
			{
				throw new ArgumentNullException(nameof(pageSettings));
			}

			IntPtr hDevMode = IntPtr.Zero;
			IntPtr lockedDevMode = IntPtr.Zero;
			IntPtr hdc = IntPtr.Zero;
			try
			{
				// GetHdevmode returns a fresh global memory handle, which the finally block
				// unlocks and frees.
				hDevMode = pageSettings.PrinterSettings.GetHdevmode(pageSettings);
				lockedDevMode = GlobalLock(hDevMode);
				if (lockedDevMode == IntPtr.Zero)
				{
					throw new System.ComponentModel.Win32Exception();
				}
				// An information context is enough for querying capabilities and is cheaper than a
				// full device context.
				hdc = CreateIC(
					"WINSPOOL",
					pageSettings.PrinterSettings.PrinterName,
					null,
					lockedDevMode);
				if (hdc == IntPtr.Zero)
				{
					throw new System.ComponentModel.Win32Exception();
				}

				int dpiX = GetDeviceCaps(hdc, LOGPIXELSX);
				int dpiY = GetDeviceCaps(hdc, LOGPIXELSY);
				int paperWidth = GetDeviceCaps(hdc, PHYSICALWIDTH);
				int paperHeight = GetDeviceCaps(hdc, PHYSICALHEIGHT);
				int printableWidth = GetDeviceCaps(hdc, HORZRES);
				int printableHeight = GetDeviceCaps(hdc, VERTRES);
				if (dpiX <= 0 || dpiY <= 0 ||
					paperWidth <= 0 || paperHeight <= 0 ||
					printableWidth <= 0 || printableHeight <= 0)
				{
					throw new InvalidOperationException(
						"The printer returned invalid paper metrics.");
				}

				// One inch is 25.4 mm, so at 600 dpi a 4960-pixel width becomes 4960 × 25.4 / 600
				// ≈ 209.97 mm.
				float millimetersPerPixelX = 25.4f / dpiX;
				float millimetersPerPixelY = 25.4f / dpiY;
				SizeF paper = new SizeF(
					paperWidth * millimetersPerPixelX,
					paperHeight * millimetersPerPixelY);
				// The physical offsets are the unprintable margins at the left and top, so they
				// give the printable origin on the sheet.
				float printableLeft = GetDeviceCaps(hdc, PHYSICALOFFSETX) *
					millimetersPerPixelX;
				float printableTop = GetDeviceCaps(hdc, PHYSICALOFFSETY) *
					millimetersPerPixelY;
				RectangleF printable = new RectangleF(
					printableLeft,
					printableTop,
					printableWidth * millimetersPerPixelX,
					printableHeight * millimetersPerPixelY);
				return new PrinterPageMetrics(paper, printable);
			}
			finally
			{
				// The context is deleted before the DEVMODE it was created from is unlocked, and
				// the memory is unlocked before it is freed.
				if (hdc != IntPtr.Zero)
				{
					DeleteDC(hdc);
				}
				if (lockedDevMode != IntPtr.Zero)
				{
					GlobalUnlock(hDevMode);
				}
				if (hDevMode != IntPtr.Zero)
				{
					GlobalFree(hDevMode);
				}
			}
		}

		[DllImport("gdi32.dll", CharSet = CharSet.Unicode, SetLastError = true)]
		private static extern IntPtr CreateIC(
			string driver,
			string device,
			string? output,
			IntPtr mode);

		[DllImport("gdi32.dll")]
		private static extern int GetDeviceCaps(IntPtr context, int index);

		[DllImport("gdi32.dll")]
		private static extern bool DeleteDC(IntPtr context);

		[DllImport("kernel32.dll", SetLastError = true)]
		private static extern IntPtr GlobalLock(IntPtr memory);

		[DllImport("kernel32.dll")]
		private static extern bool GlobalUnlock(IntPtr memory);

		[DllImport("kernel32.dll")]
		private static extern IntPtr GlobalFree(IntPtr memory);
	}
}
