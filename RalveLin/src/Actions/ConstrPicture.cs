/*
 * Places a picture object whose corner and two edge vectors are recomputed by Update whenever an
 * input accepts a value. The bitmap is loaded once in OnSetAction and is used only for its
 * proportions. The constructor flag chooses between a corner and two edge points, or a corner with
 * a width and an optional height. Update runs after base.OnSetAction, so the picture appears at
 * once at the default width.
 */
using System;
using System.Drawing;
using RalveLin.GeoObject;

namespace RalveLin.Actions
{
    /// <summary>
    /// Places an image (read from a file) in the drawing plane: from its lower left corner and its width (the
    /// height follows the image's proportions unless it is typed), or from its corner and the ends of its two
    /// edges. Sizes of zero are refused.
    /// </summary>
    internal class ConstrPicture : ConstructAction
    {
        private readonly bool twoDirections;
        private readonly string fileName;
        private Bitmap image;
        private Picture picture;
        private GeoPoint corner, widthEnd;
        private bool widthEndGiven;
        private double width, height;
        private bool heightGiven;

        public ConstrPicture(bool twoDirections, string fileName)
        {
            this.twoDirections = twoDirections;
            this.fileName = fileName;
        }

        public override string GetID()
        {
            return twoDirections ? "Constr.Picture.RefPoint2Directions" : "Constr.Picture.RefPointWidthHeight";
        }

        public override void OnSetAction()
        {
            TitleId = GetID();
            image = new Bitmap(fileName);
            picture = Picture.Construct();
            picture.Path = fileName;
            Frame.Project?.SetDefaults(picture);
            // The default width is a quarter of the view size, or 100 when the view size is not
            // positive.
            width = WorldViewSize > 0.0 ? WorldViewSize / 4.0 : 100.0;
            heightGiven = widthEndGiven = false;
            corner = ActiveDrawingPlane.Location;
            GeoPointInput cornerInput = new GeoPointInput("Picture.RefPoint") { DefinesBasePoint = true };
            cornerInput.SetGeoPointEvent += p => { corner = p; Update(); };
            cornerInput.GetGeoPointEvent += () => corner;
            if (twoDirections)
            {
                GeoPointInput widthInput = new GeoPointInput("Picture.WidthPoint");
                widthInput.SetGeoPointExEvent += (p, didSnap) =>
                {
                    // A width point on the corner would give a zero-length width vector.
                    if (Precision.IsEqual(p, corner)) return false;
                    widthEnd = p;
                    widthEndGiven = true;
                    Update();
                    return true;
                };
                GeoPointInput heightInput = new GeoPointInput("Picture.HeightPoint");
                heightInput.SetGeoPointExEvent += (p, didSnap) =>
                {
                    // The cross product's length is the area spanned by the two edges, and it is
                    // compared with a tolerance scaled by their lengths. For example, w (10,0,0)
                    // and h (20,0,0) give a cross product of zero, so that height point is
                    // refused.
                    GeoVector w = widthEnd - corner, h = p - corner;
                    if ((w ^ h).Length < Precision.eps * Math.Max(1.0, w.Length * h.Length)) return false;
                    picture.Set(image, corner, w, h);
                    return true;
                };
                SetInput(cornerInput, widthInput, heightInput);
            }
            else
            {
                LengthInput widthInput = new LengthInput("Picture.Width");
                // Because && short-circuits, Changed, and with it the assignment, runs only for a
                // positive width.
                widthInput.SetLengthEvent += l => l > Precision.eps && Changed(() => width = l);
                widthInput.GetLengthEvent += () => width;
                // The mouse sets the width as its absolute distance from the corner along the
                // plane's x direction.
                widthInput.CalculateLengthEvent += p => Math.Abs((p - corner) * ActiveDrawingPlane.DirectionX.Normalized);
                LengthInput heightInput = new LengthInput("Picture.Height") { Optional = true };
                heightInput.SetLengthEvent += l => l > Precision.eps && Changed(() => { height = l; heightGiven = true; });
                // When no height was typed, it follows the image's proportions: width 200 with a
                // 400 by 300 image gives 150. Math.Max keeps an image width of zero from dividing
                // by zero.
                heightInput.GetLengthEvent += () => heightGiven ? height : width * image.Height / Math.Max(1, image.Width);
                SetInput(cornerInput, widthInput, heightInput);
            }
            ActiveObject = picture;
            base.OnSetAction();
            Update();
        }

        /// <summary>
        /// Always returns true, so the caller can use it as the accepted result.
        /// </summary>
        private bool Changed(System.Action change)
        {
            change();
            Update();
            return true;
        }

        private void Update()
        {
            Plane plane = ActiveDrawingPlane;
            if (twoDirections)
            {
                GeoVector w = widthEndGiven ? widthEnd - corner : width * plane.DirectionX.Normalized;
                // Normal ^ w lies in the plane at a right angle to the width edge, and its length
                // is scaled to the image's height-to-width ratio.
                GeoVector h = (plane.Normal ^ w).Normalized * (w.Length * image.Height / Math.Max(1, image.Width));
                picture.Set(image, corner, w, h);
                return;
            }
            double h2 = heightGiven ? height : width * image.Height / Math.Max(1, image.Width);
            picture.Set(image, corner, width * plane.DirectionX.Normalized, h2 * plane.DirectionY.Normalized);
        }
    }
}
