/*
 * Lets the user edit a parts list's settings and rows in a grid while working on a private copy of
 * the caller's data. The static ShowDialog builds the dialog; InitializeDialog takes the copy and
 * LoadData fills the controls from it. okButton_Click writes the controls back into that copy, and
 * ShowDialog then hands a clone of it to the caller. The gridColumns map links each column
 * variable to a grid column and is built once, on first use. ReadGridRow and WriteGridRow move
 * values between PartsListRow objects and grid rows through that map.
 */
using PartsListGrowthDirection = RalveLin.GeoObject.PartsListGrowthDirection; using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Windows.Forms;

namespace RalveLin.Forms
{
    public partial class PartsListDialog : Form
    {
        /// <summary>
        /// Used by DisplayHeader to tell a header still at its default from one the user renamed.
        /// </summary>
        private static readonly Dictionary<string, string> defaultHeaders =
            PartsListVariables.CreateDefaultColumns().ToDictionary(
                column => column.Variable,
                column => column.Header,
                StringComparer.OrdinalIgnoreCase);

        /// <summary>
        /// Caller's object; apart from its initial Data, only its AggregatedRows are read, by the
        /// re-aggregate button.
        /// </summary>
        private PartsListDialogData dialogData;
        /// <summary>
        /// The copy the dialog edits; the caller's data changes only after OK, in ShowDialog.
        /// </summary>
        private PartsListData workingData;
        /// <summary>
        /// Stays null until EnsureGridColumns builds it; keys are compared case-insensitively.
        /// </summary>
        private Dictionary<string, DataGridViewColumn> gridColumns;

        /// <summary>
        /// A header equal to its default goes through DialogText.Get; a renamed header, or one
        /// whose variable has no default, is shown as stored. The comparison is ordinal and
        /// case-sensitive, so a header that differs only in case counts as renamed.
        /// </summary>
        private static string DisplayHeader(PartsListColumnDefinition column)
        {
            string defaultHeader;
            return defaultHeaders.TryGetValue(column.Variable, out defaultHeader) &&
                   column.Header == defaultHeader
                ? RalveLin.UserInterface.DialogText.Get(defaultHeader)
                : column.Header;
        }

        /// <summary>
        /// Starts from an empty data set with no aggregated rows.
        /// </summary>
        public PartsListDialog()
        {
            InitializeComponent();
            InitializeDialog(new PartsListDialogData(new PartsListData(), new List<PartsListRow>()));
        }

        private PartsListDialog(PartsListDialogData source)
        {
            InitializeComponent();
            InitializeDialog(source);
        }

        /// <summary>
        /// On cancel, returns false and leaves data as it was. The using block disposes the dialog
        /// on both return paths.
        /// </summary>
        public static bool ShowDialog(IWin32Window owner, PartsListDialogData data)
        {
            if (data == null) throw new ArgumentNullException("data");
            using (PartsListDialog dialog = new PartsListDialog(data))
            {
                if (dialog.ShowDialog(owner) != DialogResult.OK) return false;
                data.Data = dialog.workingData.Clone();
                return true;
            }
        }

        private void InitializeDialog(PartsListDialogData source)
        {
            dialogData = source;
            // A null Data starts from a new PartsListData.
            workingData = source.Data != null ? source.Data.Clone() : new PartsListData();
            LoadData();
        }

        private void LoadData()
        {
            // Runs before any control is set from workingData.
            workingData.EnsureValid();
            // Columns come before rows so that WriteGridRow finds every mapped column.
            ConfigureColumns();
            titleTextBox.Text = workingData.Title ?? string.Empty;
            synchronizeCheckBox.Checked = workingData.SynchronizeWithCallouts;
            showTitleCheckBox.Checked = workingData.ShowTitle;
            // Index 1 means StartingEnd and index 0 means everything else; okButton_Click maps
            // back the same way, so the combo items must stay in this order.
            growthDirectionComboBox.SelectedIndex = workingData.GrowthDirection == PartsListGrowthDirection.StartingEnd ? 1 : 0;
            textHeightNumericUpDown.Value = DecimalValue(workingData.PaperTextHeight, textHeightNumericUpDown);
            rowHeightNumericUpDown.Value = DecimalValue(workingData.PaperRowHeight, rowHeightNumericUpDown);
            LoadRows(workingData.Rows);
        }

        /// <summary>
        /// Setting NumericUpDown.Value outside Minimum..Maximum throws, so the value is clamped. A
        /// double that Convert.ToDecimal rejects (NaN, infinity, too large) falls back to Minimum.
        /// Example: a row height of 500 becomes the row control's Maximum, 200.
        /// </summary>
        private static decimal DecimalValue(double value, NumericUpDown control)
        {
            decimal result;
            try { result = Convert.ToDecimal(value, CultureInfo.InvariantCulture); }
            catch { result = control.Minimum; }
            return Math.Max(control.Minimum, Math.Min(control.Maximum, result));
        }

        private void LoadRows(IEnumerable<PartsListRow> rows)
        {
            // Clearing first makes a reload replace the rows instead of appending; null rows leave
            // the grid empty.
            partsDataGridView.Rows.Clear();
            if (rows == null) return;
            foreach (PartsListRow row in rows)
            {
                int index = partsDataGridView.Rows.Add();
                WriteGridRow(partsDataGridView.Rows[index], row);
            }
        }

        private List<PartsListRow> ReadRows()
        {
            List<PartsListRow> rows = new List<PartsListRow>();
            foreach (DataGridViewRow gridRow in partsDataGridView.Rows)
            {
                // Skips the placeholder row in case user row-adding is enabled.
                if (!gridRow.IsNewRow) rows.Add(ReadGridRow(gridRow));
            }
            return rows;
        }

        private void reaggregateButton_Click(object sender, EventArgs e)
        {
            // Merges the grid's current rows, manual edits included, with the aggregated rows. A
            // null dialogData or AggregatedRows merges against an empty list. Only the grid is
            // rebuilt; workingData is untouched until OK.
            var rows = PartsListOperations.MergeAggregatedRows(
                ReadRows(),
                dialogData?.AggregatedRows ?? new List<PartsListRow>(),
                workingData.Columns);
            LoadRows(rows);
        }

        private void addButton_Click(object sender, EventArgs e)
        {
            int index = partsDataGridView.Rows.Add();
            // The new row is flagged IsManual, which WriteGridRow keeps in its Tag; focus then
            // goes to its item cell for editing.
            WriteGridRow(partsDataGridView.Rows[index], new PartsListRow { IsManual = true });
            partsDataGridView.CurrentCell = partsDataGridView.Rows[index].Cells[itemColumn.Index];
            partsDataGridView.BeginEdit(true);
        }

        private void deleteButton_Click(object sender, EventArgs e)
        {
            // Snapshot with ToArray, because removing rows while enumerating SelectedRows would
            // change the collection mid-loop.
            foreach (DataGridViewRow gridRow in partsDataGridView.SelectedRows.Cast<DataGridViewRow>().ToArray())
            {
                if (!gridRow.IsNewRow) partsDataGridView.Rows.Remove(gridRow);
            }
        }

        private void moveUpButton_Click(object sender, EventArgs e)
        {
            MoveCurrentRow(-1);
        }

        private void moveDownButton_Click(object sender, EventArgs e)
        {
            MoveCurrentRow(1);
        }

        private void exportCsvButton_Click(object sender, EventArgs e)
        {
            // Commits any cell being edited so ReadRows sees it, and syncs workingData.Columns
            // with the on-screen column order that the export uses.
            partsDataGridView.EndEdit();
            SaveGridColumnOrder();
            using (SaveFileDialog dialog = new SaveFileDialog
            {
                AddExtension = true,
                DefaultExt = "csv",
                FileName = CreateDefaultCsvFileName(),
                Filter = RalveLin.UserInterface.DialogText.Get("CSVファイル (*.csv)|*.csv|すべてのファイル (*.*)|*.*"),
                FilterIndex = 1,
                RestoreDirectory = true,
                Title = RalveLin.UserInterface.DialogText.Get("部品表CSV書き出し")
            })
            {
                if (dialog.ShowDialog(this) != DialogResult.OK) return;
                // Any failure while building or writing the file is reported with its message; the
                // parts list dialog stays open.
                try
                {
                    File.WriteAllBytes(
                        dialog.FileName,
                        PartsListCsv.CreateUtf8FileBytes(
                            ReadRows(),
                            workingData.Columns,
                            exportHiddenColumnsCheckBox.Checked));
                    MessageBox.Show(
                        this,
                        RalveLin.UserInterface.DialogText.Get("CSVファイルを書き出しました。"),
                        RalveLin.UserInterface.DialogText.Get("部品表"),
                        MessageBoxButtons.OK,
                        MessageBoxIcon.Information);
                }
                catch (Exception exception)
                {
                    MessageBox.Show(
                        this,
                        RalveLin.UserInterface.DialogText.Get("CSVファイルを書き出せませんでした。\r\n") + exception.Message,
                        RalveLin.UserInterface.DialogText.Get("部品表"),
                        MessageBoxButtons.OK,
                        MessageBoxIcon.Error);
                }
            }
        }

        /// <summary>
        /// Example: a title of " A/B " trims to "A/B", the invalid '/' becomes '_', giving
        /// "A_B.csv". A blank title falls back to a fixed default name.
        /// </summary>
        private string CreateDefaultCsvFileName()
        {
            string title = titleTextBox.Text.Trim();
            if (string.IsNullOrWhiteSpace(title)) title = "部品表";
            foreach (char invalid in Path.GetInvalidFileNameChars())
            {
                title = title.Replace(invalid, '_');
            }
            return title + ".csv";
        }

        /// <summary>
        /// Moves a row by reading it into a PartsListRow, removing it, inserting a blank row at the
        /// target and writing the values back, so cells and the manual flag travel together.
        /// Example: with 5 rows and the current row at index 4, an offset of +1 gives 5 &gt;
        /// maximumIndex 4, so nothing happens.
        /// </summary>
        private void MoveCurrentRow(int offset)
        {
            if (partsDataGridView.CurrentRow == null || partsDataGridView.CurrentRow.IsNewRow) return;
            int sourceIndex = partsDataGridView.CurrentRow.Index;
            int destinationIndex = sourceIndex + offset;
            int maximumIndex = partsDataGridView.AllowUserToAddRows
                ? partsDataGridView.Rows.Count - 2
                : partsDataGridView.Rows.Count - 1;
            if (destinationIndex < 0 || destinationIndex > maximumIndex) return;
            PartsListRow row = ReadGridRow(partsDataGridView.Rows[sourceIndex]);
            partsDataGridView.Rows.RemoveAt(sourceIndex);
            partsDataGridView.Rows.Insert(destinationIndex, 1);
            WriteGridRow(partsDataGridView.Rows[destinationIndex], row);
            // Keeps the moved row current, so repeated clicks keep moving the same row.
            partsDataGridView.CurrentCell = partsDataGridView.Rows[destinationIndex].Cells[itemColumn.Index];
        }

        /// <summary>
        /// A missing or non-bool Tag reads as not manual. Every mapped column is read, hidden ones
        /// included, so values in inactive columns survive the round trip. A null cell becomes an
        /// empty string, and all values are trimmed.
        /// </summary>
        private PartsListRow ReadGridRow(DataGridViewRow row)
        {
            EnsureGridColumns();
            PartsListRow result = new PartsListRow
            {
                IsManual = row.Tag is bool && (bool)row.Tag
            };
            foreach (var pair in gridColumns)
            {
                string value = Convert.ToString(
                    row.Cells[pair.Value.Index].Value,
                    CultureInfo.CurrentCulture)?.Trim() ?? string.Empty;
                result.SetValue(pair.Key, value);
            }
            return result;
        }

        private void WriteGridRow(DataGridViewRow gridRow, PartsListRow row)
        {
            EnsureGridColumns();
            foreach (var pair in gridColumns)
            {
                gridRow.Cells[pair.Value.Index].Value = row.GetValue(pair.Key);
            }
            // The Tag is where ReadGridRow gets IsManual back.
            gridRow.Tag = row.IsManual;
        }

        private void okButton_Click(object sender, EventArgs e)
        {
            // Same commit and column-order sync as the export. Every control is then copied into
            // workingData before the dialog closes with OK, which ShowDialog checks.
            partsDataGridView.EndEdit();
            SaveGridColumnOrder();
            workingData.Title = titleTextBox.Text.Trim();
            workingData.SynchronizeWithCallouts = synchronizeCheckBox.Checked;
            workingData.ShowTitle = showTitleCheckBox.Checked;
            workingData.GrowthDirection = growthDirectionComboBox.SelectedIndex == 1
                ? PartsListGrowthDirection.StartingEnd
                : PartsListGrowthDirection.EndingStart;
            workingData.PaperTextHeight = Convert.ToDouble(textHeightNumericUpDown.Value, CultureInfo.InvariantCulture);
            workingData.PaperRowHeight = Convert.ToDouble(rowHeightNumericUpDown.Value, CultureInfo.InvariantCulture);
            workingData.Rows = ReadRows();
            DialogResult = DialogResult.OK;
            Close();
        }

        /// <summary>
        /// Hides every column, then shows the active ones in definition order. Each gets its
        /// display header and a fill weight taken from PaperWidth, never below 1 because FillWeight
        /// must be positive. Example: a width of 0.5 gives a weight of 1. Active variables with no
        /// grid column are skipped.
        /// </summary>
        private void ConfigureColumns()
        {
            EnsureGridColumns();
            foreach (DataGridViewColumn column in gridColumns.Values) column.Visible = false;
            int displayIndex = 0;
            foreach (PartsListColumnDefinition definition in PartsListVariables.ActiveColumns(workingData.Columns))
            {
                DataGridViewColumn column;
                if (!gridColumns.TryGetValue(definition.Variable, out column)) continue;
                column.HeaderText = DisplayHeader(definition);
                column.FillWeight = (float)Math.Max(1.0, definition.PaperWidth);
                column.Visible = true;
                // Mono's grid puts a column given an occupied display index after the occupant when the occupant
                // comes first in the collection, so the column takes its place in the collection too.
                partsDataGridView.Columns.Remove(column);
                partsDataGridView.Columns.Insert(displayIndex, column);
                column.DisplayIndex = displayIndex++;
            }
        }

        /// <summary>
        /// Maps the eight designer columns by variable name. Each further variable in the
        /// normalized definitions gets a hidden, unsortable text column. Later calls return at
        /// once.
        /// </summary>
        private void EnsureGridColumns()
        {
            if (gridColumns != null) return;
            gridColumns = new Dictionary<string, DataGridViewColumn>(StringComparer.OrdinalIgnoreCase)
            {
                { "Item", itemColumn }, { "PartNumber", partNumberColumn }, { "Description", descriptionColumn },
                { "Manufacturer", manufacturerColumn }, { "Supplier", supplierColumn }, { "Material", materialColumn },
                { "Remarks", remarksColumn }, { "Quantity", quantityColumn }
            };
            foreach (PartsListColumnDefinition definition in PartsListVariables.Normalize(workingData.Columns))
            {
                if (gridColumns.ContainsKey(definition.Variable)) continue;
                DataGridViewTextBoxColumn column = new DataGridViewTextBoxColumn();
                column.HeaderText = DisplayHeader(definition);
                column.Name = "partsList" + definition.Variable + "Column";
                column.SortMode = DataGridViewColumnSortMode.NotSortable;
                column.Visible = false;
                partsDataGridView.Columns.Add(column);
                gridColumns[definition.Variable] = column;
            }
        }

        /// <summary>
        /// Writes the grid's visible display order into the enabled slots of the normalized
        /// definitions and leaves disabled ones in place. Example: [A on, B off, C on] shown as C,
        /// A becomes [C, B, A]. With nothing visible, the columns are left unchanged.
        /// </summary>
        private void SaveGridColumnOrder()
        {
            EnsureGridColumns();
            List<string> visibleVariables = gridColumns
                .Where(entry => entry.Value.Visible)
                .OrderBy(entry => entry.Value.DisplayIndex)
                .Select(entry => entry.Key)
                .ToList();
            if (visibleVariables.Count == 0) return;
            List<PartsListColumnDefinition> columns = PartsListVariables.Normalize(workingData.Columns);
            Dictionary<string, PartsListColumnDefinition> byVariable = columns.ToDictionary(
                column => column.Variable,
                StringComparer.OrdinalIgnoreCase);
            // The loop stops as soon as either the definitions or the visible variables run out.
            for (int visibleIndex = 0, itemIndex = 0; itemIndex < columns.Count && visibleIndex < visibleVariables.Count; itemIndex++)
            {
                if (!columns[itemIndex].Enabled) continue;
                columns[itemIndex] = byVariable[visibleVariables[visibleIndex++]];
            }
            workingData.Columns = columns;
        }
    }
}
