/*
 * Converts between SVG files and RalveLin 2D geometry in both directions. Read opens the file with
 * Svg.NET and builds a root transform that maps SVG user units to millimetres with the y axis
 * flipped. ImportContext then walks the element tree recursively, composing transforms on the way
 * down, and turns each shape into curves that become solid hatches for fills and curve objects for
 * strokes, all collected into one result list. Write flattens blocks and block references, sizes
 * the SVG from the selection extent, and ExportContext emits one SVG primitive per object, with
 * coordinates taken relative to basePoint and y negated. ExportContext throws rather than
 * approximating any curve it cannot write exactly.
 */
using System;
using System.Collections.Generic;
using System.Drawing.Drawing2D;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;
using System.Xml;
using Svg;
using Svg.Pathing;
using Svg.Transforms;
using RalveLin.Attribute;
using RalveLin.Curve2D;
using RalveLin.GeoObject;
using RalveLin.Shapes;
using Path = RalveLin.GeoObject.Path;
using ColorDef = RalveLin.Attribute.ColorDef;
using LineWidth = RalveLin.Attribute.LineWidth;
using Color = System.Drawing.Color;

namespace RalveLin
{
	/// <summary>
	/// Direct SVG interchange for RalveLin's retained 2D geometry.
	/// The reader is based on Svg.NET and the writer emits SVG 1.1 primitives.
	/// Geometry is written only when it is exact.
	/// </summary>
	internal static class SvgCadExchange
	{
		// SVG 1.1 uses 96 CSS/user pixels per inch.
		private const double MillimetersPerPixel = 25.4 / 96.0;

		/// <summary>
		/// Imports every top-level child with the same root transform and returns the one list that
		/// ImportContext filled during the walk.
		/// </summary>
		internal static GeoObjectList Read(string fileName, Project project)
		{
			if (string.IsNullOrWhiteSpace(fileName))
				throw new ArgumentException("An SVG file name is required.", nameof(fileName));
			SvgDocument document = SvgDocument.Open(fileName);
			if (document == null)
				throw new InvalidDataException("The SVG document could not be read.");
			// The root transform is computed once from the document's size and viewBox, and every
			// element transform below is composed onto it.
			ImportContext context = new ImportContext(project, CreateRootTransform(document));
			foreach (SvgElement child in document.Children) context.ImportElement(child, context.RootTransform);
			return context.Objects;
		}

		/// <summary>
		/// Each selected object is flattened into leaf objects, and their common extent sizes the
		/// SVG. Example: extent x 10..110, y 20..70 with basePoint (0,0) gives width 100, height
		/// 50, originX 10, originY -70, so viewBox "10 -70 100 50" and width "100mm" make one user
		/// unit equal one millimetre.
		/// </summary>
		internal static void Write(string fileName, GeoObjectList selectedObjects, GeoPoint basePoint)
		{
			if (selectedObjects == null || selectedObjects.Count == 0) throw new InvalidOperationException("No objects are selected.");
			List<IGeoObject> exportables = new List<IGeoObject>();
			foreach (IGeoObject geoObject in selectedObjects) AddFlattened(exportables, geoObject);
			if (exportables.Count == 0) throw new InvalidOperationException("The selection contains no exportable objects.");
			BoundingCube extent = new GeoObjectList(exportables).GetExtent();
			// An empty extent falls back to a 1 by 1 box at the origin. Math.Max keeps a
			// zero-width or zero-height selection, such as a single vertical line, from producing
			// a zero-sized viewBox.
			double width = extent.IsEmpty ? 1.0 : Math.Max(extent.Xmax - extent.Xmin, Precision.eps);
			double height = extent.IsEmpty ? 1.0 : Math.Max(extent.Ymax - extent.Ymin, Precision.eps);
			double originX = extent.IsEmpty ? 0.0 : extent.Xmin - basePoint.x;
			// originY is base.y minus Ymax because Y() negates y relative to the base point, so
			// the highest model point becomes the top edge of the viewBox.
			double originY = extent.IsEmpty ? 0.0 : basePoint.y - extent.Ymax;
			// Writes UTF-8 without a byte order mark, indented, with CRLF line ends.
			XmlWriterSettings settings = new XmlWriterSettings { Encoding = new UTF8Encoding(false), Indent = true, NewLineChars = "\r\n" };
			using (XmlWriter writer = XmlWriter.Create(fileName, settings))
			{
				writer.WriteStartDocument();
				writer.WriteStartElement("svg", "http://www.w3.org/2000/svg");
				writer.WriteAttributeString("version", "1.1");
				writer.WriteAttributeString("width", Format(width) + "mm");
				writer.WriteAttributeString("height", Format(height) + "mm");
				writer.WriteAttributeString("viewBox", $"{Format(originX)} {Format(originY)} {Format(width)} {Format(height)}");
				// The context shares the open writer and must finish all objects before the root
				// element is closed below.
				ExportContext context = new ExportContext(writer, basePoint);
				for (int i = 0; i < exportables.Count; ++i) context.WriteObject(exportables[i]);
				writer.WriteEndElement();
				writer.WriteEndDocument();
			}
		}

		/// <summary>
		/// Adds the directly exportable types as they are. Block references are expanded through
		/// their flattened block, and plain blocks through their children, recursively. Any other
		/// type is still added, so that WriteObject rejects it later with NotSupportedException.
		/// Null entries are skipped.
		/// </summary>
		private static void AddFlattened(List<IGeoObject> result, IGeoObject source)
		{
			if (source == null) return;
			if (source is Line || source is Polyline || source is Ellipse || source is Path || source is BSpline || source is Text || source is Hatch) result.Add(source);
			else if (source is BlockRef blockRef)
			{
				Block content = blockRef.Flattened;
				foreach (IGeoObject child in content.Children) AddFlattened(result, child);
			}
			else if (source is Block block)
			{
				foreach (IGeoObject child in block.Children) AddFlattened(result, child);
			}
			else result.Add(source);
		}

		/// <summary>
		/// Builds the matrix rows (scaleX, 0, -minX*scaleX) and (0, -scaleY,
		/// (minY+vbHeight)*scaleY). Example: width="210mm" height="297mm" viewBox="0 0 210 297"
		/// gives a scale of 1, so SVG y=0 maps to 297 and y=297 maps to 0. Without a usable
		/// viewBox, the user-unit size comes from width and height in pixels, with percentages
		/// taken relative to 100.
		/// </summary>
		private static ModOp2D CreateRootTransform(SvgDocument document)
		{
			SvgViewBox viewBox = document.ViewBox;
			bool hasViewBox = !viewBox.Equals(SvgViewBox.Empty) && viewBox.Width > 0 && viewBox.Height > 0;
			double vbWidth = hasViewBox ? viewBox.Width : UnitToPixels(document.Width, 100);
			double vbHeight = hasViewBox ? viewBox.Height : UnitToPixels(document.Height, 100);
			double physicalWidth = PhysicalLengthMillimeters(document.Width, vbWidth);
			double physicalHeight = PhysicalLengthMillimeters(document.Height, vbHeight);
			// A near-zero viewBox dimension falls back to the fixed 96-dpi millimetres-per-pixel
			// factor, which avoids a division by zero.
			double scaleX = vbWidth > Precision.eps ? physicalWidth / vbWidth : MillimetersPerPixel;
			double scaleY = vbHeight > Precision.eps ? physicalHeight / vbHeight : MillimetersPerPixel;
			double minX = hasViewBox ? viewBox.MinX : 0.0;
			double minY = hasViewBox ? viewBox.MinY : 0.0;
			return new ModOp2D(scaleX, 0.0, -minX * scaleX, 0.0, -scaleY, (minY + vbHeight) * scaleY);
		}

		/// <summary>
		/// Converts absolute units to millimetres, and pixels or user units at 96 per inch.
		/// Example: 72pt gives 25.4 mm. Any other unit type, such as percentages, uses
		/// fallbackPixels, meaning the viewBox size read as pixels.
		/// </summary>
		private static double PhysicalLengthMillimeters(SvgUnit value, double fallbackPixels)
		{
			switch (value.Type)
			{
				case SvgUnitType.Millimeter: return value.Value;
				case SvgUnitType.Centimeter: return value.Value * 10.0;
				case SvgUnitType.Inch: return value.Value * 25.4;
				case SvgUnitType.Point: return value.Value * 25.4 / 72.0;
				case SvgUnitType.Pica: return value.Value * 25.4 / 6.0;
				case SvgUnitType.Pixel:
				case SvgUnitType.User:
					return value.Value * MillimetersPerPixel;
				default: return fallbackPixels * MillimetersPerPixel;
			}
		}

		/// <summary>
		/// Converts to SVG pixels at 96 per inch. Examples: 1in gives 96, 12pt gives 16, 1pc gives
		/// 16, and 50% of a reference of 200 gives 100. Every other unit type returns its raw value
		/// unchanged.
		/// </summary>
		private static double UnitToPixels(SvgUnit value, double percentageReference)
		{
			switch (value.Type)
			{
				case SvgUnitType.Millimeter: return value.Value / MillimetersPerPixel;
				case SvgUnitType.Centimeter: return value.Value * 10.0 / MillimetersPerPixel;
				case SvgUnitType.Inch: return value.Value * 96.0;
				case SvgUnitType.Point: return value.Value * 96.0 / 72.0;
				case SvgUnitType.Pica: return value.Value * 16.0;
				case SvgUnitType.Percentage: return percentageReference * value.Value / 100.0;
				default: return value.Value;
			}
		}

		/// <summary>
		/// Folds the element's transform list into one GDI+ Matrix, which is disposed afterwards.
		/// Matrix.Elements is ordered M11, M12, M21, M22, dx, dy, so the constructor receives the
		/// rows (M11, M21, dx) and (M12, M22, dy).
		/// </summary>
		private static ModOp2D ElementTransform(SvgElement element)
		{
			if (element?.Transforms == null || element.Transforms.Count == 0) return ModOp2D.Identity;
			using (Matrix matrix = element.Transforms.GetMatrix())
			{
				float[] v = matrix.Elements;
				return new ModOp2D(v[0], v[2], v[4], v[1], v[3], v[5]);
			}
		}

		/// <summary>
		/// Invariant culture always writes "." as the decimal point. The custom pattern keeps up to
		/// 15 decimals and drops trailing zeros, so 2.0 becomes "2" and 1.50 becomes "1.5".
		/// </summary>
		private static string Format(double value) => value.ToString("0.###############", CultureInfo.InvariantCulture);

		/// <summary>
		/// Per-read state: the result list, lazily created shared style objects, and the recursion
		/// guards for use elements.
		/// </summary>
		private sealed class ImportContext
		{
			private readonly Project project;
			private readonly GeoObjectList result = new GeoObjectList();
			private HatchStyleSolid solidStyle;
			/// <summary>
			/// Keyed by the full ARGB value, so every distinct colour maps to one shared ColorDef
			/// for the whole import.
			/// </summary>
			private readonly Dictionary<int, ColorDef> colors = new Dictionary<int, ColorDef>();
			/// <summary>
			/// Holds the use references currently being expanded. A reference that is already in
			/// the set is skipped, which stops cyclic use chains.
			/// </summary>
			private readonly HashSet<Uri> activeUseReferences = new HashSet<Uri>();
			/// <summary>
			/// The element reached through the current use, which lets a symbol be imported only
			/// when something references it.
			/// </summary>
			private SvgElement useTarget;

			internal ImportContext(Project project, ModOp2D rootTransform)
			{
				this.project = project;
				RootTransform = rootTransform;
			}

			internal GeoObjectList Objects => result;
			internal ModOp2D RootTransform { get; }

			/// <summary>
			/// Skips definition lists, non-drawn containers and hidden elements, then composes the
			/// parent transform with the element's own transform. A use is resolved and returns
			/// early. Every other element, whether a group or a shape, is imported and its children
			/// are then visited with the composed transform.
			/// </summary>
			internal void ImportElement(SvgElement element, ModOp2D parentTransform)
			{
				// Types are matched by their runtime type name as a string.
				if (element == null || string.Equals(element.GetType().Name, "SvgDefinitionList", StringComparison.Ordinal) || IsNotDrawnDirectly(element)) return;
				if (element is SvgVisualElement visual)
				{
					if (!visual.Visible || string.Equals(visual.Display, "none", StringComparison.OrdinalIgnoreCase)) return;
				}
				// The element's own transform is multiplied on the right, so it acts first and the
				// parent transform is applied after it.
				ModOp2D global = parentTransform * ElementTransform(element);
				if (element is SvgUse use)
				{
					Uri referenced = use.ReferencedElement;
					// HashSet.Add returns false when the reference is already being expanded, so a
					// use that points back at itself returns at once.
					if (referenced == null || !activeUseReferences.Add(referenced)) return;
					try
					{
						string fragment = referenced.ToString();
						// Only references starting with "#" are looked up in the owning document;
						// any other form resolves to no target.
						SvgElement target = fragment.StartsWith("#", StringComparison.Ordinal) ? use.OwnerDocument?.GetElementById(fragment) : null;
						if (target != null)
						{
							// The use's x and y become a translation that acts before the use's
							// own transform, as part of the referenced content's placement.
							double x = UnitToPixels(use.X, 100.0), y = UnitToPixels(use.Y, 100.0);
							useTarget = target;
							ImportElement(target, global * ModOp2D.Translate(x, y));
						}
					}
					finally { activeUseReferences.Remove(referenced); useTarget = null; }
					return;
				}
				if (element is SvgLine line)
				{
					AddOpenCurves(new ICurve2D[] { new Line2D(Point(line.StartX, line.StartY), Point(line.EndX, line.EndY)) }, global, line);
				}
				else if (element is SvgRectangle rectangle)
				{
					AddClosedShape(CreateRectangle(rectangle), global, rectangle);
				}
				else if (element is SvgCircle circle)
				{
					double radius = UnitToPixels(circle.Radius, 100.0);
					AddClosedShape(new ICurve2D[] { new Circle2D(Point(circle.CenterX, circle.CenterY), radius) }, global, circle);
				}
				else if (element is SvgEllipse ellipse)
				{
					double rx = UnitToPixels(ellipse.RadiusX, 100.0), ry = UnitToPixels(ellipse.RadiusY, 100.0);
					AddClosedShape(new ICurve2D[] { new Ellipse2D(Point(ellipse.CenterX, ellipse.CenterY), new GeoVector2D(rx, 0), new GeoVector2D(0, ry)) }, global, ellipse);
				}
				else if (element is SvgPolyline polyline)
				{
					AddPolyline(polyline, global, false);
				}
				else if (element is SvgPolygon polygon)
				{
					AddPolyline(polygon, global, true);
				}
				else if (element is SvgPath path)
				{
					AddPath(path, global);
				}
				else if (element is SvgTextBase text)
				{
					AddText(text, global);
				}
				// The children of a text element are visited too, so nested text spans are
				// imported as separate Text objects.
				foreach (SvgElement child in element.Children) ImportElement(child, global);
			}

			/// <summary>
			/// A symbol is drawn only when it is the current use target. Clip paths, masks and
			/// markers are never drawn.
			/// </summary>
			private bool IsNotDrawnDirectly(SvgElement element)
			{
				string name = element.GetType().Name;
				if (string.Equals(name, "SvgSymbol", StringComparison.Ordinal)) return !ReferenceEquals(element, useTarget);
				return string.Equals(name, "SvgClipPath", StringComparison.Ordinal) || string.Equals(name, "SvgMask", StringComparison.Ordinal) || string.Equals(name, "SvgMarker", StringComparison.Ordinal);
			}

			/// <summary>
			/// Coordinates stay in SVG user units here; the transform passed to the Add methods
			/// maps them into millimetres.
			/// </summary>
			private static GeoPoint2D Point(SvgUnit x, SvgUnit y) => new GeoPoint2D(UnitToPixels(x, 100.0), UnitToPixels(y, 100.0));

			/// <summary>
			/// Corner radius percentages refer to the rectangle's width or height, and each radius
			/// is clamped to half the matching side. A zero radius takes the other one. Example:
			/// width 100, height 40, rx 30, ry 0 gives ry = min(30, 20) = 20. The rounded outline
			/// consists of four lines and four quarter arcs, starting at the top edge.
			/// </summary>
			private static ICurve2D[] CreateRectangle(SvgRectangle rectangle)
			{
				double x = UnitToPixels(rectangle.X, 100.0), y = UnitToPixels(rectangle.Y, 100.0);
				double width = UnitToPixels(rectangle.Width, 100.0), height = UnitToPixels(rectangle.Height, 100.0);
				double rx = Math.Min(Math.Abs(UnitToPixels(rectangle.CornerRadiusX, width)), Math.Abs(width) / 2.0);
				double ry = Math.Min(Math.Abs(UnitToPixels(rectangle.CornerRadiusY, height)), Math.Abs(height) / 2.0);
				// With both radii effectively zero, the plain rectangle is four lines that run
				// around from (x, y) back to (x, y).
				if (rx <= Precision.eps && ry <= Precision.eps)
				{
					return new ICurve2D[]
					{
						new Line2D(new GeoPoint2D(x, y), new GeoPoint2D(x + width, y)),
						new Line2D(new GeoPoint2D(x + width, y), new GeoPoint2D(x + width, y + height)),
						new Line2D(new GeoPoint2D(x + width, y + height), new GeoPoint2D(x, y + height)),
						new Line2D(new GeoPoint2D(x, y + height), new GeoPoint2D(x, y))
					};
				}
				if (rx <= Precision.eps) rx = Math.Min(ry, Math.Abs(width) / 2.0);
				if (ry <= Precision.eps) ry = Math.Min(rx, Math.Abs(height) / 2.0);
				GeoVector2D dirX = new GeoVector2D(rx, 0), dirY = new GeoVector2D(0, ry);
				return new ICurve2D[]
				{
					new Line2D(new GeoPoint2D(x + rx, y), new GeoPoint2D(x + width - rx, y)),
					EllipseArc2D.Create(new GeoPoint2D(x + width - rx, y + ry), dirX, dirY, new GeoPoint2D(x + width - rx, y), new GeoPoint2D(x + width, y + ry), true),
					new Line2D(new GeoPoint2D(x + width, y + ry), new GeoPoint2D(x + width, y + height - ry)),
					EllipseArc2D.Create(new GeoPoint2D(x + width - rx, y + height - ry), dirX, dirY, new GeoPoint2D(x + width, y + height - ry), new GeoPoint2D(x + width - rx, y + height), true),
					new Line2D(new GeoPoint2D(x + width - rx, y + height), new GeoPoint2D(x + rx, y + height)),
					EllipseArc2D.Create(new GeoPoint2D(x + rx, y + height - ry), dirX, dirY, new GeoPoint2D(x + rx, y + height), new GeoPoint2D(x, y + height - ry), true),
					new Line2D(new GeoPoint2D(x, y + height - ry), new GeoPoint2D(x, y + ry)),
					EllipseArc2D.Create(new GeoPoint2D(x + rx, y + ry), dirX, dirY, new GeoPoint2D(x, y + ry), new GeoPoint2D(x + rx, y), true)
				};
			}

			/// <summary>
			/// Points is a flat list of x, y pairs, and an unpaired trailing coordinate is ignored.
			/// Fewer than two points add nothing. A closed polygon gets a last line back to its
			/// first point and is filled and stroked, while an open polyline is only stroked.
			/// </summary>
			private void AddPolyline(SvgPolygon polygon, ModOp2D transform, bool closed)
			{
				List<GeoPoint2D> points = new List<GeoPoint2D>();
				for (int i = 0; i + 1 < polygon.Points.Count; i += 2) points.Add(Point(polygon.Points[i], polygon.Points[i + 1]));
				if (points.Count < 2) return;
				List<ICurve2D> curves = new List<ICurve2D>();
				for (int i = 1; i < points.Count; ++i) curves.Add(new Line2D(points[i - 1], points[i]));
				if (closed) curves.Add(new Line2D(points[points.Count - 1], points[0]));
				if (closed) AddClosedShape(curves, transform, polygon);
				else AddOpenCurves(curves, transform, polygon);
			}

			/// <summary>
			/// A subpath counts as closed when its first start point equals its last end point. All
			/// closed subpaths go into one AddClosedShapes call, so the fill sees them together and
			/// CompoundShape can form holes from them. Open subpaths are only stroked.
			/// </summary>
			private void AddPath(SvgPath path, ModOp2D transform)
			{
				List<List<ICurve2D>> subpaths = BuildPathCurves(path.PathData);
				List<List<ICurve2D>> closedSubpaths = new List<List<ICurve2D>>();
				foreach (List<ICurve2D> subpath in subpaths)
				{
					bool closed = subpath.Count > 0 && Precision.IsEqual(subpath[0].StartPoint, subpath[subpath.Count - 1].EndPoint);
					if (closed) closedSubpaths.Add(subpath);
					else AddOpenCurves(subpath, transform, path);
				}
				if (closedSubpaths.Count > 0) AddClosedShapes(closedSubpaths, transform, path);
			}

			/// <summary>
			/// Walks the segments while tracking the current point (origin), the subpath start
			/// (start, used by close) and the last control point (previousControl). The hadCubic
			/// and hadQuadratic flags describe only the immediately preceding segment, so a control
			/// point is reflected only after a segment of the same kind. Example: a previous cubic
			/// control at (4,0) and current point (5,0) give an implied first control of (6,0).
			/// </summary>
			private static List<List<ICurve2D>> BuildPathCurves(SvgPathSegmentList segments)
			{
				List<List<ICurve2D>> result = new List<List<ICurve2D>>();
				List<ICurve2D> current = null;
				GeoPoint2D origin = new GeoPoint2D(0, 0), start = origin, previousControl = origin;
				bool hadCubic = false, hadQuadratic = false;
				foreach (SvgPathSegment segment in segments)
				{
					if (segment is SvgMoveToSegment)
					{
						// A relative move is resolved against the current point, so each move
						// starts a new subpath there.
						origin = ResolvePoint(segment.End, origin, segment.IsRelative);
						start = origin;
						current = new List<ICurve2D>();
						result.Add(current);
					}
					else
					{
						// A drawing command with no preceding move starts a subpath at the current
						// point.
						if (current == null) { current = new List<ICurve2D>(); result.Add(current); start = origin; }
						if (segment is SvgLineSegment lineSegment)
						{
							// Missing coordinates of a line segment arrive as NaN.
							double x = float.IsNaN(lineSegment.End.X) ? origin.x : lineSegment.IsRelative ? origin.x + lineSegment.End.X : lineSegment.End.X;
							// Example: a horizontal line to x=10 from (2,3) leaves Y as NaN, so y
							// stays 3 and the end point is (10,3).
							double y = float.IsNaN(lineSegment.End.Y) ? origin.y : lineSegment.IsRelative ? origin.y + lineSegment.End.Y : lineSegment.End.Y;
							GeoPoint2D end = new GeoPoint2D(x, y);
							current.Add(new Line2D(origin, end));
							origin = end;
						}
						else if (segment is SvgCubicCurveSegment cubic)
						{
							GeoPoint2D first = !float.IsNaN(cubic.FirstControlPoint.X) && !float.IsNaN(cubic.FirstControlPoint.Y) ? ResolvePoint(cubic.FirstControlPoint, origin, cubic.IsRelative) : hadCubic ? origin + (origin - previousControl) : origin;
							GeoPoint2D second = ResolvePoint(cubic.SecondControlPoint, origin, cubic.IsRelative), end = ResolvePoint(cubic.End, origin, cubic.IsRelative);
							// Four poles with unit weights, knots 0 and 1 each of multiplicity 4,
							// and degree 3 make one exact cubic Bezier segment.
							current.Add(new BSpline2D(new[] { origin, first, second, end }, new[] { 1.0, 1.0, 1.0, 1.0 }, new[] { 0.0, 1.0 }, new[] { 4, 4 }, 3, false, 0.0, 1.0));
							previousControl = second; origin = end;
						}
						else if (segment is SvgQuadraticCurveSegment quadratic)
						{
							GeoPoint2D control = !float.IsNaN(quadratic.ControlPoint.X) && !float.IsNaN(quadratic.ControlPoint.Y) ? ResolvePoint(quadratic.ControlPoint, origin, quadratic.IsRelative) : hadQuadratic ? origin + (origin - previousControl) : origin;
							GeoPoint2D end = ResolvePoint(quadratic.End, origin, quadratic.IsRelative);
							// Three poles with knot multiplicity 3 and degree 2 make one exact
							// quadratic Bezier segment.
							current.Add(new BSpline2D(new[] { origin, control, end }, new[] { 1.0, 1.0, 1.0 }, new[] { 0.0, 1.0 }, new[] { 3, 3 }, 2, false, 0.0, 1.0));
							previousControl = control; origin = end;
						}
						else if (segment is SvgArcSegment arc)
						{
							GeoPoint2D end = ResolvePoint(arc.End, origin, arc.IsRelative);
							ICurve2D arcCurve = CreateEllipticalArc(origin, arc.RadiusX, arc.RadiusY, arc.Angle, arc.Size == SvgArcSize.Large, arc.Sweep == SvgArcSweep.Positive, end);
							// The current point moves to the arc's end even if no curve was
							// produced, so later segments still start at the right place.
							if (arcCurve != null) current.Add(arcCurve);
							origin = end;
						}
						else if (segment is SvgClosePathSegment)
						{
							// The closing line is added only when the current point is not already
							// at the subpath start, which avoids a zero-length segment. The
							// current point then returns to the start.
							if (!Precision.IsEqual(origin, start)) current.Add(new Line2D(origin, start));
							origin = start;
						}
					}
					hadCubic = segment is SvgCubicCurveSegment;
					hadQuadratic = segment is SvgQuadraticCurveSegment;
				}
				// Subpaths with no curves, such as a lone move, are dropped.
				return result.Where(p => p.Count > 0).ToList();
			}

			private static GeoPoint2D ResolvePoint(System.Drawing.PointF point, GeoPoint2D current, bool relative)
				=> relative ? new GeoPoint2D(current.x + point.X, current.y + point.Y) : new GeoPoint2D(point.X, point.Y);

			/// <summary>
			/// Turns endpoint arc parameters into a centre and axes. The half-chord is rotated into
			/// the ellipse frame, the radii are enlarged uniformly when they cannot span the chord,
			/// and the centre sign is chosen from the large-arc and sweep flags. Example: start
			/// (0,0), end (2,0), rx = ry = 1, rotation 0 gives x1p -1, y1p 0, radiiCheck 1, factor
			/// 0 and centre (1,0).
			/// </summary>
			private static ICurve2D CreateEllipticalArc(GeoPoint2D start, double inputRx, double inputRy, double rotation, bool largeArc, bool sweep, GeoPoint2D end)
			{
				double rx = Math.Abs(inputRx), ry = Math.Abs(inputRy);
				// Zero radii or equal end points become a straight line.
				if (rx <= Precision.eps || ry <= Precision.eps || Precision.IsEqual(start, end)) return new Line2D(start, end);
				double angle = rotation * Math.PI / 180.0;
				double dx = (start.x - end.x) / 2.0, dy = (start.y - end.y) / 2.0;
				double x1p = Math.Cos(angle) * dx + Math.Sin(angle) * dy;
				double y1p = -Math.Sin(angle) * dx + Math.Cos(angle) * dy;
				double radiiCheck = x1p * x1p / (rx * rx) + y1p * y1p / (ry * ry);
				if (radiiCheck > 1.0) { double scale = Math.Sqrt(radiiCheck); rx *= scale; ry *= scale; }
				double rx2 = rx * rx, ry2 = ry * ry;
				double denominator = rx2 * y1p * y1p + ry2 * x1p * x1p;
				// The denominator can only vanish when both rotated half-chord components are near
				// zero, and that case also falls back to a line.
				if (denominator <= Precision.eps) return new Line2D(start, end);
				double sign = largeArc == sweep ? -1.0 : 1.0;
				// Math.Max clamps a slightly negative value caused by rounding, which occurs when
				// the radii were just enlarged to fit the chord exactly.
				double factor = sign * Math.Sqrt(Math.Max(0.0, rx2 * ry2 - rx2 * y1p * y1p - ry2 * x1p * x1p) / denominator);
				double cxp = factor * rx * y1p / ry, cyp = factor * -ry * x1p / rx;
				GeoPoint2D center = new GeoPoint2D(Math.Cos(angle) * cxp - Math.Sin(angle) * cyp + (start.x + end.x) / 2.0, Math.Sin(angle) * cxp + Math.Cos(angle) * cyp + (start.y + end.y) / 2.0);
				GeoVector2D dirX = new GeoVector2D(rx * Math.Cos(angle), rx * Math.Sin(angle)), dirY = new GeoVector2D(-ry * Math.Sin(angle), ry * Math.Cos(angle));
				return EllipseArc2D.Create(center, dirX, dirY, start, end, sweep);
			}

			private void AddClosedShape(IEnumerable<ICurve2D> localCurves, ModOp2D transform, SvgVisualElement styleSource)
				=> AddClosedShapes(new[] { localCurves }, transform, styleSource);

			/// <summary>
			/// Every curve is transformed into world space first. With a fill colour, all subpaths
			/// together form one hatch, built from clones so the stroke objects created below do
			/// not share curve instances with it. The fill is added before the strokes. When no
			/// shape can be built, only the stroke is written.
			/// </summary>
			private void AddClosedShapes(IEnumerable<IEnumerable<ICurve2D>> localSubpaths, ModOp2D transform, SvgVisualElement styleSource)
			{
				List<List<ICurve2D>> transformed = localSubpaths.Select(subpath => subpath.Select(c => c.GetModified(transform)).ToList())
					.Where(subpath => subpath.Count > 0).ToList();
				if (transformed.Count == 0) return;
				if (TryColor(styleSource.Fill, out Color fillColor))
				{
					IEnumerable<ICurve2D> clonedShapeCurves = transformed.SelectMany(subpath => subpath).Select(c => c.Clone());
					CompoundShape compoundShape = CompoundShape.CreateFromList(clonedShapeCurves.ToArray(), Precision.eps);
					if (compoundShape != null && !compoundShape.Empty)
					{
						Hatch hatch = Hatch.Construct();
						hatch.Plane = Plane.XYPlane;
						hatch.CompoundShape = compoundShape;
						hatch.HatchStyle = GetSolidStyle();
						hatch.ColorDef = GetColor(fillColor);
						hatch.Recalc();
						result.Add(hatch);
					}
				}
				if (TryColor(styleSource.Stroke, out Color strokeColor))
				{
					double width = StrokeWidthInWorld(styleSource, transform);
					foreach (List<ICurve2D> subpath in transformed) AddCurveObjects(subpath, strokeColor, width);
				}
			}

			/// <summary>
			/// Open geometry is never filled; without a stroke colour nothing is added.
			/// </summary>
			private void AddOpenCurves(IEnumerable<ICurve2D> localCurves, ModOp2D transform, SvgVisualElement styleSource)
			{
				if (!TryColor(styleSource.Stroke, out Color color)) return;
				AddCurveObjects(localCurves.Select(c => c.GetModified(transform)).ToList(), color, StrokeWidthInWorld(styleSource, transform));
			}

			/// <summary>
			/// A single curve becomes its own object, while several curves are joined into one
			/// Path. Curves whose geometry object is not an ICurve are dropped. A line width is set
			/// only when the stroke width is above precision.
			/// </summary>
			private void AddCurveObjects(List<ICurve2D> curves, Color color, double strokeWidth)
			{
				if (curves.Count == 0) return;
				IGeoObject geo = curves.Count == 1 ? curves[0].MakeGeoObject(Plane.XYPlane) : Path.FromSegments(curves.Select(c => c.MakeGeoObject(Plane.XYPlane) as ICurve).Where(c => c != null).ToArray(), true);
				if (geo == null) return;
				if (geo is IColorDef colored) colored.ColorDef = GetColor(color);
				if (geo is ILineWidth widened && strokeWidth > Precision.eps) widened.LineWidth = CreateStrokeLineWidth(strokeWidth);
				result.Add(geo);
			}

			/// <summary>
			/// Maps the stroke width along both axes through the transform and returns the
			/// geometric mean. Example: a local width of 2 with a uniform scale of 0.2646 gives
			/// about 0.529 mm. A non-uniform scale of 2 by 0.5 keeps a width of 2. A degenerate
			/// result gives 0, meaning no line width.
			/// </summary>
			private static double StrokeWidthInWorld(SvgVisualElement source, ModOp2D transform)
			{
				double local = UnitToPixels(source.StrokeWidth, 100.0);
				if (local <= Precision.eps) return 0.0;
				double sx = (transform * new GeoVector2D(local, 0.0)).Length;
				double sy = (transform * new GeoVector2D(0.0, local)).Length;
				if (sx <= Precision.eps || sy <= Precision.eps) return 0.0;
				return Math.Sqrt(sx * sy);
			}

			/// <summary>
			/// World scaling makes the width a model length in millimetres, and the name records
			/// that width.
			/// </summary>
			private static LineWidth CreateStrokeLineWidth(double width)
				=> new LineWidth("SVG " + SvgCadExchange.Format(width) + " mm", width) { Scale = LineWidth.Scaling.World };

			/// <summary>
			/// Position comes from the first x and y found on this element or the nearest text
			/// ancestor, plus the first dx and dy. The text direction vectors are the font size
			/// mapped through the transform. The glyph vector uses -fontSize because the root
			/// transform flips y, so glyphs point up in world space. The Text object is added only
			/// when no stroked outline replaces it.
			/// </summary>
			private void AddText(SvgTextBase source, ModOp2D transform)
			{
				string value = source.Text;
				if (string.IsNullOrEmpty(value)) return;
				double localX = TextCoordinate(source, true);
				double localY = TextCoordinate(source, false);
				if (source.Dx != null && source.Dx.Count > 0) localX += UnitToPixels(source.Dx[0], 100.0);
				if (source.Dy != null && source.Dy.Count > 0) localY += UnitToPixels(source.Dy[0], 100.0);
				GeoPoint2D location = transform * new GeoPoint2D(localX, localY);
				// The default size is 16 pixels, which is also the reference for percentage sizes.
				double fontSize = source.FontSize.IsEmpty ? 16.0 : UnitToPixels(source.FontSize, 16.0);
				GeoVector2D textX = transform * new GeoVector2D(fontSize, 0.0), textY = transform * new GeoVector2D(0.0, -fontSize);
				// A transform that collapses either direction leaves no usable text orientation,
				// so the text is skipped.
				if (textX.Length <= Precision.eps || textY.Length <= Precision.eps) return;
				Text text = Text.Construct();
				text.Location = new GeoPoint(location.x, location.y, 0.0);
				text.SetDirections(new GeoVector(textX.x, textX.y, 0.0), new GeoVector(textY.x, textY.y, 0.0));
				text.TextString = value;
				text.Font = ResolveFontFamily(source.FontFamily);
				string weight = source.FontWeight.ToString();
				// Bold is set when the weight text contains "Bold" or one of the weights 600 to
				// 900.
				text.Bold = weight.IndexOf("Bold", StringComparison.OrdinalIgnoreCase) >= 0 || weight.IndexOf("600", StringComparison.OrdinalIgnoreCase) >= 0 || weight.IndexOf("700", StringComparison.OrdinalIgnoreCase) >= 0 || weight.IndexOf("800", StringComparison.OrdinalIgnoreCase) >= 0 || weight.IndexOf("900", StringComparison.OrdinalIgnoreCase) >= 0;
				string slant = source.FontStyle.ToString();
				text.Italic = slant.IndexOf("Italic", StringComparison.OrdinalIgnoreCase) >= 0 || slant.IndexOf("Oblique", StringComparison.OrdinalIgnoreCase) >= 0;
				string anchor = source.TextAnchor.ToString();
				if (anchor.IndexOf("Middle", StringComparison.OrdinalIgnoreCase) >= 0) text.LineAlignment = Text.LineAlignMode.Center;
				else if (anchor.IndexOf("End", StringComparison.OrdinalIgnoreCase) >= 0) text.LineAlignment = Text.LineAlignMode.Right;
				// Fill colour is preferred, and stroke colour is used only when there is no fill.
				if (TryColor(source.Fill, out Color textColor) || TryColor(source.Stroke, out textColor)) text.ColorDef = GetColor(textColor);
				if (!TryAddOutlinedTextGeometry(text, source, transform)) result.Add(text);
			}

			/// <summary>
			/// Applies only with a stroke colour and a positive stroke width; a failing outline
			/// call counts as "not handled". With a fill, the glyph shapes are mapped into world
			/// space and hatched, and an empty result also returns false. Nothing is added to the
			/// result until every check has passed, so a false return leaves the result unchanged
			/// and the caller adds the Text instead.
			/// </summary>
			private bool TryAddOutlinedTextGeometry(Text text, SvgTextBase source, ModOp2D transform)
			{
				if (!TryColor(source.Stroke, out Color strokeColor)) return false;
				double strokeWidth = StrokeWidthInWorld(source, transform);
				if (strokeWidth <= Precision.eps) return false;
				GeoObjectList outline;
				try { outline = text.GetOutline(true); }
				catch { return false; }
				if (outline == null || outline.Count == 0) return false;
				List<Hatch> fillShapes = new List<Hatch>();
				if (TryColor(source.Fill, out Color fillColor))
				{
					CompoundShape[] textShapes = text.GetShapes();
					if (textShapes == null || textShapes.Length == 0) return false;
					// The columns are the line direction, the glyph direction and the location, so
					// the glyph shapes' local x and y follow the text axes.
					ModOp2D shapeToWorldTransform = new ModOp2D(
						text.LineDirection.x, text.GlyphDirection.x, text.Location.x,
						text.LineDirection.y, text.GlyphDirection.y, text.Location.y);
					foreach (CompoundShape textShape in textShapes)
					{
						CompoundShape modified = textShape?.GetModified(shapeToWorldTransform);
						if (modified != null && !modified.Empty)
						{
							Hatch hatch = Hatch.Construct();
							hatch.Plane = Plane.XYPlane;
							hatch.CompoundShape = modified;
							hatch.HatchStyle = GetSolidStyle();
							hatch.ColorDef = GetColor(fillColor);
							hatch.Recalc();
							fillShapes.Add(hatch);
						}
					}
					if (fillShapes.Count == 0) return false;
				}
				ColorDef strokeColorDef = GetColor(strokeColor);
				LineWidth strokeWidthDef = CreateStrokeLineWidth(strokeWidth);
				foreach (Hatch hatch in fillShapes) result.Add(hatch);
				foreach (IGeoObject geometry in outline)
				{
					if (geometry is IColorDef colored) colored.ColorDef = strokeColorDef;
					if (geometry is ILineWidth widened) widened.LineWidth = strokeWidthDef;
					result.Add(geometry);
				}
				return true;
			}

			/// <summary>
			/// Takes the first family of a comma-separated list and strips spaces and quotes. The
			/// generic names serif, monospace, sans-serif and sans map to the GDI+ generic
			/// families, and an empty name maps to sans-serif.
			/// </summary>
			private static string ResolveFontFamily(string svgFontFamily)
			{
				string first = string.IsNullOrWhiteSpace(svgFontFamily) ? string.Empty : svgFontFamily.Split(',')[0].Trim(' ', '\'', '"');
				if (first.Equals("serif", StringComparison.OrdinalIgnoreCase)) return System.Drawing.FontFamily.GenericSerif.Name;
				if (first.Equals("monospace", StringComparison.OrdinalIgnoreCase)) return System.Drawing.FontFamily.GenericMonospace.Name;
				if (first.Length == 0 || first.Equals("sans-serif", StringComparison.OrdinalIgnoreCase) || first.Equals("sans", StringComparison.OrdinalIgnoreCase)) return System.Drawing.FontFamily.GenericSansSerif.Name;
				return first;
			}

			/// <summary>
			/// Walks up through text ancestors until one has a coordinate list, so a span without
			/// its own x or y inherits the enclosing text's value. The result is 0 when no ancestor
			/// has one.
			/// </summary>
			private static double TextCoordinate(SvgTextBase source, bool horizontal)
			{
				for (SvgTextBase current = source; current != null; current = current.Parent as SvgTextBase)
				{
					SvgUnitCollection coordinates = horizontal ? current.X : current.Y;
					if (coordinates != null && coordinates.Count > 0) return UnitToPixels(coordinates[0], 100.0);
				}
				return 0.0;
			}

			/// <summary>
			/// Created once and shared by every solid hatch of one import.
			/// </summary>
			private HatchStyleSolid GetSolidStyle()
			{
				if (solidStyle != null) return solidStyle;
				solidStyle = new HatchStyleSolid { Name = "SVG Solid", Color = null };
				return solidStyle;
			}

			private ColorDef GetColor(Color color)
			{
				int key = color.ToArgb();
				if (!colors.TryGetValue(key, out ColorDef value))
				{
					// The name carries only the RGB channels.
					value = new ColorDef("SVG " + color.R + "," + color.G + "," + color.B, color);
					colors.Add(key, value);
				}
				return value;
			}

			private static bool TryColor(SvgPaintServer paint, out Color color)
			{
				// Gradient and pattern paints are not colour servers and count as no paint. So do
				// "none" (the package's shared black colour server) and fully transparent colours.
				if (paint is SvgColourServer colour && !ReferenceEquals(paint, SvgPaintServer.None) && !colour.Colour.IsEmpty && colour.Colour.A > 0)
				{
					color = colour.Colour;
					return true;
				}
				color = Color.Empty;
				return false;
			}
		}

		/// <summary>
		/// Writes objects in order to the shared writer. gradientId counts gradients so that each
		/// gradient id in the document is unique.
		/// </summary>
		private sealed class ExportContext
		{
			private readonly XmlWriter writer;
			private readonly GeoPoint basePoint;
			private int gradientId;

			internal ExportContext(XmlWriter writer, GeoPoint basePoint)
			{
				this.writer = writer;
				this.basePoint = basePoint;
			}

			/// <summary>
			/// The planarity check runs first, so an object off the base plane throws before any of
			/// its element is started. A lone spline is written as an open path.
			/// </summary>
			internal void WriteObject(IGeoObject geoObject)
			{
				EnsurePlanar(geoObject);
				switch (geoObject)
				{
					case Line line: WriteLine(line); break;
					case Polyline polyline: WritePolyline(polyline); break;
					case Ellipse ellipse: WriteEllipse(ellipse); break;
					case Path path: WritePath(path.Curves, path.IsClosed, Style(path)); break;
					case BSpline spline: WritePath(new ICurve[] { spline }, false, Style(spline)); break;
					case Text text: WriteText(text); break;
					case Hatch hatch: WriteHatch(hatch); break;
					default: throw new NotSupportedException(geoObject.GetType().Name + " is not a supported 2D SVG export object.");
				}
			}

			private void WriteLine(Line line)
			{
				writer.WriteStartElement("line");
				PointAttributes(line.StartPoint, "x1", "y1");
				PointAttributes(line.EndPoint, "x2", "y2");
				WriteStyle(line, false);
				writer.WriteEndElement();
			}

			/// <summary>
			/// A closed polyline is written as a polygon, and the points are written as
			/// space-separated "x,y" pairs.
			/// </summary>
			private void WritePolyline(Polyline polyline)
			{
				writer.WriteStartElement(polyline.IsClosed ? "polygon" : "polyline");
				StringBuilder points = new StringBuilder();
				for (int i = 0; i < polyline.PointCount; ++i)
				{
					if (i > 0) points.Append(' ');
					GeoPoint point = polyline.GetPoint(i);
					points.Append(SvgCadExchange.Format(X(point))).Append(',').Append(SvgCadExchange.Format(Y(point)));
				}
				writer.WriteAttributeString("points", points.ToString());
				WriteStyle(polyline, false);
				writer.WriteEndElement();
			}

			/// <summary>
			/// Arcs go through path arc commands. A full ellipse uses the major axis length as rx
			/// and the minor as ry. Its rotation is measured with y negated because SVG y runs
			/// downward, and it is written only when it is not negligible.
			/// </summary>
			private void WriteEllipse(Ellipse ellipse)
			{
				if (ellipse.IsArc)
				{
					WritePath(new ICurve[] { ellipse }, false, Style(ellipse));
					return;
				}
				writer.WriteStartElement("ellipse");
				writer.WriteAttributeString("cx", SvgCadExchange.Format(X(ellipse.Center)));
				writer.WriteAttributeString("cy", SvgCadExchange.Format(Y(ellipse.Center)));
				writer.WriteAttributeString("rx", SvgCadExchange.Format(ellipse.MajorAxis.Length));
				writer.WriteAttributeString("ry", SvgCadExchange.Format(ellipse.MinorAxis.Length));
				double angle = Math.Atan2(-ellipse.MajorAxis.y, ellipse.MajorAxis.x) * 180.0 / Math.PI;
				if (Math.Abs(angle) > 1.0e-12) writer.WriteAttributeString("transform", $"rotate({SvgCadExchange.Format(angle)} {SvgCadExchange.Format(X(ellipse.Center))} {SvgCadExchange.Format(Y(ellipse.Center))})");
				WriteStyle(ellipse, false);
				writer.WriteEndElement();
			}

			private void WritePath(IEnumerable<ICurve> curves, bool closed, string style) => WritePath(new[] { curves }, closed, style);

			/// <summary>
			/// Each loop starts with its own move to its first curve's start point, and every curve
			/// then appends only its end point. Each loop is closed with Z when closed is set. Null
			/// curves are removed, and when no loop has any curve no element is written at all.
			/// </summary>
			private void WritePath(IEnumerable<IEnumerable<ICurve>> loops, bool closed, string style)
			{
				StringBuilder data = new StringBuilder();
				foreach (IEnumerable<ICurve> loop in loops ?? Enumerable.Empty<IEnumerable<ICurve>>())
				{
					List<ICurve> curves = (loop ?? new List<ICurve>()).Where(c => c != null).ToList();
					if (curves.Count == 0) continue;
					GeoPoint start = curves[0].StartPoint;
					if (data.Length > 0) data.Append(' ');
					data.Append("M ").Append(SvgCadExchange.Format(X(start))).Append(' ').Append(SvgCadExchange.Format(Y(start)));
					foreach (ICurve curve in curves) AppendCurve(data, curve);
					if (closed) data.Append(" Z");
				}
				if (data.Length == 0) return;
				writer.WriteStartElement("path");
				writer.WriteAttributeString("d", data.ToString());
				writer.WriteAttributeString("style", style);
				writer.WriteEndElement();
			}

			/// <summary>
			/// Lines become L commands. Arcs become A commands, where the large-arc flag is set
			/// when the sweep exceeds π and the sweep flag is set for a negative sweep, since
			/// negating y reverses orientation. Full ellipses are split at parameter 0.5 and
			/// polylines decomposed, with each piece handled by recursion. Splines are accepted
			/// only as single non-rational Bezier segments.
			/// </summary>
			private void AppendCurve(StringBuilder data, ICurve curve)
			{
				if (curve is Line line)
				{
					data.Append(" L ").Append(SvgCadExchange.Format(X(line.EndPoint))).Append(' ').Append(SvgCadExchange.Format(Y(line.EndPoint)));
				}
				else if (curve is Ellipse arc && arc.IsArc)
				{
					int largeArc = Math.Abs(arc.SweepParameter) > Math.PI ? 1 : 0;
					int sweep = arc.SweepParameter < 0 ? 1 : 0;
					double xAngle = Math.Atan2(-arc.MajorAxis.y, arc.MajorAxis.x) * 180.0 / Math.PI;
					data.Append(" A ").Append(SvgCadExchange.Format(arc.MajorAxis.Length)).Append(' ')
						.Append(SvgCadExchange.Format(arc.MinorAxis.Length)).Append(' ').Append(SvgCadExchange.Format(xAngle)).Append(' ')
						.Append(largeArc).Append(' ').Append(sweep).Append(' ')
						.Append(SvgCadExchange.Format(X(arc.EndPoint))).Append(' ').Append(SvgCadExchange.Format(Y(arc.EndPoint)));
				}
				else if (curve is Ellipse fullEllipse)
				{
					foreach (ICurve piece in ((ICurve)fullEllipse).Split(0.5)) AppendCurve(data, piece);
				}
				else if (curve is Polyline polyline)
				{
					foreach (ICurve piece in polyline.Decompose()) AppendCurve(data, piece);
				}
				else if (curve is BSpline spline)
				{
					GeoPoint[] poles = spline.Poles;
					double[] weights = spline.Weights;
					bool nonRational = weights == null || weights.All(w => Math.Abs(w - 1.0) < 1.0e-10);
					// The spline must be non-rational, of degree 2 or 3, with exactly degree + 1
					// poles, so it is one Bezier segment that Q or C can write exactly.
					if (!nonRational || spline.Degree < 2 || spline.Degree > 3 || poles.Length != spline.Degree + 1)
						throw new NotSupportedException("Only exact quadratic and cubic Bezier splines can be written to SVG without approximation.");
					data.Append(spline.Degree == 2 ? " Q " : " C ");
					// The first pole is skipped because the path is already at the curve's start
					// point.
					for (int i = 1; i < poles.Length; ++i)
					{
						if (i > 1) data.Append(' ');
						data.Append(SvgCadExchange.Format(X(poles[i]))).Append(' ').Append(SvgCadExchange.Format(Y(poles[i])));
					}
				}
				else throw new NotSupportedException(curve.GetType().Name + " cannot be written to SVG without approximation.");
			}

			/// <summary>
			/// The location is the baseline anchor and TextSize becomes font-size.
			/// xml:space="preserve" keeps repeated spaces. The rotation follows the line direction
			/// with y negated, and the text is filled rather than stroked.
			/// </summary>
			private void WriteText(Text text)
			{
				writer.WriteStartElement("text");
				writer.WriteAttributeString("x", SvgCadExchange.Format(X(text.Location)));
				writer.WriteAttributeString("y", SvgCadExchange.Format(Y(text.Location)));
				writer.WriteAttributeString("font-size", SvgCadExchange.Format(text.TextSize));
				writer.WriteAttributeString("xml", "space", "http://www.w3.org/XML/1998/namespace", "preserve");
				if (!string.IsNullOrWhiteSpace(text.Font)) writer.WriteAttributeString("font-family", text.Font);
				double angle = Math.Atan2(-text.LineDirection.y, text.LineDirection.x) * 180.0 / Math.PI;
				if (Math.Abs(angle) > 1.0e-12) writer.WriteAttributeString("transform", $"rotate({SvgCadExchange.Format(angle)} {SvgCadExchange.Format(X(text.Location))} {SvgCadExchange.Format(Y(text.Location))})");
				WriteStyle(text, true);
				writer.WriteString(text.TextString ?? string.Empty);
				writer.WriteEndElement();
			}

			/// <summary>
			/// Each simple shape becomes one path whose outline and holes are separate loops. The
			/// evenodd rule makes the holes transparent. Transparency on a 0 to 255 scale becomes
			/// opacity; for example, 51 gives 0.8. A gradient fill writes its definition first and
			/// references it by id.
			/// </summary>
			private void WriteHatch(Hatch hatch)
			{
				if (hatch.CompoundShape == null || hatch.CompoundShape.Empty) return;
				string fill = hatch.GradientPattern == HatchGradientPattern.None ? Color(hatch) : "url(#" + WriteGradient(hatch) + ")";
				string style = "fill:" + fill + ";fill-rule:evenodd;stroke:none;fill-opacity:" + SvgCadExchange.Format(1.0 - hatch.Transparency / 255.0);
				foreach (SimpleShape shape in hatch.CompoundShape.SimpleShapes)
				{
					List<IEnumerable<ICurve>> loops = new List<IEnumerable<ICurve>>();
					loops.Add(shape.Outline.GetClonedSegments().Select(c => c.MakeGeoObject(hatch.Plane) as ICurve));
					for (int i = 0; i < shape.NumHoles; ++i) loops.Add(shape.Hole(i).GetClonedSegments().Select(c => c.MakeGeoObject(hatch.Plane) as ICurve));
					WritePath(loops, true, style);
				}
			}

			/// <summary>
			/// The gradient box is the shape's bounding rectangle measured along the gradient
			/// angle: localX and localY are half its projected extents. gradientTransform maps the
			/// unit coordinates -1..1 onto that box in SVG space, with the y components negated.
			/// </summary>
			private string WriteGradient(Hatch hatch)
			{
				const string id = "jdc-gradient-";
				string gradientId = id + (++this.gradientId).ToString();
				BoundingRect extent = hatch.CompoundShape.GetExtent();
				double angle = hatch.GradientAngle, cos = Math.Cos(angle), sin = Math.Sin(angle);
				double localX = (Math.Abs(cos) * extent.Width + Math.Abs(sin) * extent.Height) / 2.0;
				double localY = (Math.Abs(sin) * extent.Width + Math.Abs(cos) * extent.Height) / 2.0;
				GeoPoint center = hatch.Plane.ToGlobal(new GeoPoint2D((extent.Left + extent.Right) / 2.0, (extent.Bottom + extent.Top) / 2.0));
				GeoVector xAxis = cos * localX * hatch.Plane.DirectionX + sin * localX * hatch.Plane.DirectionY;
				GeoVector yAxis = -sin * localY * hatch.Plane.DirectionX + cos * localY * hatch.Plane.DirectionY;
				// Patterns ordered at or after Hemispherical in the enum are written as radial
				// gradients.
				bool radial = hatch.GradientPattern >= HatchGradientPattern.Hemispherical;
				writer.WriteStartElement("defs");
				writer.WriteStartElement(radial ? "radialGradient" : "linearGradient");
				writer.WriteAttributeString("id", gradientId); writer.WriteAttributeString("gradientUnits", "userSpaceOnUse");
				writer.WriteAttributeString("gradientTransform", $"matrix({SvgCadExchange.Format(xAxis.x)} {SvgCadExchange.Format(-xAxis.y)} {SvgCadExchange.Format(yAxis.x)} {SvgCadExchange.Format(-yAxis.y)} {SvgCadExchange.Format(X(center))} {SvgCadExchange.Format(Y(center))})");
				// A radius of √2 lets the unit circle reach the corners of the box. A linear
				// gradient runs from -1 to 1 along the box's x axis.
				if (radial) { writer.WriteAttributeString("cx", "0"); writer.WriteAttributeString("cy", "0"); writer.WriteAttributeString("r", SvgCadExchange.Format(Math.Sqrt(2.0))); }
				else { writer.WriteAttributeString("x1", "-1"); writer.WriteAttributeString("x2", "1"); writer.WriteAttributeString("y1", "0"); writer.WriteAttributeString("y2", "0"); }
				Color c1 = LayerAttributeResolver.ResolveColor(hatch, hatch.ColorDef)?.Color ?? System.Drawing.Color.Black;
				Color c2 = LayerAttributeResolver.ResolveColor(hatch, hatch.GradientColor2)?.Color ?? System.Drawing.Color.White;
				// Example: a cylinder with 2 gives stops at t = 0, 0.5 and 1 with mix 1, 0 and 1,
				// so the colours are c2, c1, c2. Radial patterns use 65 stops and Linear uses two.
				int stops = radial ? 64 : hatch.GradientPattern == HatchGradientPattern.Linear ? 1 : 2;
				for (int i = 0; i <= stops; ++i)
				{
					double t = i / (double)stops;
					double mix = hatch.GradientPattern switch
					{
						HatchGradientPattern.Cylinder => Math.Abs(2.0 * t - 1.0),
						HatchGradientPattern.InverseCylinder => 1.0 - Math.Abs(2.0 * t - 1.0),
						HatchGradientPattern.Hemispherical => 1.0 - Math.Sqrt(Math.Max(0.0, 1.0 - t * t)),
						HatchGradientPattern.Curved => t * t,
						HatchGradientPattern.InverseCurved => 1.0 - t * t,
						_ => t
					};
					// Each channel is blended linearly by mix and rounded to the nearest integer.
					int Channel(int a, int b) => (int)Math.Round(a + (b - a) * mix);
					writer.WriteStartElement("stop"); writer.WriteAttributeString("offset", SvgCadExchange.Format(t));
					writer.WriteAttributeString("stop-color", $"#{Channel(c1.R, c2.R):X2}{Channel(c1.G, c2.G):X2}{Channel(c1.B, c2.B):X2}"); writer.WriteEndElement();
				}
				writer.WriteEndElement(); writer.WriteEndElement();
				return gradientId;
			}

			/// <summary>
			/// Stroke-only style, with the width taken from Width.
			/// </summary>
			private string Style(IGeoObject geoObject) => "fill:none;stroke:" + Color(geoObject) + ";stroke-width:" + SvgCadExchange.Format(Width(geoObject));
			private string FillStyle(IGeoObject geoObject) => "fill:" + Color(geoObject) + ";fill-rule:evenodd;stroke:none";
			private void WriteStyle(IGeoObject geoObject, bool fill)
			{
				writer.WriteAttributeString("style", fill ? "fill:" + Color(geoObject) + ";stroke:none" : Style(geoObject));
			}

			/// <summary>
			/// Writes RGB as hex and drops alpha; objects without a colour are written black.
			/// </summary>
			private static string Color(IGeoObject geoObject)
			{
				Color color = geoObject is IColorDef colored && colored.ColorDef != null ? colored.ColorDef.Color : System.Drawing.Color.Black;
				return $"#{color.R:X2}{color.G:X2}{color.B:X2}";
			}

			/// <summary>
			/// Widths below 0.01, and objects without a line width, are written as 0.01.
			/// </summary>
			private static double Width(IGeoObject geoObject)
				=> geoObject is ILineWidth widened && widened.LineWidth != null ? Math.Max(widened.LineWidth.Width, 0.01) : 0.01;

			private void PointAttributes(GeoPoint point, string xName, string yName)
			{
				writer.WriteAttributeString(xName, SvgCadExchange.Format(X(point)));
				writer.WriteAttributeString(yName, SvgCadExchange.Format(Y(point)));
			}

			/// <summary>
			/// Coordinates are taken relative to the base point, with y negated so model up becomes
			/// SVG down. Example: base (5,5) and point (7,2) give (2,3).
			/// </summary>
			private double X(GeoPoint point) => point.x - basePoint.x;
			private double Y(GeoPoint point) => basePoint.y - point.y;
			/// <summary>
			/// Both the minimum and the maximum z of the extent must lie within precision of the
			/// base point's z. An empty extent passes the check.
			/// </summary>
			private void EnsurePlanar(IGeoObject geoObject)
			{
				BoundingCube extent = ((IOctTreeInsertable)geoObject).GetExtent(0.0);
				if (!extent.IsEmpty && (Math.Abs(extent.Zmin - basePoint.z) > Precision.eps || Math.Abs(extent.Zmax - basePoint.z) > Precision.eps))
					throw new NotSupportedException(geoObject.GetType().Name + " is not in the selected 2D plane.");
			}
		}
	}
}
