using System.Collections.Generic;
using System.Linq;
using RalveLin.GeoObject;

namespace RalveLin.Actions
{
    /// <summary>
    /// Rounding or chamfering edges of solids and shells, and changing the radius of existing roundings. Edges
    /// (or the faces of a rounding) are collected by clicks (a second click takes one out again) until Enter;
    /// the radius or distance can be typed meanwhile. Each shell touched is replaced by its result as one undo
    /// step; a shell that can't be rounded leaves everything unchanged.
    /// </summary>
    internal class ConstrFillet3D : ConstructAction
    {
        internal enum FilletKind
        {
            Fillet,
            Chamfer,
            ChangeRadius
        }

        private static double lastSize = 2.0;
        private readonly FilletKind kind;
        private readonly List<Edge> edges = new List<Edge>();
        private readonly List<Face> faces = new List<Face>();
        private GeoObjectInput pickInput;
        private LengthInput sizeInput;
        private double size;

        public ConstrFillet3D(FilletKind kind)
        {
            this.kind = kind;
        }

        public override string GetID()
        {
            switch (kind)
            {
                case FilletKind.Fillet: return "Fillet";
                case FilletKind.Chamfer: return "Chamfer";
                default: return "Fillet.ChangeRadius";
            }
        }

        public override void OnSetAction()
        {
            TitleId = GetID();
            edges.Clear();
            faces.Clear();
            size = lastSize;
            sizeInput = new LengthInput(kind == FilletKind.Chamfer ? "Chamfer.Distance" : "Fillet.Radius") { Optional = true };
            sizeInput.SetLengthEvent += l =>
            {
                if (l <= Precision.eps) return false;
                size = lastSize = l;
                return true;
            };
            sizeInput.GetLengthEvent += () => size;
            pickInput = new GeoObjectInput(kind == FilletKind.ChangeRadius ? "Fillet.Faces" : "Fillet.Edges")
            {
                ObjectPickMode = kind == FilletKind.ChangeRadius ? PickMode.singleFace : PickMode.singleEdge
            };
            pickInput.MouseOverGeoObjectsEvent += OnPick;
            SetInput(pickInput, sizeInput);
            base.OnSetAction();
        }

        private bool OnPick(GeoObjectInput sender, IGeoObject[] picked, bool up)
        {
            if (!up) return picked.Length > 0;
            if (kind == FilletKind.ChangeRadius)
            {
                Face face = picked.OfType<Face>().FirstOrDefault(f => FilletRadiusEditing.TryGetRadius(f, out _));
                if (face == null) return false;
                if (!faces.Remove(face)) faces.Add(face);
                FeedBack.ClearAll();
                FeedBack.AddSelected(faces.Cast<IGeoObject>());
            }
            else
            {
                Edge edge = picked.Select(go => go.Owner as Edge).FirstOrDefault(e => e != null);
                if (edge == null) return false;
                if (!edges.Remove(edge)) edges.Add(edge);
                FeedBack.ClearAll();
                FeedBack.AddSelected(edges.Select(e => e.Curve3D).OfType<IGeoObject>());
            }
            sender.SetGeoObject(FeedBack.SelectedObjects.ToArray(), null);
            // the input stays open for more, Enter ends it; meanwhile the radius or distance is typed
            SetFocus(sizeInput, false);
            return false;
        }

        public override bool OnEnter(object sender)
        {
            if (edges.Count == 0 && faces.Count == 0) return true;
            pickInput.Fixed = true;
            return base.OnEnter(sender);
        }

        public override void OnDone()
        {
            FeedBack.ClearAll();
            List<FaceEditResult> results = new List<FaceEditResult>();
            if (kind == FilletKind.ChangeRadius)
            {
                foreach (IGrouping<Shell, Face> group in faces.GroupBy(f => f.Owner as Shell))
                {
                    // the picked faces with the faces of their rounding (both halves of a rim), as the automation's resize takes them
                    Shell changed = group.Key == null ? null : FilletRadiusEditing.ChangeRadius(group.Key, group.SelectMany(FilletRadiusEditing.Connected).Distinct().ToArray(), size);
                    if (changed == null) return;
                    results.Add(new FaceEditResult { Original = group.Key, Replacement = changed });
                }
            }
            else
            {
                foreach (IGrouping<Shell, Edge> group in edges.GroupBy(e => e.PrimaryFace?.Owner as Shell))
                {
                    if (group.Key == null) return;
                    Shell rounded;
                    if (kind == FilletKind.Fillet)
                    {
                        rounded = Make3D.MakeFillet(group.ToArray(), size, out _);
                    }
                    else
                    {
                        IGeoObject[] chamfered = Make3D.MakeChamfer(group.First().PrimaryFace, group.ToArray(), size, size, out _);
                        rounded = chamfered?.OfType<Shell>().FirstOrDefault();
                    }
                    if (rounded == null)
                    {
                        // refused with the program's fillet (or chamfer) message; the drawing stays as it was
                        Frame.UIService?.ShowMessageBox(kind == FilletKind.Fillet ? "指定した半径・エッジではフィレットを作成できませんでした。元の形状は変更していません。" : "指定した距離・エッジでは面取りを作成できませんでした。元の形状は変更していません。",
                            UserInterface.StringTable.GetString(kind == FilletKind.Fillet ? "MenuId.Fillet" : "MenuId.Chamfer"), Substitutes.MessageBoxButtons.OK);
                        return;
                    }
                    results.Add(new FaceEditResult { Original = group.Key, Replacement = rounded });
                }
            }
            FaceEditResult.ApplyAll(Frame, results);
        }
    }
}
