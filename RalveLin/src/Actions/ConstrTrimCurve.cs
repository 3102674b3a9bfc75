using System;
using System.Collections.Generic;
using System.Linq;
using RalveLin.GeoObject;

namespace RalveLin.Actions
{
    /// <summary>
    /// Editing curves by clicking on them, again and again until Escape: trimming removes the piece between
    /// the neighbouring crossings with the other shown curves (the whole curve when nothing crosses it);
    /// splitting cuts the curve in two at the clicked point; extending moves the clicked end of the curve to
    /// the nearest crossing beyond it. Each click is one undo step; a click that changes nothing is refused.
    /// </summary>
    internal class ConstrTrimCurve : ConstructAction
    {
        internal enum TrimMode
        {
            Trim,
            Split,
            Extend
        }

        private readonly TrimMode mode;

        public ConstrTrimCurve(TrimMode mode)
        {
            this.mode = mode;
        }

        public override string GetID()
        {
            switch (mode)
            {
                case TrimMode.Trim: return "Trim";
                case TrimMode.Split: return "Trim.Split";
                default: return "Expand";
            }
        }

        public override bool AutoRepeat()
        {
            return true;
        }

        public override void OnSetAction()
        {
            TitleId = GetID();
            CurveInput input = new CurveInput(GetID() + ".Curve");
            input.MouseOverCurvesEvent += (sender, curves, up) =>
            {
                ICurve curve = curves.FirstOrDefault(c => ((IGeoObject)c).Owner is Model);
                if (curve == null) return false;
                sender.SetCurves(new[] { curve }, curve);
                return !up || Apply(curve);
            };
            SetInput(input);
            base.OnSetAction();
        }

        public override void OnDone()
        {
            // every click did its work already
        }

        /// <summary>Positions (0..1) where the other shown curves of the model cross <paramref name="curve"/>.</summary>
        private List<double> Crossings(ICurve curve, Model model)
        {
            List<double> res = new List<double>();
            IView view = CurrentMouseView ?? Frame.ActiveView;
            foreach (IGeoObject go in model)
            {
                if (ReferenceEquals(go, curve) || !(go is ICurve other) || !go.IsVisible || (go.Layer != null && view != null && !view.IsLayerVisible(go.Layer))) continue;
                Curves.Intersect(curve, other, out double[] positions, out _, out _);
                res.AddRange(positions.Where(p => p >= -1e-10 && p <= 1 + 1e-10));
            }
            res.Sort();
            return res;
        }

        private bool Apply(ICurve curve)
        {
            IGeoObject go = (IGeoObject)curve;
            Model model = (Model)go.Owner;
            double position = curve.PositionOf(CurrentMousePosition, ActiveDrawingPlane);
            if (!double.IsFinite(position)) return false;
            position = Math.Max(0.0, Math.Min(1.0, position));
            GeoObjectList replacement = new GeoObjectList();
            switch (mode)
            {
                case TrimMode.Trim:
                    {
                        List<double> crossings = Crossings(curve, model);
                        // a closed circle or ellipse crossed twice or more: the pieces go round through the start point
                        bool round = curve is Ellipse && curve.IsClosed && crossings.Count > 1 && crossings[crossings.Count - 1] - crossings[0] > 1e-9;
                        double from = crossings.Where(p => p < position - 1e-9).DefaultIfEmpty(round ? crossings[crossings.Count - 1] : 0.0).Max();
                        double to = crossings.Where(p => p > position + 1e-9).DefaultIfEmpty(round ? crossings[0] : 1.0).Min();
                        if (round)
                        {
                            // what stays is one arc from the clicked piece's end round to its start
                            ICurve rest = curve.Clone();
                            rest.Trim(to, from < to ? from + 1.0 : from);
                            replacement.Add((IGeoObject)rest);
                            break;
                        }
                        if (from > 1e-9)
                        {
                            ICurve before = curve.Clone();
                            before.Trim(0.0, from);
                            replacement.Add((IGeoObject)before);
                        }
                        if (to < 1.0 - 1e-9)
                        {
                            ICurve after = curve.Clone();
                            after.Trim(to, 1.0);
                            replacement.Add((IGeoObject)after);
                        }
                        break;
                    }
                case TrimMode.Split:
                    {
                        if (position < 1e-6 || position > 1 - 1e-6) return false;
                        foreach (ICurve part in curve.Split(position)) replacement.Add((IGeoObject)part);
                        if (replacement.Count < 2) return false;
                        break;
                    }
                default:
                    {
                        bool atEnd = position > 0.5;
                        BoundingCube extent = model.Extent;
                        double length = Math.Max(extent.IsEmpty ? 0.0 : extent.Size, curve.Length) * 2.0;
                        ICurve longer = curve.Clone();
                        if (!longer.Extend(atEnd ? 0.0 : length, atEnd ? length : 0.0)) return false;
                        // the crossings of the lengthened curve beyond the old end
                        GeoPoint oldEnd = atEnd ? curve.EndPoint : curve.StartPoint;
                        double endPosition = longer.PositionOf(oldEnd);
                        List<double> crossings = Crossings(longer, model);
                        double target = atEnd ? crossings.Where(p => p > endPosition + 1e-9).DefaultIfEmpty(double.NaN).Min() : crossings.Where(p => p < endPosition - 1e-9).DefaultIfEmpty(double.NaN).Max();
                        if (double.IsNaN(target)) return false;
                        if (atEnd) longer.Trim(longer.PositionOf(curve.StartPoint), target);
                        else longer.Trim(target, longer.PositionOf(curve.EndPoint));
                        replacement.Add((IGeoObject)longer);
                        break;
                    }
            }
            foreach (IGeoObject part in replacement) part.CopyAttributes(go);
            using (Frame.Project.Undo.UndoFrame)
            {
                model.Remove(go);
                model.Add(replacement);
            }
            // the action goes on, so nothing else repaints the view
            (CurrentMouseView ?? Frame.ActiveView)?.InvalidateAll();
            return true;
        }
    }
}
