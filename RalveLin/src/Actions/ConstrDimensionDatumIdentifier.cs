/*
 * Places a datum identifier, a location dimension labeled with the first letter sequence not yet
 * used by any top-level datum identifier in the active view's model. The user picks a source
 * point, which becomes the dimension's single point and, unless the position is already fixed,
 * offsets the label diagonally; the user then picks the label position.
 */
using System;
using System.Collections.Generic;

using RalveLin.GeoObject;

namespace RalveLin.Actions
{
    class ConstrDimensionDatumIdentifier: ConstructAction
    {
		private Dimension dimension;
		private GeoPointInput sourceInput;
		private GeoPointInput positionInput;

		public override void OnSetAction()
		{
			dimension = Dimension.Construct();
			dimension.DimType = Dimension.EDimType.DimLocation;
			dimension.LocationSymbolType = Dimension.ELocationSymbolType.DatumIdentifier;
			dimension.Normal = ActiveDrawingPlane.Normal;
			dimension.AddPoint(GeoPoint.Origin);
			dimension.DimLineRef = ConstrDefaults.DefaultDimPoint;
			dimension.SetDatumIdentifier(new DatumIdentifierData() {
				Identifier = GetNextIdentifier(Frame?.ActiveView?.Model)
			});
			TitleId = "Constr.Dimension.DatumIdentifier";
			ActiveObject = dimension;
			ShowActiveObject = false;
			sourceInput = new GeoPointInput("Constr.Dimension.DatumIdentifier.Source");
			sourceInput.SetGeoPointEvent += SetSource;
			positionInput = new GeoPointInput("Constr.Dimension.DatumIdentifier.Position");
			positionInput.SetGeoPointEvent += SetPosition;
			SetInput(sourceInput, positionInput);
			ShowAttributes = true;
			base.OnSetAction();
		}

		private void SetSource(GeoPoint point)
		{
			dimension.SetPoint(0, point);
			if (!positionInput.Fixed)
			{
				// The label sits WorldLength(15) along the sum of the drawing plane's X and Y
				// directions.
				double offset = WorldLength(15);
				dimension.DimLineRef = point + offset * (ActiveDrawingPlane.DirectionX + ActiveDrawingPlane.DirectionY);
			}
			ShowActiveObject = true;
		}

		private void SetPosition(GeoPoint point)
		{
			dimension.DimLineRef = point;
			ShowActiveObject = true;
		}

		public override string GetID()
		{
			return "Constr.Dimension.DatumIdentifier";
		}

		/// <summary>
		/// Collects the trimmed identifiers, ignoring case, then returns the first of A, B, …, Z,
		/// AA, … that is not among them. For example, with A and c used the result is B.
		/// </summary>
		private static string GetNextIdentifier(Model model)
		{
			HashSet<string> used = new(StringComparer.OrdinalIgnoreCase);
			if (model != null)
			{
				for (int i = 0; i < model.Count; i++)
				{
					if (model[i] is not Dimension dim
						|| dim.DimType != Dimension.EDimType.DimLocation
						|| dim.LocationSymbolType != Dimension.ELocationSymbolType.DatumIdentifier)
						continue;
					string existing = dim.DatumIdentifier.Identifier;
					if (!string.IsNullOrWhiteSpace(existing))
						used.Add(existing.Trim());
				}
			}
			for (int index = 0; index < int.MaxValue; index++)
			{
				string candidate = ToAlphabeticIdentifier(index);
				if (!used.Contains(candidate)) return candidate;
			}
			return "A";
		}

		/// <summary>
		/// Bijective base 26: index 0 gives A, 25 gives Z, 26 gives AA and 27 gives AB. Trace for
		/// 26: number 27 becomes 26, adding A, then 26/26 is 1, which becomes 0, adding another A,
		/// giving AA. A negative index gives A.
		/// </summary>
		internal static string ToAlphabeticIdentifier(int index)
		{
			if (index < 0) return "A";
			string result = string.Empty;
			for (int number = index + 1; number > 0; number /= 26)
			{
				number--;
				result = (char)('A' + number % 26) + result;
			}
			return result;
		}
	}
}
