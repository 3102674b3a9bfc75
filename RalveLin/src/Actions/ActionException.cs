/*
 * Exception for failed actions, constructible only within this assembly from a reason text.
 */
using System.Text.Json;
using RalveLin.Analysis;
using RalveLin.Curve2D;
using RalveLin.GeoObject;
using RalveLin.Shapes;

namespace RalveLin.Actions;
public class ActionException : Exception { internal ActionException(string reason) : base(reason) { } }
