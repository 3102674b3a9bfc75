using System;

namespace RalveLin.Actions
{
    /// <summary>
    /// Places a parts list table (a block made from the parts list data) with the mouse.
    /// </summary>
    public class ConstrPartsList : ConstructAction
    {
        private readonly PartsListData data;

        public ConstrPartsList(PartsListData data)
        {
            this.data = data;
        }

        public override string GetID()
        {
            return "Constr.PartsList";
        }

        /// <summary>The table's origin follows the mouse in the drawing plane; the block is rebuilt from the data each time so
        /// that the data it stores holds the placement.</summary>
        public override void OnSetAction()
        {
            TitleId = "Constr.PartsList";
            Model model = Frame.ActiveView?.Model ?? Frame.Project?.GetActiveModel();
            Plane plane = ActiveDrawingPlane;
            SetPlacement(plane.Location, plane);
            GeoObject.Block table = PartsListOperations.CreateBlock(data, model);
            Frame.Project?.SetDefaults(table);
            GeoPointInput position = new GeoPointInput("Constr.PartsList.Position");
            position.SetGeoPointEvent += p =>
            {
                SetPlacement(p, ActiveDrawingPlane);
                PartsListOperations.ApplyToBlock(table, data, model);
                ShowActiveObject = true;
            };
            position.GetGeoPointEvent += () => data.GetOrigin();
            SetInput(position);
            ActiveObject = table;
            ShowActiveObject = false;
            ShowAttributes = true;
            base.OnSetAction();
        }

        private void SetPlacement(GeoPoint origin, Plane plane)
        {
            data.OriginX = origin.x;
            data.OriginY = origin.y;
            data.OriginZ = origin.z;
            data.XAxisX = plane.DirectionX.x;
            data.XAxisY = plane.DirectionX.y;
            data.XAxisZ = plane.DirectionX.z;
            data.YAxisX = plane.DirectionY.x;
            data.YAxisY = plane.DirectionY.y;
            data.YAxisZ = plane.DirectionY.z;
        }
    }
}
