/*
 * Shows combo box choices through DialogText.Get while the stored values stay the original
 * strings: a ComboBox translates each item in its Format event, and a grid cell is rebound to
 * pairs of original and translated text.
 */
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using RalveLin.UserInterface;

namespace RalveLin.Forms;

public static class DialogLocalization {
    public static void LocalizeChoices(ComboBox combo) {
        combo.FormattingEnabled = true;
        // Removing first keeps repeated calls from attaching the handler twice.
        combo.Format -= FormatChoice;
        combo.Format += FormatChoice;
    }

    private static void FormatChoice(object? sender, ListControlConvertEventArgs e) {
        if (e.Value is string text)
            e.Value = DialogText.Get(text);
    }

    public static void LocalizeChoices(DataGridViewComboBoxCell cell) {
        // Every existing item must be a string, or Cast throws.
        var items = cell.Items.Cast<string>()
            .Select(text => new KeyValuePair<string, string>(text, DialogText.Get(text)))
            .ToList();
        cell.DisplayMember = nameof(KeyValuePair<string, string>.Value);
        cell.ValueMember = nameof(KeyValuePair<string, string>.Key);
        // The cell shows each pair's translation but stores its original text.
        cell.DataSource = items;
    }
}
