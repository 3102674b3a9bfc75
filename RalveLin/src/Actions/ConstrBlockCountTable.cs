/*
 * Lets the user place a block-count table: on start, the table block is built from the given count
 * result and text height, and each entered point moves it there. The point input reads and updates
 * one stored position, so every move translates by the offset from the previous point.
 */
using RalveLin.GeoObject;
using RalveLin.UserInterface;

namespace RalveLin.Actions
{
    /// <summary>
    /// Aktion zum Einfügen einer BlockCountTable in die Zeichnung
    /// </summary>
    internal sealed class ConstrBlockCountTable : ConstructAction
    {
        private readonly BlockCountResult result; // bestehendes Zählergebnis
        private readonly double textHeight;       // Textgröße

        private RalveLin.GeoObject.Block? table; // erzeugter Block
        private GeoPoint position;                // aktuelle Position

        internal ConstrBlockCountTable(BlockCountResult result, double textHeight)
        {
            this.result = result;
            this.textHeight = textHeight;
        }

        public override void OnSetAction()
        {
            // Tabelle erstellen
            table = BlockReferenceCounting.CreateTable(result, Frame.ActiveView.Model, ActiveDrawingPlane, textHeight);
            // Seeding with the table's reference point makes the first move land that point on the
            // entered one.
            position = table.RefPoint;

            TitleId = "Constr.BlockCountTable";
            ActiveObject = table;
            ShowActiveObject = false;         // nur nach Änderung anzeigen

            // Eingabe der Position
            var geoIn = new GeoPointInput("Constr.BlockCountTable.Position");
            geoIn.SetGeoPointEvent += delegate (GeoPoint p)
            {
                // For example, moving from (0,0) to (5,2) shifts the whole block by (5,2).
                table!.Modify(ModOp.Translate(p - position));
                position = p;
                ShowActiveObject = true;
            };
            geoIn.GetGeoPointEvent += delegate ()
            {
                return position;
            };

            SetInput(new object[] { geoIn });

            ShowAttributes = true;
            base.OnSetAction();
        }

        public override string GetID()
        {
            return "Constr.BlockCountTable";
        }
    }
}
