/*
 * Thin wrappers that each create a dialog, show it modally, dispose it, and turn the outcome into
 * a return value. They return the entered string or null, or true when the dialog closed with OK.
 * When the owner is a DynamicBlockEditorForm, Parameter, ActionSettings and Lookup add that
 * editor's definition unit caption in brackets to the title; any other owner leaves the title as
 * it is.
 */
using System;
using System.Windows.Forms;

namespace RalveLin.Forms;

internal static class EditorDialogs
{
    public static string? Text(IWin32Window owner, string title, string label, string initial)
    {
        using var dialog = new DynamicTextForm(title, label, initial);
        // Returns null whenever the dialog was not closed with OK.
        return dialog.ShowDialog(owner) == DialogResult.OK ? dialog.InputValue : null;
    }

    public static string? Choose(
        string title,
        string label,
        string[] values,
        Func<string, bool>? canChoose = null,
        string? disabledReason = null)
    {
        using var dialog = new DynamicTextForm(
            title, label, "", values, canChoose, disabledReason);
        // There is no owner parameter here, so whichever form is active at the time of the call
        // becomes the owner.
        return dialog.ShowDialog(Form.ActiveForm) == DialogResult.OK ? dialog.InputValue : null;
    }

    public static bool Parameter(IWin32Window owner, DynamicParameterSettings value)
    {
        using var dialog = new DynamicParameterForm(value);
        if (owner is DynamicBlockEditorForm editor)
            dialog.Text += " [" + editor.DefinitionUnitCaption + "]";
        return dialog.ShowDialog(owner) == DialogResult.OK;
    }

    public static bool ActionSettings(
        IWin32Window owner,
        DynamicActionSettings value,
        string kind,
        DynamicParameterKind parameter,
        DynamicParameterTargetOption[]? targets = null)
    {
        using var dialog = new DynamicActionForm(value, kind, parameter, targets);
        if (owner is DynamicBlockEditorForm editor)
            dialog.Text += " [" + editor.DefinitionUnitCaption + "]";
        return dialog.ShowDialog(owner) == DialogResult.OK;
    }

    public static void Lookup(
        IWin32Window owner,
        DynamicLookupSettings value,
        DynamicLookupInput[] inputs,
        Action apply)
    {
        using var dialog = new DynamicLookupForm(value, inputs, apply);
        if (owner is DynamicBlockEditorForm editor)
            dialog.Text += " [" + editor.DefinitionUnitCaption + "]";
        // The result is ignored and nothing is returned; the apply callback is passed to the form
        // instead.
        dialog.ShowDialog(owner);
    }
}
