namespace RalveLin.Actions
{
    /// <summary>
    /// The sheet-metal commands; the menu id of a command is "MenuId.SheetMetal." + its name
    /// (<see cref="SheetMetalCommandAction.CommandId"/>). SheetMetalCommandAction sets up and applies the
    /// commands by the names of the first block; the ribbon (004's InitializeSheetMetalRibbon), the
    /// operation form and its diagrams name the same commands by the other names, which are the same
    /// values. The order matters to the form: the commands from BendTable on use the extended help page,
    /// and those from FlangeRangeCorrect (Roll) on get their field rows ordered by FieldKeys.
    /// </summary>
    public enum SheetMetalCommand
    {
        Settings,
        Recognize,
        BasePlate,
        EdgeFlange,
        Bend,
        EditBend,
        Rip,
        BendRelief,
        Corner,
        Forming,
        Unfold,
        Refold,
        Check,
        FlatPattern,
        Export,
        BendTable,
        Hem,
        Jog,
        Roll,
        ContourFlange,
        BendManager,

        // Settings: thickness, radius, K-factor and relief with the section diagram.
        Setup = Settings,
        Create = Settings,
        Section = Settings,
        // Recognize (BoxConversion is its RecognitionMode 1).
        Detect = Recognize,
        Recognition = Recognize,
        BendBox = Recognize,
        Base = BasePlate,
        // EdgeFlange: flange range, position and length reference.
        Flange = EdgeFlange,
        FlangeRange = EdgeFlange,
        // Bend along a line: has a position, no length reference.
        LineBend = Bend,
        HemEdge = Bend,
        // EditBend: has a length reference, no position.
        Edit = EditBend,
        Notch = EditBend,
        Cut = Rip,
        Split = Rip,
        RipCut = Rip,
        Relief = BendRelief,
        Flatten = BendRelief,
        ReliefRange = BendRelief,
        Emboss = Forming,
        Form = Forming,
        FormBase = Forming,
        FlangeRangeCut = Forming,
        // Unfold and refold take over direct edits of the part (the direct-edit help page).
        Adjust = Unfold,
        Fit = Refold,
        ReverseBend = Refold,
        Validate = Check,
        CreatePattern = FlatPattern,
        ExportPattern = Export,
        ExportFlat = Export,
        ReliefTable = BendTable,
        // Hem: a 180° bend with R = gap / 2.
        HemBend = Hem,
        CreateBead = Hem,
        // Jog: two bends of height H.
        StepBend = Jog,
        CreateChannel = Jog,
        LoftBase = Jog,
        Loft = Roll,
        CreateRoll = Roll,
        RollBase = Roll,
        FlangeRangeCorrect = Roll,
        // ContourFlange: profile steps of several bends.
        FlangeSeries = ContourFlange,
        CreateDelta = ContourFlange,
        BendBase = ContourFlange
    }
}
