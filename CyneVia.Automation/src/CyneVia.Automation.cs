/*
 * Runs one interactive CAD input request as a temporary construct action, collecting a point,
 * number, text, keyword or set of picked objects, and reports a single Result through the closed
 * callback. OnSetAction builds the input fields for the request kind, and mouse events, typing and
 * preselection feed shared state: the current point, the typed text, the number and the selected
 * list. Enter calls OnDone, which validates by kind and either finishes or puts a message in the
 * hint line while the action keeps running. Escape or Cancel replaces the result, and
 * OnRemoveAction delivers whatever result is stored, at most once.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Globalization;
using System.Linq;
using CyneVia.Api;
using RalveLin;
using RalveLin.Actions;
using RalveLin.GeoObject;
using RalveLin.Attribute;
using RalveLin.Substitutes;
using RalveLin.UserInterface;
using Point = System.Drawing.Point;

namespace CyneVia.Automation
{
    internal sealed class ApiInputAction : ConstructAction
    {
        /// <summary>
        /// State is "accepted", "none" or "cancelled" in the code below; only the members relevant
        /// to the request kind are filled.
        /// </summary>
        internal sealed record Result(
            string State,
            GeoPoint? Point = null,
            double? Number = null,
            string? Text = null,
            IGeoObject[]? Entities = null,
            GeoPoint? PickPoint = null,
            string? Reason = null);

        private readonly CadInputRequest request;
        private readonly Action<GeoPoint> cursor;
        private readonly Func<IGeoObject, bool> accepts;
        private readonly Func<BoundingRect, bool, IGeoObject[]> region;
        private readonly Action<Result> closed;
        /// <summary>
        /// Removal without Finish or Cancel reports this default cancelled result.
        /// </summary>
        private Result result = new("cancelled", null, null, null, null, null, "cancelled");
        /// <summary>
        /// numberTyped decides whether distance or angle requests are answered from the typed text
        /// or from the picked point; typing sets it and SetPoint clears it, so the later input
        /// wins.
        /// </summary>
        private bool notified, hasPoint, customPreview, numberTyped, hasText;
        private GeoPoint current;
        /// <summary>
        /// Mouse position at the last accepted pick, returned as PickPoint.
        /// </summary>
        private GeoPoint? picked;
        private string text = "", hint = "";
        private double number;
        private GeoPointInput? pointInput;
        private GeoObjectInput? objectInput;
        private readonly List<IGeoObject> selected = new();
        /// <summary>
        /// Screen position of a left press in entity selection mode; non-null while a box drag may
        /// be in progress.
        /// </summary>
        private Point? down;
        private bool dragging;
        /// <summary>
        /// View captured when the action starts; corner snapping, angle measurement and rubber-band
        /// clearing all use its projection.
        /// </summary>
        private IView? inputView;

        public ApiInputAction(CadInputRequest request, Action<GeoPoint> cursor, Func<IGeoObject,bool> accepts, Func<BoundingRect,bool,IGeoObject[]> region, Action<Result> closed)
        {
            this.request=request; this.cursor=cursor; this.accepts=accepts; this.region=region; this.closed=closed;
        }
        static ApiInputAction()
        {
            StringTable.AddString("japanese","CyneVia.Api.UserInput",StringTable.Category.Action,"ユーザー入力");
            StringTable.AddString("english","CyneVia.Api.UserInput",StringTable.Category.Action,"User input");
        }
        public override string GetID() => "CyneVia.Api.UserInput";
        public override void OnSetAction()
        {
            inputView = Frame.ActiveView; OnlyThisView=inputView; TitleId = GetID(); ShowAttributes=false; ShowActiveObject=false;
            var parts=new List<InputObject>();
            // Distance and angle take both a point field and a text field, so either kind of input
            // can answer them.
            if (request.Kind is "point" or "corner" or "distance" or "angle")
            {
                if (request.PointOptions?.BasePoint is {} b) { BasePoint=new GeoPoint(b.X,b.Y,b.Z); current=BasePoint; }
                parts.Add(pointInput=new GeoPointInput("Point"){LabelText=request.Prompt});
                pointInput.GetGeoPointEvent += () => current;
                pointInput.SetGeoPointExEvent += (p,_) =>
                {
                    // Returning false rejects points with non-finite coordinates or any coordinate
                    // beyond 1e9 in magnitude.
                    if (!double.IsFinite(p.x) || !double.IsFinite(p.y) || !double.IsFinite(p.z) || Math.Max(Math.Abs(p.x), Math.Max(Math.Abs(p.y), Math.Abs(p.z))) > 1e9) return false;
                    SetPoint(p);
                    return true;
                };
            }
            if (request.Kind is "entity" or "selection")
            {
                parts.Add(objectInput=new GeoObjectInput("Objects"){LabelText=request.Prompt,MultipleInput=true,ObjectPickMode=PickMode.Normal,FacesOnly=request.SelectionOptions?.Target=="face",EdgesOnly=request.SelectionOptions?.Target=="edge"});
                objectInput.MouseOverGeoObjectsEvent += OnObjects;
            }
            if (request.Kind is "integer" or "double" or "string" or "keyword" or "distance" or "angle")
            {
                // DefaultText wins over DefaultNumber; a number is written with G17 so it parses
                // back to the same value.
                text=request.ValueOptions?.DefaultText ?? request.ValueOptions?.DefaultNumber?.ToString("G17", CultureInfo.CurrentCulture) ?? "";
                hasText=request.ValueOptions?.DefaultText!=null; numberTyped=request.ValueOptions?.DefaultNumber is not null; if(numberTyped)number=request.ValueOptions!.DefaultNumber!.Value;
                // The text field is optional when a point field exists, so an empty text field
                // does not block finishing with a point.
                var txt=new StringInput("Text.Content") { LabelText = request.Kind is "distance" or "angle" ? "数値入力 / Value" : request.Prompt, Optional=pointInput!=null };
                txt.GetStringEvent += () => text;
                txt.SetStringEvent += s => { text=s; hasText=true; numberTyped=true; hint=""; };
                parts.Add(txt);
            }
            var hintInput=new StringInput("Text.Content"){LabelText="入力案内 / Input",ReadOnly=true,Optional=true};
            // An error or limit message in hint takes precedence over the standing guidance for
            // the kind.
            hintInput.GetStringEvent += () => hint.Length > 0 ? hint : request.Kind=="keyword" ? string.Join(" / ", request.ValueOptions!.Keywords) : request.Kind=="selection" ? "クリック／範囲指定、Enterで確定、Escで中止" : "Enterで確定、Escで中止";
            parts.Add(hintInput);
            SetInput(parts.ToArray());
            base.OnSetAction();
            // Preselected objects are only taken when all eligible ones fit within the maximum;
            // otherwise none are added.
            if (request.Kind is "entity" or "selection" && (request.SelectionOptions?.UsePreselection ?? false))
            {
                var eligible=((System.Collections.IEnumerable)(Frame.SelectedObjects ?? new GeoObjectList())).Cast<IGeoObject>().Where(accepts).ToArray();
                var max=request.Kind=="entity"?1:request.SelectionOptions.MaximumCount;
                if (eligible.Length <= max) foreach (var item in eligible) Add(item);
            }
        }
        public override void OnActivate(RalveLin.Actions.Action? oldAction, bool settingAction)
        {
            base.OnActivate(oldAction, settingAction);
            // A single preselected entity completes the request as soon as the action becomes
            // active, with no click needed.
            if (settingAction && request.Kind=="entity" && selected.Count==1)
                OnDone();
        }
        private void SetPoint(GeoPoint p) {
            // Corner points are projected onto the drawing plane and mapped back to 3D.
            if(request.Kind=="corner"){ var plane=inputView!.Projection.DrawingPlane; p=plane.ToGlobal(inputView.Projection.DrawingPlane.Project(p)); }
            current=p; hasPoint=true; numberTyped=false; cursor(p);
            // Rubber-band preview is drawn only with a base point, RubberBand set and no custom
            // preview supplied.
            if(!customPreview&&request.PointOptions?.BasePoint is {} base0&&request.PointOptions.RubberBand)
            { var b=new GeoPoint(base0.X,base0.Y,base0.Z);
              if(request.Kind=="corner")
              { var plane=inputView!.Projection.DrawingPlane; var first=plane.Project(b); var other=plane.Project(p);
                // Rectangle from base and cursor in plane coordinates: base (0,0) and cursor (3,2)
                // give corners (0,0), (3,0), (3,2), (0,2); edges shorter than 1e-9 are skipped, so
                // a flat rectangle yields only its nonzero sides.
                var corners=new[]{plane.ToGlobal(first),plane.ToGlobal(new GeoPoint2D(other.x,first.y)),plane.ToGlobal(other),plane.ToGlobal(new GeoPoint2D(first.x,other.y))};
                var lines=new List<IGeoObject>();
                for(int i=0;i<corners.Length;i++) if(corners[i].Distance(corners[(i+1)%corners.Length])>1e-9) { var line=Line.Construct(); line.SetTwoPoints(corners[i],corners[(i+1)%corners.Length]); lines.Add(line); }
                ShowPreview(lines.ToArray());
              }
              else if(b.Distance(p)>1e-9){var line=Line.Construct();line.SetTwoPoints(b,p);ShowPreview(new IGeoObject[]{line});} else ShowActiveObject=false;}
        }
        /// <summary>
        /// Once a custom preview is set, point moves no longer overwrite it; ShowPreview colours
        /// each object with the current colour, applies project defaults and shows them together as
        /// one block.
        /// </summary>
        public void SetCustomPreview(IGeoObject[] objects){customPreview=true;ShowPreview(objects);}        private void ShowPreview(IGeoObject[] objects)
        {
            if(objects.Length==0){ActiveObject=null;ShowActiveObject=false;return;}
            foreach(var item in objects){if(item is IColorDef c)c.ColorDef=Frame!.Project.ColorList.Current;Frame!.Project.SetDefaults(item);}
            var d=Block.Construct();d.Set(new GeoObjectList(objects));ActiveObject=d;ShowActiveObject=true;
        }
        private bool OnObjects(GeoObjectInput sender,IGeoObject[] candidates,bool up) {
            // Only the first candidate accepted by the filter counts; during hover (up false) true
            // is returned without touching the selection.
            var o=candidates.FirstOrDefault(accepts); if(o==null) return false; if(!up) return true;
            picked=CurrentMousePosition;
            // Entity mode replaces any selection and finishes at once; selection mode toggles, so
            // clicking a selected object removes it.
            if(request.Kind=="entity"){foreach(var old in selected)FeedBack.RemoveSelected(old);selected.Clear();Add(o);OnDone();} else if(selected.Remove(o)){FeedBack.RemoveSelected(o);RefreshSelection();} else Add(o);
            return true;
        }
        private void Add(IGeoObject item)
        {
            // With no MaximumCount given, the limit is 1000.
            int max=request.Kind=="entity"?1:request.SelectionOptions?.MaximumCount??1000;
            if(selected.Contains(item)) return;
            if(selected.Count>=max) {hint=$"選択上限: {max}";return;}
            selected.Add(item);FeedBack.AddSelected(item);RefreshSelection();
        }
        private void RefreshSelection()
        {
            objectInput!.SetGeoObject(selected.ToArray(),null);
            // Marking the field optional once something is selected lets Enter proceed.
            objectInput.Optional=selected.Count>0;
        }
        public override void OnMouseDown(MouseEventArgs e, IView vw) {
            // Only entity-target selection intercepts the left press, to allow box selection; the
            // base handler does not see that press.
            if(request.Kind=="selection"&&(request.SelectionOptions?.Target??"entity")=="entity"&&e.Button==MouseButtons.Left){down=new Point(e.X,e.Y);dragging=false;return;}
            base.OnMouseDown(e,vw);
        }
        /// <summary>
        /// A drag begins after more than 4 pixels of combined horizontal and vertical movement; the
        /// rubber band is passed whether the drag runs leftward.
        /// </summary>
        public override void OnMouseMove(MouseEventArgs e, IView vw) { if (down is {} p && e.Button==MouseButtons.Left) { if(Math.Abs(e.X-p.X)+Math.Abs(e.Y-p.Y)>4) dragging=true; if(dragging) {vw.Canvas?.SetRubberBand(Rectangle.FromLTRB(Math.Min(p.X,e.X),Math.Min(p.Y,e.Y),Math.Max(p.X,e.X),Math.Max(p.Y,e.Y)),e.X<p.X);return;}} base.OnMouseMove(e,vw); }
        /// <summary>
        /// On release after a drag the screen box becomes a world rectangle, and region receives
        /// whether the drag ran rightward; if the new objects would exceed the maximum, none are
        /// added and the hint is set. A release without dragging goes to base handling.
        /// </summary>
        public override void OnMouseUp(MouseEventArgs e, IView vw) { if (down is {} p && e.Button==MouseButtons.Left) { down=null; vw.Canvas?.ClearRubberBand(); if(dragging){dragging=false;var b=vw.Projection.BoundingRectWorld2d(Math.Min(p.X,e.X),Math.Max(p.X,e.X),Math.Max(p.Y,e.Y),Math.Min(p.Y,e.Y));var objects=region(b,e.X>=p.X);if(selected.Count+objects.Count(i=>!selected.Contains(i))>(request.SelectionOptions?.MaximumCount??1000)){hint="選択数が上限を超えています。範囲を小さくしてください。";return;}foreach(var item in objects)Add(item);return;}}base.OnMouseUp(e,vw);}
        public override bool OnEnter(object sender) { OnDone(); return true; }
        public override bool OnEnter() { OnDone(); return true; }
        public override void OnDone()
        {
            if (request.Kind is "entity" or "selection") {
                // Entity needs exactly one; selection needs MinimumCount, default 1.
                int require=request.Kind=="entity"?1:request.SelectionOptions?.MinimumCount??1;
                if(selected.Count==0&&request.AllowNone) {Finish(new Result("none"));return;}
                if(selected.Count<require){hint=$"少なくとも {require} 個選択してください。";RefreshDependantProperties();return;}
                Finish(new Result("accepted",Entities:selected.ToArray(),PickPoint:picked));
            } else if (request.Kind is "string" or "keyword") {
                if(!hasText&&text.Length==0){Empty();return;}
                if(request.Kind=="keyword"){
                    var keywords=request.ValueOptions!.Keywords;var value=text.Trim();
                    var matches=keywords.Where(k=>k.StartsWith(value,StringComparison.OrdinalIgnoreCase)).ToArray();
                    var exact=keywords.FirstOrDefault(k=>k.Equals(value,StringComparison.OrdinalIgnoreCase));
                    // Exact match wins over prefixes: with keywords "Line" and "LineStrip", typing
                    // "line" returns "Line", while "lines" matches none and is rejected.
                    if(exact==null&&(value.Length==0||matches.Length!=1)){InvalidValue("候補のキーワードを入力してください。");return;}
                    Finish(new Result("accepted",Text:exact??matches[0]));
                } else {
                    // Text is rejected if longer than 4096 characters, if it contains control
                    // characters, or if it contains whitespace when AllowSpaces is false.
                    if(text.Length>4096||text.Any(char.IsControl)||(request.ValueOptions?.AllowSpaces==false&&text.Any(char.IsWhiteSpace))){InvalidValue("文字数・空白の条件を確認してください。");return;}
                    Finish(new Result("accepted",Text:text));
                }
            } else if (request.Kind is "integer" or "double" || numberTyped) {
                if(text.Length==0){Empty();return;}
                // Text the current culture cannot parse is retried with invariant culture before
                // range checking.
                if(!double.TryParse(text,NumberStyles.Float,CultureInfo.CurrentCulture,out number)&&!double.TryParse(text,NumberStyles.Float,CultureInfo.InvariantCulture,out number)||!NumberAllowed(request,number)){InvalidValue("有効範囲内の数値を入力してください。");return;}
                Finish(new Result("accepted",Number:number));
            } else {
                if(!hasPoint){Empty();return;}
                // Distance and angle are measured from the base point to the picked point.
                if (request.Kind is "distance" or "angle") {
                    var p=request.PointOptions!.BasePoint; var a=new GeoPoint(p.X,p.Y,p.Z);
                    if(request.Kind=="distance") number=a.Distance(current);
                    else
                    {
                        var plane=inputView!.Projection.DrawingPlane;
                        var delta=plane.Project(current)-plane.Project(a);
                        if(delta.Length<=1e-9){InvalidValue("基点と異なる点を指示してください。");return;}
                        // Angle is in degrees within the drawing plane, shifted to 0 up to below
                        // 360: a delta of (0,-1) gives atan2 of -90, stored as 270.
                        number=Math.Atan2(delta.y,delta.x)*180/Math.PI;
                        if(number<0)number+=360;
                    }
                    if(!NumberAllowed(request,number)){InvalidValue("数値が指定範囲外です。");return;}
                    Finish(new Result("accepted",current,number));
                } else Finish(new Result("accepted",current));
            }
        }
        /// <summary>
        /// Integers must be whole and inside the int range (2.5 fails), distances non-negative, and
        /// Minimum and Maximum are inclusive bounds.
        /// </summary>
        internal static bool NumberAllowed(CadInputRequest r,double value)=>double.IsFinite(value)&&(r.Kind!="integer"||(value==Math.Truncate(value)&&value>=int.MinValue&&value<=int.MaxValue))&&!(r.Kind=="distance"&&value<0)&&!(r.ValueOptions?.Minimum is {} min&&value<min)&&!(r.ValueOptions?.Maximum is {} max&&value>max);
        /// <summary>
        /// With nothing entered, the request ends as "none" when allowed; otherwise a message is
        /// shown and input continues.
        /// </summary>
        private void Empty(){if(request.AllowNone)Finish(new Result("none"));else InvalidValue("値を入力または図面上で指示してください。");}
        private void InvalidValue(string message){hint=message;RefreshDependantProperties();}
        /// <summary>
        /// Finish only stores the result; OnRemoveAction is what reports it.
        /// </summary>
        private void Finish(Result value){result=value;RemoveThisAction();}
        public void Cancel(string reason)
        {
            if (notified) return;
            result=new Result("cancelled",Reason:reason);
            // When this action is on the stack, the actions above it are removed first and then
            // this one; if it is not found, only the stored result changes.
            for(var a=Frame!.ActiveAction;a!=null;a=a.PreviousAction) if(ReferenceEquals(a,this)){while(!ReferenceEquals(Frame.ActiveAction,this))Frame.ActiveAction!.RemoveThisAction();RemoveThisAction();return;}
        }
        public override bool OnEscape(object sender) { Cancel("escape"); return true; }
        public override bool OnEscape() { Cancel("escape"); return true; }
        /// <summary>
        /// The notified flag makes sure closed runs at most once, even if removal happens again.
        /// </summary>
        public override void OnRemoveAction() { inputView?.Canvas?.ClearRubberBand(); base.OnRemoveAction(); if(notified)return; notified=true; closed(result); }
    }
}
