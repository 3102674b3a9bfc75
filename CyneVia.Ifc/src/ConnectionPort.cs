using System;
using System.ComponentModel;
using RalveLin.UserInterface;

namespace CyneVia.Ifc
{
    /// <summary>
    /// Mutable holder with a public getter and setter on every member; the LocalizedDisplayName
    /// attributes supply the Japanese labels shown when it is edited in a property grid.
    /// </summary>
    public sealed class ConnectionPort
    {
        /// <summary>
        /// Each new instance gets a fresh Guid, and Browsable(false) hides it from the grid, so
        /// only code can change it.
        /// </summary>
        [Browsable(false)] public Guid   Id    { get; set; } = Guid.NewGuid();
        [LocalizedDisplayName("接続口名")] public string Name  { get; set; } = "接続口";
        [LocalizedDisplayName("分野")]     public string Domain { get; set; } = "PIPE";
        [LocalizedDisplayName("流れ")]     public string Flow   { get; set; } = "NOTDEFINED";
        [LocalizedDisplayName("系統")]     public string System { get; set; } = "NOTDEFINED";

        [LocalizedDisplayName("X (mm)")]        public double X  { get; set; }
        [LocalizedDisplayName("Y (mm)")]        public double Y  { get; set; }
        [LocalizedDisplayName("Z (mm)")]        public double Z  { get; set; }

        [LocalizedDisplayName("外向き軸X")]    public double Nx { get; set; }
        [LocalizedDisplayName("外向き軸Y")]    public double Ny { get; set; } = 0.0;
        /// <summary>
        /// With Nx left at 0, the default outward axis is (0, 0, 1), pointing along +Z; nothing
        /// here normalizes or checks the vector.
        /// </summary>
        [LocalizedDisplayName("外向き軸Z")]    public double Nz { get; set; } = 1.0;

        [LocalizedDisplayName("断面")]         public string Shape { get; set; } = "CIRCULAR";
        /// <summary>
        /// These sizes are nullable, so null means unset rather than zero, and nothing ties them to
        /// Shape.
        /// </summary>
        [LocalizedDisplayName("呼び径 (mm)")]  public double? Diameter { get; set; }
        [LocalizedDisplayName("内径 (mm)")]    public double? InnerDiameter { get; set; }
        [LocalizedDisplayName("外径 (mm)")]    public double? OuterDiameter { get; set; }
        [LocalizedDisplayName("幅 (mm)")]      public double? Width  { get; set; }
        [LocalizedDisplayName("高さ (mm)")]    public double? Height { get; set; }
        [LocalizedDisplayName("断面回転 (度)")] public double Roll   { get; set; }

        /// <summary>
        /// Both free-text fields default to an empty string, not null.
        /// </summary>
        [LocalizedDisplayName("呼称 (25A等)")] public string NominalLabel { get; set; } = "";
        [LocalizedDisplayName("接続方式・規格")] public string Connection { get; set; } = "";
    }
}
