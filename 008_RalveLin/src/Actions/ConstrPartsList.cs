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

        public override void OnSetAction()
        {
            throw new NotImplementedException();
        }
    }
}
