using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Printing;
using RalveLin.Attribute;
using RalveLin.GeoObject;

namespace RalveLin.Forms.Controls
{
	/// <summary>
	/// Drafting-quality output (the "GDI" printing mode): paints a model through a given projection into a
	/// bitmap with line widths in millimetres, or a layout onto a printer page.
	/// </summary>
	public class PrintToGDI
	{
		private readonly Bitmap bitmap;
		private readonly LayoutView layoutView;

		public PrintToGDI(Bitmap bitmap)
		{
			this.bitmap = bitmap;
		}

		public PrintToGDI(LayoutView layoutView)
		{
			this.layoutView = layoutView;
		}

		/// <summary>Pixels per world unit of line width divided by the projection's scale (0: one-pixel lines).</summary>
		public double LineWidthFactor { get; set; }

		/// <summary>The width in mm of lines without a line width.</summary>
		public double DefaultLineWidth { get; set; } = 0.25;

		/// <summary>Paints the objects of <paramref name="model"/> on <paramref name="visibleLayers"/> into the bitmap (white background).
		/// Without <paramref name="shading"/> or with <paramref name="wireframe"/> only the edges and curves are drawn.</summary>
		public void PrintToBitmap(Model model, Projection projection, Layer[] visibleLayers, bool shading, bool wireframe)
		{
			if (bitmap == null) throw new InvalidOperationException();
			HashSet<Layer> layers = visibleLayers != null ? new HashSet<Layer>(visibleLayers) : null;
			double pixelsPerMillimeter = LineWidthFactor > 0 ? LineWidthFactor * Math.Abs(projection.WorldToDeviceFactor) : 0.0;
			using (PaintToOpenGL paint = new PaintToOpenGL(bitmap, 0.0) { Projection = projection, PixelsPerMillimeter = pixelsPerMillimeter, UseLineWidth = pixelsPerMillimeter > 0 })
			{
				paint.Clear(Color.White);
				if (pixelsPerMillimeter > 0) paint.SetDefaultLineWidth(DefaultLineWidth * pixelsPerMillimeter);
				if (!shading || wireframe) paint.PaintFaces(PaintTo3D.PaintMode.CurvesOnly);
				foreach (IGeoObject go in model)
					if (layers == null || go.Layer == null || layers.Contains(go.Layer)) go.PaintTo3D(paint);
				paint.FinishPaint();
			}
		}

		/// <summary>Prints the layout onto the page of <paramref name="e"/> (the margin bounds).</summary>
		public void OnPrintPage(PrintDocument document, PrintPageEventArgs e)
		{
			if (layoutView == null) throw new InvalidOperationException();
			Rectangle bounds = e.MarginBounds.Width > 0 && e.MarginBounds.Height > 0 ? e.MarginBounds : e.PageBounds;
			using (Bitmap page = layoutView.CreatePreviewBitmap(Math.Max(1, bounds.Width), Math.Max(1, bounds.Height)))
				e.Graphics.DrawImage(page, bounds);
			e.HasMorePages = false;
		}
	}
}
