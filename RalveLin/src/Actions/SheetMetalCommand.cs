namespace RalveLin.Actions
{
    /// <summary>
    /// The sheet-metal commands; the menu id of a command is "MenuId.SheetMetal." + its name
    /// (<see cref="SheetMetalCommandAction.CommandId"/>). SheetMetalCommandAction sets up and applies the
    /// commands by the names of the first block; the ribbon (CyneVia's InitializeSheetMetalRibbon), the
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

        // The same commands under the names of the ribbon, the shortcuts and the form (ribbon / form name =
        // action name): Setup, Create, Section = Settings; Detect, Recognition, BendBox = Recognize;
        // Base = BasePlate; Flange, FlangeRange = EdgeFlange; LineBend, HemEdge = Bend (a position, no
        // length reference); Edit, Notch = EditBend (a length reference, no position); Cut, Split, RipCut =
        // Rip; Relief, Flatten, ReliefRange = BendRelief; Emboss, Form, FormBase, FlangeRangeCut = Forming;
        // Adjust = Unfold and Fit, ReverseBend = Refold (they take over direct edits); Validate = Check;
        // CreatePattern = FlatPattern; ExportPattern, ExportFlat = Export; ReliefTable = BendTable; HemBend,
        // CreateBead = Hem; StepBend, CreateChannel, LoftBase = Jog; Loft, CreateRoll, RollBase,
        // FlangeRangeCorrect = Roll; FlangeSeries, CreateDelta, BendBase = ContourFlange.
        // ToString (and so CommandId, the ribbon's texts and the shortcut ids) gives one name of each value:
        // Mono finds it by a binary search in its name table sorted by value, so the lines below stand in the
        // order that makes that name the ribbon's (Setup, Detect, Base, Flange, Bend, EditBend, Cut, Relief,
        // Corner, Emboss, Unfold, Refold, Check, CreatePattern, ExportPattern, ReliefTable, HemBend, StepBend,
        // Loft, FlangeSeries, BendManager).
        ReliefTable = BendTable,
        RipCut = Rip,
        ReverseBend = Refold,
        Recognition = Recognize,
        Fit = Refold,
        Adjust = Unfold,
        BendBase = ContourFlange,
        Form = Forming,
        CreatePattern = FlatPattern,
        HemBend = Hem,
        StepBend = Jog,
        ExportFlat = Export,
        Section = Settings,
        BendBox = Recognize,
        RollBase = Roll,
        Flange = EdgeFlange,
        Create = Settings,
        Relief = BendRelief,
        Loft = Roll,
        FormBase = Forming,
        FlangeSeries = ContourFlange,
        FlangeRangeCorrect = Roll,
        Notch = EditBend,
        Flatten = BendRelief,
        Validate = Check,
        CreateBead = Hem,
        Base = BasePlate,
        Cut = Rip,
        ExportPattern = Export,
        HemEdge = Bend,
        LineBend = Bend,
        Emboss = Forming,
        CreateRoll = Roll,
        FlangeRangeCut = Forming,
        Split = Rip,
        ReliefRange = BendRelief,
        Setup = Settings,
        Edit = EditBend,
        FlangeRange = EdgeFlange,
        LoftBase = Jog,
        Detect = Recognize,
        CreateChannel = Jog,
        CreateDelta = ContourFlange
    }
}
