/*
 * Shows a modal dialog that lists each block attribute prompt with its tag and a text box for its
 * value, and writes the edited text back into the same prompt objects only when OK is pressed. The
 * constructor builds a three-column table and records each prompt's TextBox in editors. ShowDialog
 * is the entry point: it creates, shows and disposes the form, and returns true only for OK. The
 * OK click copies every editor's text into its prompt's Value, Cancel leaves the values as they
 * were, and focus goes to the first editor once the form is shown.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;
using RalveLin.UserInterface;

namespace RalveLin.Forms
{
    internal sealed class BlockAttributeValuesDialog : Form
    {
        /// <summary>
        /// The caller's own list, so edits made by StoreValues are seen by the caller through the
        /// same objects.
        /// </summary>
        private readonly IList<BlockAttributePromptValue> promptValues;
        /// <summary>
        /// Links each prompt object to its editor, so StoreValues and FocusFirstEditor can find the
        /// text box for a prompt without relying on control order.
        /// </summary>
        private readonly Dictionary<BlockAttributePromptValue, TextBox> editors;

        private BlockAttributeValuesDialog(string blockName, IList<BlockAttributePromptValue> promptValues)
        {
            if (promptValues == null)
            {
                throw new ArgumentNullException(nameof(promptValues));
            }

            this.promptValues = promptValues;
            this.editors = new Dictionary<BlockAttributePromptValue, TextBox>();

            this.Text = StringTable.GetString("Block.Attribute.Dialog.Title");
            this.StartPosition = FormStartPosition.CenterParent;
            this.MinimumSize = new Size(520, 320);
            // Height starts at 230 and grows by 42 per prompt, capped at 720: 3 prompts give 356,
            // 12 would give 734 and are cut to 720, and the scrolling panel takes the rest. One
            // prompt gives 272, which MinimumSize raises to 320.
            this.Size = new Size(680, Math.Min(720, 230 + (promptValues.Count * 42)));
            this.ShowIcon = false;
            this.ShowInTaskbar = false;
            this.AutoScaleMode = AutoScaleMode.Font;

            Label blockLabel = new Label
            {
                AutoSize = true,
                Dock = DockStyle.Fill,
                Padding = new Padding(0, 0, 0, 8),
                Text = StringTable.GetString("Block.Attribute.Dialog.BlockName") + ": " + (blockName ?? string.Empty)
            };

            TableLayoutPanel table = new TableLayoutPanel
            {
                AutoSize = true,
                AutoSizeMode = AutoSizeMode.GrowAndShrink,
                ColumnCount = 3,
                Dock = DockStyle.Top,
                Padding = new Padding(0),
                Margin = new Padding(0)
            };
            // The prompt and value columns each get 38 percent of the width, and the tag column
            // the 24 percent between them.
            table.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 38f));
            table.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 24f));
            table.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 38f));
            AddHeader(table, 0, StringTable.GetString("Block.Attribute.Dialog.Prompt"));
            AddHeader(table, 1, StringTable.GetString("Block.Attribute.Dialog.Tag"));
            AddHeader(table, 2, StringTable.GetString("Block.Attribute.Dialog.Value"));

            // Row 0 holds the headers, so attribute rows start at index 1.
            table.RowStyles.Add(new RowStyle(SizeType.AutoSize));
            int rowIndex = 1;
            foreach (BlockAttributePromptValue value in promptValues)
            {
                bool multiline = value.Flags.HasFlag(BlockAttributeFlags.MultiLine);
                // Multiline attributes get a row twice as tall (68 against 34) so their editor can
                // show several lines.
                table.RowStyles.Add(new RowStyle(SizeType.Absolute, multiline ? 68f : 34f));

                Label promptLabel = new Label
                {
                    AutoEllipsis = true,
                    Dock = DockStyle.Fill,
                    TextAlign = ContentAlignment.MiddleLeft,
                    Text = string.IsNullOrWhiteSpace(value.Prompt) ? value.Tag : value.Prompt
                };

                Label tagLabel = new Label
                {
                    AutoEllipsis = true,
                    Dock = DockStyle.Fill,
                    ForeColor = SystemColors.GrayText,
                    TextAlign = ContentAlignment.MiddleLeft,
                    Text = value.Tag
                };

                TextBox editor = new TextBox
                {
                    AcceptsReturn = multiline,
                    Dock = DockStyle.Fill,
                    Multiline = multiline,
                    ScrollBars = multiline ? ScrollBars.Vertical : ScrollBars.None,
                    Text = value.Value ?? string.Empty
                };
                // Dictionary.Add throws if two entries in promptValues compare equal as keys.
                editors.Add(value, editor);

                table.Controls.Add(promptLabel, 0, rowIndex);
                table.Controls.Add(tagLabel, 1, rowIndex);
                table.Controls.Add(editor, 2, rowIndex);
                rowIndex++;
            }

            // The table is docked to the top inside a scrolling panel, so rows beyond the visible
            // height can be scrolled.
            Panel tablePanel = new Panel
            {
                AutoScroll = true,
                BorderStyle = BorderStyle.FixedSingle,
                Dock = DockStyle.Fill,
                Padding = new Padding(8)
            };
            tablePanel.Controls.Add(table);

            Button okButton = new Button
            {
                AutoSize = true,
                DialogResult = DialogResult.OK,
                Text = StringTable.GetString("Block.Attribute.Dialog.Ok")
            };

            Button cancelButton = new Button
            {
                AutoSize = true,
                DialogResult = DialogResult.Cancel,
                Text = StringTable.GetString("Block.Attribute.Dialog.Cancel")
            };

            FlowLayoutPanel buttonPanel = new FlowLayoutPanel
            {
                AutoSize = true,
                Dock = DockStyle.Fill,
                FlowDirection = FlowDirection.RightToLeft,
                Padding = new Padding(0, 8, 0, 0),
                WrapContents = false
            };
            // With right-to-left flow, Cancel, added first, sits at the far right and OK sits to
            // its left.
            buttonPanel.Controls.Add(cancelButton);
            buttonPanel.Controls.Add(okButton);

            TableLayoutPanel rootPanel = new TableLayoutPanel
            {
                ColumnCount = 1,
                Dock = DockStyle.Fill,
                Padding = new Padding(12),
                RowCount = 3
            };
            rootPanel.RowStyles.Add(new RowStyle(SizeType.AutoSize));
            // The middle row takes all remaining height, which keeps the buttons at the bottom as
            // the form resizes.
            rootPanel.RowStyles.Add(new RowStyle(SizeType.Percent, 100f));
            rootPanel.RowStyles.Add(new RowStyle(SizeType.AutoSize));
            rootPanel.Controls.Add(blockLabel, 0, 0);
            rootPanel.Controls.Add(tablePanel, 0, 1);
            rootPanel.Controls.Add(buttonPanel, 0, 2);

            this.Controls.Add(rootPanel);
            // Enter acts as OK and Escape as Cancel; only the OK path reaches StoreValues.
            this.AcceptButton = okButton;
            this.CancelButton = cancelButton;

            // Values are stored in the click handler, so they are already written when ShowDialog
            // returns OK.
            okButton.Click += (_, _) =>
            {
                StoreValues();
            };

            this.Shown += (_, _) =>
            {
                FocusFirstEditor();
            };
        }

        internal static bool ShowDialog(IWin32Window owner, string blockName, IList<BlockAttributePromptValue> promptValues)
        {
            using BlockAttributeValuesDialog dialog = new BlockAttributeValuesDialog(blockName, promptValues);
            return dialog.ShowDialog(owner) == DialogResult.OK;
        }

        private static void AddHeader(TableLayoutPanel table, int column, string text)
        {
            Label label = new Label
            {
                AutoSize = true,
                Dock = DockStyle.Fill,
                Font = new Font(SystemFonts.MessageBoxFont, FontStyle.Bold),
                Padding = new Padding(0, 0, 0, 6),
                Text = text
            };
            table.Controls.Add(label, column, 0);
        }

        private void StoreValues()
        {
            foreach (BlockAttributePromptValue promptValue in promptValues)
            {
                if (editors.TryGetValue(promptValue, out TextBox editor))
                {
                    // Every prompt is overwritten, unchanged ones included.
                    promptValue.Value = editor.Text ?? string.Empty;
                }
            }
        }

        private void FocusFirstEditor()
        {
            // Walks the list rather than the dictionary so that focus goes to the first prompt's
            // editor. An empty list focuses nothing, and SelectAll lets typing replace the
            // existing text.
            foreach (BlockAttributePromptValue promptValue in promptValues)
            {
                if (editors.TryGetValue(promptValue, out TextBox editor))
                {
                    editor.Focus();
                    editor.SelectAll();
                    break;
                }
            }
        }
    }
}
