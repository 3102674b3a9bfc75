/*
 * Names the ways a model view can be divided into viewports.
 */
namespace RalveLin.Forms;

public enum ModelViewportLayout {
    Single,
    TwoVertical,
    TwoHorizontal,
    ThreeVertical,
    ThreeHorizontal,
    ThreeLeft,
    ThreeRight,
    ThreeTop,
    ThreeBottom,
    Four
}
