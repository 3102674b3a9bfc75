using System;

namespace RalveLin
{
	/// <summary>
	/// アクション開始時の通知
	/// </summary>
	public delegate void ActionStartedDelegate(RalveLin.Actions.Action action);

	/// <summary>
	/// アクション終了時の通知
	/// </summary>
	public delegate void ActionTerminatedDelegate(RalveLin.Actions.Action action);

	/// <summary>
	/// コントロールセンター生成時の通知
	/// </summary>
	public delegate void ControlCenterCreatedDelegate(RalveLin.UserInterface.IControlCenter controlCenter);

	/// <summary>
	/// 変更時の通知
	/// </summary>
	public delegate void DidModifyDelegate(object sender, EventArgs args);
}
