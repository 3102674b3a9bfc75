/*
 * Builds a chamfer callout, a location dimension labeled "C" plus a length, from a line the user
 * hovers over or selects. When the action starts, every line in the active model is indexed by its
 * endpoints into a grid of tolerance-sized cells. This includes lines nested in child objects or
 * composed curves, and it makes the lines touching a given line quick to find. For each candidate
 * line, ChamferDimensionGeometry.TryCalculate receives the lines touching each end. The first
 * accepted line sets the anchor, normal and text, and also the text position unless the location
 * is fixed. A second point input lets the user place the text.
 */
using System;
using System.Collections.Generic;

using RalveLin.GeoObject;
using RalveLin.UserInterface;

namespace RalveLin.Actions
{
    class ConstrDimensionChamfer: ConstructAction
    {
		private Dimension dimension;
		private CurveInput chamferInput;
		private GeoPointInput locationInput;
		/// <summary>
		/// Built once in OnSetAction from the active model, so every lookup during the action uses
		/// that snapshot.
		/// </summary>
		private ChamferLineIndex lineIndex;

        public ConstrDimensionChamfer()
        {
        }

		public ConstrDimensionChamfer(ConstrDimensionChamfer autoRepeat)
        {
        }

		public override void OnSetAction()
		{
			lineIndex = new ChamferLineIndex(Frame.Project.GetActiveModel());
			dimension = Dimension.Construct();
			dimension.DimType = Dimension.EDimType.DimLocation;
			dimension.LocationSymbolType = Dimension.ELocationSymbolType.Chamfer;
			dimension.DimLineRef = ConstrDefaults.DefaultDimPoint;
			dimension.Normal = ActiveDrawingPlane.Normal;
			dimension.AddPoint(GeoPoint.Origin);
			TitleId = "Constr.Dimension.Chamfer";
			ActiveObject = dimension;
			ShowActiveObject = false;
			chamferInput = new CurveInput("Constr.Dimension.Chamfer.Object")
			{
				Decomposed = true,
				ReadOnlyReference = true
			};
			chamferInput.MouseOverCurvesEvent += InputChamferCurves;
			chamferInput.CurveSelectionChangedEvent += ChamferSelectionChanged;
			locationInput = new GeoPointInput("Constr.Dimension.Chamfer.Location");
			locationInput.SetGeoPointEvent += SetDimensionLocation;
			SetInput(chamferInput, locationInput);
			ShowAttributes = true;
			base.OnSetAction();
		}

		/// <summary>
		/// Takes the first hovered Line that yields a chamfer result, skipping curves that are not
		/// lines or fail the calculation. If none qualifies, the preview is hidden and, when up is
		/// true, the selection is cleared. Otherwise the result is applied and, when up is true,
		/// that line becomes the selection. The return value reports whether a usable line was
		/// under the cursor.
		/// </summary>
		private bool InputChamferCurves(CurveInput sender, ICurve[] curves, bool up)
		{
			Line result = null;
			ChamferDimensionResult calculated=default(ChamferDimensionResult);
			foreach (ICurve curve in curves)
			{
				if (curve is not Line line || !TryCalculate(line, out ChamferDimensionResult candidate)) continue;

				result = line;
				calculated = candidate;
				break;
			}
			if (result == null)
			{
				Frame.ActiveView.SetCursor("Arrow");
				ShowActiveObject = false;
				if (up) sender.SetCurves(Array.Empty<ICurve>(), null);
				return false;
			}
			Frame.ActiveView.SetCursor("Hand");
			ApplyResult(calculated);
			if (up) sender.SetCurves(new ICurve[] { result }, result);
			return true;
		}

		/// <summary>
		/// Re-applies the result when the selected curve changes; a selection that is not a usable
		/// line leaves the dimension as it was.
		/// </summary>
		private void ChamferSelectionChanged(CurveInput sender, ICurve selectedCurve)
		{
			if (selectedCurve is Line selectedLine && TryCalculate(selectedLine, out ChamferDimensionResult result))
				ApplyResult(result);
		}

		/// <summary>
		/// Passes the lines touching each end, without the line itself or any copy of it, together
		/// with the index tolerance.
		/// </summary>
		private bool TryCalculate(Line line, out ChamferDimensionResult result)
		{
			return ChamferDimensionGeometry.TryCalculate(
				line,
				lineIndex.GetConnectedLines(line.StartPoint, line),
				lineIndex.GetConnectedLines(line.EndPoint, line),
				lineIndex.EndpointTolerance,
				out result);
		}

		private void ApplyResult(ChamferDimensionResult result)
		{
			dimension.SetPoint(0, result.Anchor);
			GeoVector normal = result.Normal;
			GeoVector drawingPlaneNormal = ActiveDrawingPlane.Normal;
			// The normal is flipped when its dot product with the drawing plane's normal is
			// negative, keeping both on the same side; a null vector skips the test.
			if (!normal.IsNullVector() && !drawingPlaneNormal.IsNullVector() && normal * drawingPlaneNormal < 0.0)
				normal = -normal;
			dimension.Normal = normal;
			// The text is "C" followed by the distance as formatted by the dimension.
			dimension.SetDimText(0, "C" + dimension.FormatLengthForDisplay(result.Distance));
			if (!locationInput.Fixed) {
				// The text direction points from the anchor toward the virtual corner. When the
				// two coincide, the plane's X direction is used so that Norm gets a nonzero
				// vector.
				GeoVector textDirection = result.VirtualCorner - result.Anchor;
				if (Precision.IsNullVector(textDirection)) textDirection = ActiveDrawingPlane.DirectionX;
				textDirection.Norm();
				dimension.DimLineRef = result.Anchor + WorldLength(20.0) * textDirection;
			}
			ShowActiveObject = true;
		}

		private void SetDimensionLocation(GeoPoint location)
		{
			dimension.DimLineRef = location;
			ShowActiveObject = true;
		}

		public override string GetID()
		{
			return "Constr.Dimension.Chamfer";
		}

		/// <summary>
		/// The automatic cursor is off while the chamfer line is being picked, because
		/// InputChamferCurves sets Arrow or Hand itself.
		/// </summary>
		internal override void InputChanged(object activeInput)
        {
			AutoCursor = !ReferenceEquals(activeInput, chamferInput);
		}

		/// <summary>
		/// A spatial hash from endpoint grid cells to the lines that end in them.
		/// </summary>
		private sealed class ChamferLineIndex
		{
			internal ChamferLineIndex(Model model)
			{
				// The tolerance is 20 × Precision.eps but at least 1e-7. It serves both as the
				// endpoint match distance and as the grid cell size.
				EndpointTolerance = Math.Max(Precision.eps * 20.0, 0.0000001);
				endpointLines = new Dictionary<PointKey, List<Line>>();
				foreach (IGeoObject geoObject in model)
					AddObject(geoObject);
			}

			internal double EndpointTolerance { get; }

			/// <summary>
			/// Scans the 27 cells around the point's cell, because a point near a cell edge may
			/// have its match in the neighbouring cell. Each candidate must still have an endpoint
			/// within tolerance, and the HashSet drops a line found through both of its ends.
			/// </summary>
			internal IEnumerable<Line> GetConnectedLines(GeoPoint point, Line excluded)
			{
				HashSet<Line> connected = new();
				PointKey key = PointKey.From(point, EndpointTolerance);
				for (long x = -1; x <= 1; x++)
				{
					for (long y = -1; y <= 1; y++)
					{
						for (long z = -1; z <= 1; z++)
						{
							PointKey candidateKey = new(key.X + x, key.Y + y, key.Z + z);
							if (!endpointLines.TryGetValue(candidateKey, out List<Line> candidates)) continue;
							foreach (Line candidate in candidates)
							{
								if (IsSameSegment(candidate, excluded)) continue;
								if (candidate.StartPoint.Distance(point) > EndpointTolerance &&
									candidate.EndPoint.Distance(point) > EndpointTolerance) continue;
								connected.Add(candidate);
							}
						}
					}
				}
				return connected;
			}

			/// <summary>
			/// Curves are indexed directly; other objects recurse into their children, so nested
			/// lines are indexed too.
			/// </summary>
			private void AddObject(IGeoObject geoObject)
			{
				if (geoObject is ICurve curve)
				{
					AddCurve(curve);
					return;
				}
				if (!geoObject.HasChildren()) return;
				for (int i = 0; i < geoObject.NumChildren; i++)
					AddObject(geoObject.Child(i));
			}

			private void AddCurve(ICurve curve)
			{
				if (curve is Line line)
				{
					AddEndpoint(line.StartPoint, line);
					AddEndpoint(line.EndPoint, line);
					return;
				}
				// A non-line curve counts only through its composed subcurves; single curves such
				// as arcs add nothing.
				if (!curve.IsComposed) return;
				foreach (ICurve subCurve in curve.SubCurves)
					if (subCurve != null) AddCurve(subCurve);
			}

			private void AddEndpoint(GeoPoint endpoint, Line line)
			{
				PointKey key = PointKey.From(endpoint, EndpointTolerance);
				if (!endpointLines.TryGetValue(key, out List<Line> lines))
				{
					lines = new List<Line>();
					endpointLines.Add(key, lines);
				}
				lines.Add(line);
			}

			/// <summary>
			/// Two lines are the same segment when their endpoints match within tolerance in either
			/// direction, so an overlapping copy of the picked line is never treated as a
			/// neighbour.
			/// </summary>
			private bool IsSameSegment(Line first, Line second)
			{
				if (ReferenceEquals(first, second)) return true;
				return first.StartPoint.Distance(second.StartPoint) <= EndpointTolerance &&
					first.EndPoint.Distance(second.EndPoint) <= EndpointTolerance ||
					first.StartPoint.Distance(second.EndPoint) <= EndpointTolerance &&
					first.EndPoint.Distance(second.StartPoint) <= EndpointTolerance;
			}

			private readonly Dictionary<PointKey, List<Line>> endpointLines;

			private readonly struct PointKey : IEquatable<PointKey>
			{
				internal PointKey(long x, long y, long z)
				{
					X = x;
					Y = y;
					Z = z;
				}

				internal long X { get; }
				internal long Y { get; }
				internal long Z { get; }

				/// <summary>
				/// Floor is used instead of truncation so that cells keep the same width across
				/// zero. For example, -0.5 cells maps to -1, not 0.
				/// </summary>
				internal static PointKey From(GeoPoint point, double cellSize)
				{
					return new(
						(long)Math.Floor(point.x / cellSize),
						(long)Math.Floor(point.y / cellSize),
						(long)Math.Floor(point.z / cellSize));
				}

				public bool Equals(PointKey other)
				{
					return X == other.X && Y == other.Y && Z == other.Z;
				}

				public override bool Equals(object obj)
				{
					return obj is PointKey key && Equals(key);
				}

				public override int GetHashCode()
				{
					return HashCode.Combine(X, Y, Z);
				}
			}
		}
    }
}
