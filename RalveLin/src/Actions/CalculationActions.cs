/*
 * Measurement commands that compute a value from picked points, faces or closed curves and show it
 * as a text preview. A shared base class builds the inputs in a fixed order: the measurement
 * inputs first, then read-only result rows that read from a row array, then a location input that
 * moves the preview text. Each command handles its own pick events, computes a number and calls
 * SetTextResult. SetTextResult splits the text into rows, places the preview and marks that a
 * result exists, and OnDone finishes only after that. The face-distance command works differently:
 * it previews a connecting line and reports its value in a message.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using RalveLin.Curve2D;
using RalveLin.GeoObject;
using RalveLin.Substitutes;
using RalveLin.UserInterface;

namespace RalveLin.Actions
{
    /// <summary>
    /// Owns one preview text object, plus the row strings and default location that the result
    /// inputs read. Each subclass calls InitializeResultInputs inside OnSetAction before
    /// base.OnSetAction, so the inputs are set before the base runs.
    /// </summary>
    internal abstract class CalculationTextAction : ConstructAction
    {
        /// <summary>
        /// Full result text. resultRows holds the same text split into lines.
        /// </summary>
        private string resultValue = string.Empty;
        /// <summary>
        /// Row strings that the result inputs read. InitializeResultInputs fixes its length, and
        /// each later result is cut or padded to fit it.
        /// </summary>
        private string[] resultRows = Array.Empty<string>();
        private Text resultText;
        private GeoPointInput resultLocationInput;
        /// <summary>
        /// Default point offered by the location input. Every SetTextResult moves it to that
        /// result's anchor.
        /// </summary>
        private DefaultGeoPoint resultDefaultLocation;

        /// <summary>
        /// Set by SetTextResult and cleared by ClearTextResult. OnDone checks it.
        /// </summary>
        protected bool HasResult { get; private set; }

        protected void InitializeResultInputs(string titleId, params object[] measurementInputs)
        {
            // Shorthand for a single result row.
            InitializeResultInputs(titleId, 1, measurementInputs);
        }

        protected void InitializeResultInputs(string titleId, int resultRowCount, params object[] measurementInputs)
        {
            TitleId = titleId;
            resultText = Text.Construct();
            resultText.LineDirection = ActiveDrawingPlane.DirectionX;
            resultText.GlyphDirection = ActiveDrawingPlane.DirectionY;
            // Without a project, the text uses a fixed default size and font instead of the
            // project settings.
            if (Frame.Project != null)
            {
                Frame.Project.ApplyDefaultTextSettings(resultText);
                Frame.Project.SetDefaults(resultText);
            }
            else
            {
                resultText.TextSize = ConstrDefaults.DefaultTextSize;
                resultText.Font = "Arial";
            }

            // A zero or negative row count becomes one, so at least one result row input is always
            // created.
            resultRowCount = Math.Max(1, resultRowCount);
            resultRows = new string[resultRowCount];
            StringInput[] resultRowInputs = new StringInput[resultRowCount];
            for (int rowIndex = 0; rowIndex < resultRowInputs.Length; ++rowIndex)
            {
                // A per-iteration copy of the index is needed because the for-loop variable is
                // shared. Without it, every delegate would read the final rowIndex, which is past
                // the end of the array.
                int rowIndexCapture = rowIndex;
                resultRowInputs[rowIndex] = new StringInput("Measure.Calculate.Result")
                {
                    ReadOnly = true,
                    Optional = true
                };
                // The getter reads the array on every call, so rows filled later by SetTextResult
                // appear without rebuilding the inputs.
                resultRowInputs[rowIndex].GetStringEvent += delegate
                {
                    return resultRows[rowIndexCapture] ?? string.Empty;
                };
            }
            resultDefaultLocation = new DefaultGeoPoint();
            // The location input is optional unless a subclass overrides RequireResultLocation.
            // Its getter and setter work directly on the preview text, so picking a point moves
            // the text.
            resultLocationInput = new GeoPointInput("Measure.Calculate.ResultLocation")
            {
                Optional = !RequireResultLocation,
                DefaultGeoPoint = resultDefaultLocation
            };
            resultLocationInput.GetGeoPointEvent += delegate { return resultText.Location; };
            resultLocationInput.SetGeoPointEvent += delegate(GeoPoint point) { resultText.Location = point; };

            // The inputs are laid out as measurement inputs, then result rows, then the location
            // last. For example, two point inputs and one row give an array of four.
            object[] inputs = new object[measurementInputs.Length + resultRowInputs.Length + 1];
            Array.Copy(measurementInputs, inputs, measurementInputs.Length);
            Array.Copy(resultRowInputs, 0, inputs, measurementInputs.Length, resultRowInputs.Length);
            inputs[inputs.Length - 1] = resultLocationInput;
            SetInput(inputs);
            ShowAttributes = true;
        }

        protected void SetTextResult(string value, GeoPoint defaultLocation)
        {
            // A null value is treated as an empty result.
            resultValue = value ?? string.Empty;
            // CRLF and lone CR are turned into LF before splitting, so "a\r\nb" gives the two rows
            // "a" and "b" with no stray CR.
            string[] rows = resultValue.Replace("\r\n", "\n", StringComparison.Ordinal)
                .Replace('\r', '\n')
                .Split('\n');
            for (int rowIndex = 0; rowIndex < resultRows.Length; ++rowIndex)
            {
                // Lines beyond the row count are left out of the rows, although the text object
                // still shows them. Missing lines become empty rows.
                resultRows[rowIndex] = rowIndex < rows.Length ? rows[rowIndex] : string.Empty;
            }
            resultText.TextString = resultValue;
            // Every new result moves the text back to the computed anchor, replacing any location
            // chosen for an earlier result.
            resultText.Location = defaultLocation;
            resultDefaultLocation.Point = defaultLocation;
            ActiveObject = resultText;
            HasResult = true;
        }

        protected void ClearTextResult()
        {
            resultValue = string.Empty;
            // Rows become null here, and the row getter maps null to an empty string.
            Array.Clear(resultRows, 0, resultRows.Length);
            HasResult = false;
            // Removes the preview text until the next result.
            ActiveObject = null;
        }

        /// <summary>
        /// Returns the first picked curve that resolves to a contour whose projection onto the
        /// drawing plane is finite, has more than negligible length and is closed. The previous
        /// result and the highlighted curves are cleared first, so a failed pick leaves nothing
        /// shown. It returns false for a null or empty array.
        /// </summary>
        protected bool TryResolveClosedContour(
            ConstructAction.CurveInput sender,
            ICurve[] curves,
            out ICurve contour,
            out ICurve2D projected)
        {
            ClearTextResult();
            sender.SetCurves(Array.Empty<ICurve>(), null);
            contour = null;
            projected = null;

            foreach (ICurve candidate in curves ?? Array.Empty<ICurve>())
            {
                IEnumerable<IGeoObject> siblings;
                // A curve inside a block is resolved against that block's children. Any other
                // curve is resolved against all objects of the active view's model.
                if ((candidate as IGeoObject)?.Owner is Block component)
                {
                    siblings = component.Children.Cast<IGeoObject>();
                }
                else
                {
                    siblings = Frame.ActiveView.Model.AllObjects.Cast<IGeoObject>();
                }

                // Candidates must be visible. Their layer must be null, or the view must not be an
                // IActionInputView, or the view must show that layer. When UseFilter is set, the
                // project filter list must also accept them.
                if (!CalculationContour.TryResolve(
                    candidate,
                    siblings,
                    obj => obj.IsVisible
                        && (obj.Layer == null || !(Frame.ActiveView is IActionInputView view)
                            || view.IsLayerVisible(obj.Layer))
                        && (!UseFilter || Frame.Project.FilterList.Accept(obj)),
                    out ICurve resolvedContour))
                {
                    continue;
                }

                ICurve2D resolvedProjection = resolvedContour.GetProjectedCurve(ActiveDrawingPlane);
                // Rejects a missing projection, an infinite or near-zero length, and a curve that
                // is neither flagged closed nor has start and end points equal within precision.
                if (resolvedProjection == null ||
                    !double.IsFinite(resolvedProjection.Length) ||
                    resolvedProjection.Length <= Precision.eps ||
                    !(resolvedProjection.IsClosed ||
                        Precision.IsEqual(resolvedProjection.StartPoint, resolvedProjection.EndPoint)))
                {
                    continue;
                }

                contour = resolvedContour;
                projected = resolvedProjection;
                return true;
            }
            return false;
        }

        public override void OnDone()
        {
            // With no result, base.OnDone is not called.
            if (!HasResult) return;
            // Hands the result text's settings to the project before finishing.
            Frame.Project?.CaptureDefaultTextSettings(resultText);
            base.OnDone();
        }

        /// <summary>
        /// Subclasses return true to make the result location a required input.
        /// </summary>
        protected virtual bool RequireResultLocation => false;

        internal static string FormatNumber(double value)
        {
            // Gives up to twelve decimals with trailing zeros dropped and the current culture's
            // separator. For example, 2.5 gives "2.5" and 1/3 gives "0.333333333333".
            return value.ToString("0.############", System.Globalization.CultureInfo.CurrentCulture);
        }

        internal static string FormatScientific(double value)
        {
            // Gives a mantissa with up to six decimals and at least two exponent digits. For
            // example, 12345.678 gives "1.234568e+04".
            return value.ToString("0.######e+00", System.Globalization.CultureInfo.CurrentCulture);
        }

        /// <summary>
        /// Anchor used by the point-pair measurements.
        /// </summary>
        protected static GeoPoint MidPoint(GeoPoint first, GeoPoint second)
        {
            return new GeoPoint(
                (first.x + second.x) * 0.5,
                (first.y + second.y) * 0.5,
                (first.z + second.z) * 0.5);
        }
    }

    internal sealed class CalculateDistance3D : CalculationTextAction
    {
        private GeoPoint firstPoint;
        private GeoPoint secondPoint;
        /// <summary>
        /// These record whether each point has been set, because Calculate needs both.
        /// </summary>
        private bool firstPointValid;
        private bool secondPointValid;

        public override void OnSetAction()
        {
            GeoPointInput first = new GeoPointInput("Measure.Calculate.FirstPoint")
            {
                DefinesBasePoint = true
            };
            first.SetGeoPointEvent += delegate(GeoPoint point)
            {
                firstPoint = point;
                firstPointValid = true;
                // The result is recomputed whenever either point changes.
                Calculate();
            };

            GeoPointInput second = new GeoPointInput("Measure.Calculate.SecondPoint");
            second.SetGeoPointEvent += delegate(GeoPoint point)
            {
                secondPoint = point;
                secondPointValid = true;
                Calculate();
            };

            InitializeResultInputs(GetID(), first, second);
            base.OnSetAction();
        }

        private void Calculate()
        {
            if (!firstPointValid || !secondPointValid) return;
            double distance = Geometry.Dist(firstPoint, secondPoint);
            SetTextResult(
                "距離 = " + FormatNumber(distance),
                MidPoint(firstPoint, secondPoint));
        }

        public override string GetID()
        {
            return "MenuId.Measure.Calculate.Distance3D";
        }
    }

    /// <summary>
    /// Direction of the vector from the first point to the second, measured in the drawing plane
    /// from its X axis, in the range 0 to 360 degrees.
    /// </summary>
    internal sealed class CalculateUcsAngle : CalculationTextAction
    {
        private GeoPoint firstPoint;
        private GeoPoint secondPoint;
        private bool firstPointValid;
        private bool secondPointValid;

        public override void OnSetAction()
        {
            GeoPointInput first = new GeoPointInput("Measure.Calculate.FirstPoint")
            {
                DefinesBasePoint = true
            };
            first.SetGeoPointEvent += delegate(GeoPoint point)
            {
                firstPoint = point;
                firstPointValid = true;
                Calculate();
            };

            GeoPointInput second = new GeoPointInput("Measure.Calculate.SecondPoint");
            second.SetGeoPointEvent += delegate(GeoPoint point)
            {
                secondPoint = point;
                secondPointValid = true;
                Calculate();
            };

            InitializeResultInputs(GetID(), first, second);
            base.OnSetAction();
        }

        private void Calculate()
        {
            if (!firstPointValid || !secondPointValid) return;
            GeoVector globalDelta = secondPoint - firstPoint;
            // Only the in-plane part counts. A vector along the plane normal projects to nearly
            // zero and produces no new result, so any earlier result stays.
            GeoVector2D projected = ActiveDrawingPlane.Project(globalDelta);
            if (projected.Length <= Precision.eps) return;
            // Atan2 gives -180 to 180 degrees, and negative values are shifted up. For example, a
            // projection of (0, -1) gives -90, which becomes 270.
            double angle = Math.Atan2(projected.y, projected.x) * 180.0 / Math.PI;
            if (angle < 0.0) angle += 360.0;
            SetTextResult(
                "角度 = " + FormatNumber(angle) + "°",
                MidPoint(firstPoint, secondPoint));
        }

        public override string GetID()
        {
            return "MenuId.Measure.Calculate.UcsAngle";
        }
    }

    /// <summary>
    /// Angle between a picked face's normal and the drawing plane normal, from 0 to 90 degrees.
    /// </summary>
    internal sealed class CalculateFaceAngle : CalculationTextAction
    {
        private Face selectedFace;

        public override void OnSetAction()
        {
            BRepObjectInput faceInput = new BRepObjectInput("Measure.Calculate.Face");
            faceInput.MouseOverBRepObjectsEvent += OnMouseOverFace;
            InitializeResultInputs(GetID(), faceInput);
            base.OnSetAction();
        }

        private bool OnMouseOverFace(
            ConstructAction.BRepObjectInput sender,
            object[] objects,
            bool up)
        {
            // Uses the first face among the hovered objects. Hovering over no face rejects the
            // pick.
            Face face = objects?.OfType<Face>().FirstOrDefault();
            if (face == null) return false;
            // While hovering, the handler only reports acceptance. The measurement runs when up is
            // true.
            if (!up) return true;
            selectedFace = face;
            sender.SetBRepObject(new object[] { face }, face);
            // The normal is taken at one inner parameter point, so a curved face gives the angle
            // at that point only.
            GeoPoint2D parameters = face.Area.GetSomeInnerPoint();
            GeoVector normal = face.Surface.GetNormal(parameters);
            GeoVector viewNormal = ActiveDrawingPlane.Normal;
            double denominator = normal.Length * viewNormal.Length;
            if (denominator <= Precision.eps) return false;
            // The absolute value treats opposite normals alike, and the clamp keeps Acos in range
            // against rounding. For example, normals (0,0,1) and (0,1,1) give a cosine of 1/√2,
            // which is 45 degrees.
            double cosine = Math.Clamp(
                Math.Abs((normal * viewNormal) / denominator),
                0.0,
                1.0);
            double angle = Math.Acos(cosine) * 180.0 / Math.PI;
            // The text is anchored on the face at the same parameter point used for the normal.
            GeoPoint defaultLocation = face.Surface.PointAt(parameters);
            SetTextResult("面の角度 = " + FormatNumber(angle) + "°", defaultLocation);
            return true;
        }

        public override string GetID()
        {
            return "MenuId.Measure.Calculate.FaceAngle";
        }
    }

    /// <summary>
    /// Perimeter of a picked closed contour. Here the result location is a required input.
    /// </summary>
    internal sealed class CalculateClosedCurvePerimeter : CalculationTextAction
    {
        protected override bool RequireResultLocation => true;

        public override void OnSetAction()
        {
            CurveInput curveInput = new CurveInput("Measure.Calculate.ClosedCurve")
            {
                ReadOnlyReference = true,
                PreferPath = true,
                ObjectPickMode = PickMode.lightweightCurves,
                FallbackToBlockChildrenPickOnClick = true
            };
            curveInput.MouseOverCurvesEvent += OnMouseOverCurve;
            InitializeResultInputs(GetID(), curveInput);
            base.OnSetAction();
        }

        private bool OnMouseOverCurve(
            ConstructAction.CurveInput sender,
            ICurve[] curves,
            bool up)
        {
            if (!up)
            {
                // While hovering, any non-null curve is accepted. The contour is resolved only on
                // click.
                return curves?.Any(candidate => candidate != null) == true;
            }
            if (!TryResolveClosedContour(
                sender,
                curves,
                out ICurve contour,
                out ICurve2D projected))
            {
                return false;
            }
            // Highlights the resolved contour instead of the raw picked curve.
            sender.SetCurves(new ICurve[] { contour }, contour);
            // This is the length of the projection onto the drawing plane, not of the 3D contour.
            SetTextResult("周長 = " + FormatNumber(projected.Length), contour.StartPoint);
            return true;
        }

        public override string GetID()
        {
            return "MenuId.Measure.Calculate.Perimeter";
        }
    }

    /// <summary>
    /// Area, centroid and second moments of a closed contour's projection, shown as five rows.
    /// </summary>
    internal sealed class CalculateSectionProperties : CalculationTextAction
    {
        protected override bool RequireResultLocation => true;

        public override void OnSetAction()
        {
            CurveInput curveInput = new CurveInput("Measure.Calculate.ClosedCurve")
            {
                ReadOnlyReference = true,
                PreferPath = true,
                ObjectPickMode = PickMode.lightweightCurves,
                FallbackToBlockChildrenPickOnClick = true
            };
            curveInput.MouseOverCurvesEvent += OnMouseOverCurve;
            // The five rows match the five lines of the result text below.
            InitializeResultInputs(GetID(), 5, curveInput);
            base.OnSetAction();
        }

        private bool OnMouseOverCurve(
            ConstructAction.CurveInput sender,
            ICurve[] curves,
            bool up)
        {
            if (!up)
            {
                return curves?.Any(candidate => candidate != null) == true;
            }
            if (!TryResolveClosedContour(
                sender,
                curves,
                out ICurve contour,
                out ICurve2D projected))
            {
                return false;
            }
            // If the section properties cannot be computed, no curve stays highlighted and no
            // result is set.
            if (!CalculationGeometry.TryGetSectionProperties(projected, out SectionProperties2D section))
            {
                sender.SetCurves(Array.Empty<ICurve>(), null);
                return false;
            }
            sender.SetCurves(new ICurve[] { contour }, contour);
            // The centroid is in drawing-plane coordinates. It is mapped to global coordinates for
            // the anchor, while the printed values stay plane-local.
            GeoPoint defaultLocation = ActiveDrawingPlane.ToGlobal(section.Centroid);
            // Area and centroid are printed as plain numbers and the moments in scientific form,
            // giving one line per result row.
            string result =
                $"面積 = {FormatNumber(section.Area)}\n" +
                $"図心点 = {FormatNumber(section.Centroid.x)}, {FormatNumber(section.Centroid.y)}\n" +
                $"Ｘ軸断面２次モーメント = {FormatScientific(section.InertiaX)}\n" +
                $"Ｙ軸断面２次モーメント = {FormatScientific(section.InertiaY)}\n" +
                "単位 = mm";
            SetTextResult(result, defaultLocation);
            return true;
        }

        public override string GetID()
        {
            return "MenuId.Measure.Calculate.SectionProperties";
        }
    }

    /// <summary>
    /// Measures the distance between two picked faces and previews a line joining their closest
    /// points. Unlike the other measurements, the result is not left as text: it is shown in the
    /// input row and, as the action ends with the second face, in a message.
    /// </summary>
    internal sealed class CalculateFaceDistance : ConstructAction
    {
        private Face firstFace;
        private Face secondFace;
        /// <summary>
        /// Read by the result input. It stays empty until both faces are picked.
        /// </summary>
        private string resultValue = string.Empty;
        /// <summary>
        /// Preview line between the closest points of the two faces.
        /// </summary>
        private Line resultLine;
        private bool hasResult;

        public override void OnSetAction()
        {
            TitleId = GetID();
            resultLine = Line.Construct();
            Frame.Project?.SetDefaults(resultLine);

            BRepObjectInput first = new BRepObjectInput("Measure.Calculate.FirstFace");
            // Both face inputs work the same way: hovering accepts any face, and a click stores
            // and highlights it, then recomputes.
            first.MouseOverBRepObjectsEvent += (sender, objects, up) =>
            {
                Face face = objects?.OfType<Face>().FirstOrDefault();
                if (face == null) return false;
                if (!up) return true;
                firstFace = face;
                sender.SetBRepObject(new object[] { face }, face);
                Calculate();
                return true;
            };

            BRepObjectInput second = new BRepObjectInput("Measure.Calculate.SecondFace");
            second.MouseOverBRepObjectsEvent += (sender, objects, up) =>
            {
                Face face = objects?.OfType<Face>().FirstOrDefault();
                if (face == null) return false;
                if (!up) return true;
                secondFace = face;
                sender.SetBRepObject(new object[] { face }, face);
                Calculate();
                return true;
            };

            StringInput resultInput = new StringInput("Measure.Calculate.Result")
            {
                ReadOnly = true,
                Optional = true
            };
            resultInput.GetStringEvent += delegate { return resultValue; };

            SetInput(first, second, resultInput);
            ShowAttributes = true;
            base.OnSetAction();
        }

        private void Calculate()
        {
            // Nothing is computed until both faces are set.
            if (firstFace == null || secondFace == null) return;
            ClosestPointResult result = CalculationGeometry.GetFaceDistance(firstFace, secondFace, 0.01);
            // The preview line joins the two points returned with the distance.
            resultLine.SetTwoPoints(result.FirstPoint, result.SecondPoint);
            resultValue = "面間距離 = " + CalculationTextAction.FormatNumber(result.Distance);
            ActiveObject = resultLine;
            hasResult = true;
        }

        public override void OnDone()
        {
            // Without a result, neither finishing nor the message happens.
            if (!hasResult) return;
            base.OnDone();
            // The message shows the value after base.OnDone, titled with the command's string.
            Frame.UIService?.ShowMessageBox(resultValue, StringTable.GetString(GetID()), MessageBoxButtons.OK);
        }

        public override string GetID()
        {
            return "MenuId.Measure.Calculate.FaceDistance";
        }
    }
}
