/*
 * Lists the project's external references in a grid, one row per non-null definition, with the
 * definition object kept in the row's Tag. The selected row decides which buttons are enabled and
 * what the details box shows. Reload, load toggle, repath and detach change the project at once
 * through ExternalReferenceOperations, wrapped in RunOperation. Attach does not touch the project:
 * it stores the chosen file and attachment type in Result and closes with OK, so the caller must
 * perform the attachment.
 */
using System;
using System.Windows.Forms;
using System.IO;
using RalveLin;
using RalveLin.UserInterface;

namespace RalveLin.Forms;

public partial class ExternalReferenceManagerForm : Form
{
    private readonly Project project;

    public ExternalReferenceManagerForm(Project project)
    {
        // The null check comes before any UI work, because RefreshRows reads project during
        // construction.
        this.project = project ?? throw new ArgumentNullException(nameof(project));
        InitializeComponent();
        // Choices are localized first and index 0 selected after, so Attach is the default;
        // attachButton_Click reads index 1 as Overlay, so the item order must not change.
        DialogLocalization.LocalizeChoices(attachmentTypeComboBox);
        attachmentTypeComboBox.SelectedIndex = 0;
        RefreshRows();
    }

    /// <summary>
    /// Stays null unless the user picked a file through Attach; closing any other way leaves it
    /// null.
    /// </summary>
    public ExternalReferenceManagerResult Result { get; private set; }

    private ExternalReferenceDefinition SelectedDefinition
    {
        get
        {
            // Returns null for zero selected rows or more than one, and for a row whose Tag is not
            // a definition. MultiSelect is false, so in practice this means no selection.
            if (externalReferencesGridView.SelectedRows.Count != 1)
                return null;
            return externalReferencesGridView.SelectedRows[0].Tag as ExternalReferenceDefinition;
        }
    }

    private void RefreshRows()
    {
        // The selection is captured before Rows.Clear, which drops it, and is restored below by
        // matching the same object reference.
        var currentDefinition = SelectedDefinition;
        externalReferencesGridView.Rows.Clear();
        foreach (var definition in project.ExternalReferences)
        {
            if (definition == null)
                continue;

            // The argument order must match the grid's column order: name, status, type,
            // instances, path.
            var rowIndex = externalReferencesGridView.Rows.Add(
                definition.Name,
                StatusText(ExternalReferenceOperations.GetStatus(project, definition)),
                definition.AttachmentType == ExternalReferenceAttachmentType.Attach ? "アタッチ" : "オーバーレイ",
                ExternalReferenceOperations.CountPlacements(project, definition),
                ExternalReferenceOperations.ResolveSourcePath(project, definition));
            var row = externalReferencesGridView.Rows[rowIndex];
            row.Tag = definition;
            if (ReferenceEquals(definition, currentDefinition))
                row.Selected = true;
            if (!string.IsNullOrWhiteSpace(definition.LastError))
                row.ErrorText = definition.LastError;
        }
        // Called after the rebuild so the buttons and details reflect the final selection, which
        // is empty if the old definition is gone.
        UpdateButtons();
    }

    private static string StatusText(ExternalReferenceStatus status)
    {
        switch (status)
        {
            case ExternalReferenceStatus.Loaded:
                return DialogText.Get("読込済み");
            case ExternalReferenceStatus.Unloaded:
                return DialogText.Get("ロード解除");
            case ExternalReferenceStatus.Missing:
                return DialogText.Get("参照先なし");
            case ExternalReferenceStatus.OutOfDate:
                return DialogText.Get("更新あり");
            // Any status not listed, including values added later to the enum, is shown as the
            // error text.
            default:
                return DialogText.Get("エラー");
        }
    }

    private void UpdateButtons()
    {
        var definition = SelectedDefinition;
        var hasDefinition = definition != null;
        reloadButton.Enabled = hasDefinition;
        loadToggleButton.Enabled = hasDefinition;
        repathButton.Enabled = hasDefinition;
        detachButton.Enabled = hasDefinition;
        // The label tells what a click will do: a loaded definition offers unloading, anything
        // else offers reloading, matching loadToggleButton_Click.
        loadToggleButton.Text = definition != null && definition.IsLoaded ? DialogText.Get("ロード解除") : DialogText.Get("再ロード");
        // Nothing selected gives an empty box; otherwise a recorded LastError takes precedence
        // over the resolved source path.
        detailsTextBox.Text = definition == null
            ? string.Empty
            : (string.IsNullOrWhiteSpace(definition.LastError)
                ? ExternalReferenceOperations.ResolveSourcePath(project, definition)
                : definition.LastError);
    }

    private void externalReferencesGridView_SelectionChanged(object sender, EventArgs e)
    {
        UpdateButtons();
    }

    private void attachButton_Click(object sender, EventArgs e)
    {
        using (var dialog = CreateDrawingOpenDialog())
        {
            if (dialog.ShowDialog(this) != DialogResult.OK)
                return;

            // Index 1 maps to Overlay; any other index, including -1, maps to Attach.
            Result = new ExternalReferenceManagerResult
            {
                AttachFileName = dialog.FileName,
                AttachmentType = attachmentTypeComboBox.SelectedIndex == 1
                    ? ExternalReferenceAttachmentType.Overlay
                    : ExternalReferenceAttachmentType.Attach
            };
            DialogResult = DialogResult.OK;
            Close();
        }
    }

    private void reloadButton_Click(object sender, EventArgs e)
    {
        var definition = SelectedDefinition;
        if (definition == null)
            return;
        RunOperation(() => ExternalReferenceOperations.Reload(project, definition));
    }

    private void loadToggleButton_Click(object sender, EventArgs e)
    {
        var definition = SelectedDefinition;
        if (definition == null)
            return;
        RunOperation(() =>
        {
            // An unloaded definition is brought back with Reload rather than SetLoaded(true).
            if (definition.IsLoaded)
                ExternalReferenceOperations.SetLoaded(project, definition, false);
            else
                ExternalReferenceOperations.Reload(project, definition);
        });
    }

    private void repathButton_Click(object sender, EventArgs e)
    {
        var definition = SelectedDefinition;
        if (definition == null)
            return;
        using (var dialog = CreateDrawingOpenDialog())
        {
            var currentPath = ExternalReferenceOperations.ResolveSourcePath(project, definition);
            // The dialog is pre-filled with the current folder and file name only when a source
            // path resolves.
            if (!string.IsNullOrWhiteSpace(currentPath))
            {
                dialog.InitialDirectory = Path.GetDirectoryName(currentPath);
                dialog.FileName = Path.GetFileName(currentPath);
            }
            if (dialog.ShowDialog(this) != DialogResult.OK)
                return;
            // The lambda reads dialog.FileName, which is safe because RunOperation runs it
            // synchronously before the using block disposes the dialog.
            RunOperation(() => ExternalReferenceOperations.Repath(project, definition, dialog.FileName));
        }
    }

    private void detachButton_Click(object sender, EventArgs e)
    {
        var definition = SelectedDefinition;
        if (definition == null)
            return;
        var answer = MessageBox.Show(
            this,
            DialogText.Format("外部参照 '{0}' とその配置を図面から切り離しますか？", definition.Name),
            DialogText.Get("外部参照の切り離し"),
            MessageBoxButtons.YesNo,
            MessageBoxIcon.Question);
        if (answer != DialogResult.Yes)
            return;
        RunOperation(() => ExternalReferenceOperations.Detach(project, definition));
    }

    /// <summary>
    /// Exceptions are shown to the user instead of propagating, and the grid is rebuilt either way
    /// so partial changes and any LastError appear.
    /// </summary>
    private void RunOperation(Action operation)
    {
        try
        {
            operation();
        }
        catch (Exception ex)
        {
            MessageBox.Show(this, ex.Message, DialogText.Get("外部参照"), MessageBoxButtons.OK, MessageBoxIcon.Error);
        }
        RefreshRows();
    }

    /// <summary>
    /// The caller owns the returned dialog and must dispose it, as both callers do with using.
    /// </summary>
    private static OpenFileDialog CreateDrawingOpenDialog()
    {
        var dialog = new OpenFileDialog();
        dialog.CheckFileExists = true;
        dialog.Multiselect = false;
        dialog.Filter =
            "CAD図面 (*.jdc;*.jdc.json;*.dwg;*.dxf;*.jww)|*.jdc;*.jdc.json;*.dwg;*.dxf;*.jww|" +
            "CyneVia (*.jdc;*.jdc.json)|*.jdc;*.jdc.json|" +
            "DWG (*.dwg)|*.dwg|" +
            "DXF (*.dxf)|*.dxf|" +
            "JWCAD (*.jww)|*.jww|" +
            "すべてのファイル (*.*)|*.*";
        return dialog;
    }
}
