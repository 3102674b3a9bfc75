using System.Drawing;
namespace RalveLin.Jww
{
 // JWW stores colors as a COLORREF (0x00BBGGRR) with red in the low byte.
 internal static class JwwColorEncoding
 {
  /// <summary>
  /// Red comes from the low byte; alpha is always opaque.
  /// </summary>
  internal static Color Decode(uint colorRef)=>Color.FromArgb((int)colorRef&255,(int)((colorRef>>8)&255),(int)((colorRef>>16)&255));
  internal static uint Encode(Color color)=>(uint)color.R|((uint)color.G<<8)|((uint)color.B<<16);
 }
}
