using System.Linq;

namespace RalveLin.Forms
{
	/// <summary>
	/// The running actions of a <see cref="CadFrame"/>, for the places that must adjust them when
	/// views come and go.
	/// </summary>
	public class ActionStack
	{
		private readonly CadFrame frame;

		internal ActionStack(CadFrame frame)
		{
			this.frame = frame;
		}

		/// <summary>Actions bound to <paramref name="oldView"/> continue in <paramref name="newView"/> (the view is going away).</summary>
		public void ReplaceCurrentMouseView(IView oldView, IView newView)
		{
			if (oldView == null) return;
			foreach (Actions.Action action in frame.Actions.Where(a => ReferenceEquals(a.OnlyThisView, oldView)))
				action.OnlyThisView = newView;
		}
	}
}
