namespace RalveLin.Forms;

partial class DynamicParameterForm
{
    private System.ComponentModel.IContainer components = null;
    private TableLayoutPanel fields; private FlowLayoutPanel buttons; private Button okButton, cancelButton;
    private CheckBox showCheck, gripCheck;
    private Label chainLabel; private ComboBox chainChoice; private Label primaryHeading; private Label secondaryHeading;
    private Label alignmentLabel; private ComboBox alignmentChoice;
    private Label nameLabel; private TextBox labelText, secondaryLabelText;
    private Label descriptionLabel; private TextBox descriptionText;
    private Label firstLabel; private TextBox firstXText, firstYText;
    private Label secondLabel; private TextBox secondXText, secondYText;
    private Label minimumLabel; private TextBox minText, secondaryMinText;
    private Label maximumLabel; private TextBox maxText, secondaryMaxText;
    private Label incrementLabel; private TextBox incrementText, secondaryIncrementText;
    private Label choicesLabel; private TextBox choicesText, secondaryChoicesText;
    private Label stateLabel; private TextBox baseStateText, flippedStateText;
    protected override void Dispose(bool disposing)
    {
        if (disposing) components?.Dispose();
        base.Dispose(disposing);
    }

    #region Windows Form Designer generated code

    /// <summary>
    ///  Required method for Designer support - do not modify
    ///  the contents of this method with the code editor.
    /// </summary>
    private void InitializeComponent()
    {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(DynamicParameterForm));
            fields = new TableLayoutPanel();
            primaryHeading = new Label();
            secondaryHeading = new Label();
            nameLabel = new Label();
            labelText = new TextBox();
            secondaryLabelText = new TextBox();
            descriptionLabel = new Label();
            descriptionText = new TextBox();
            firstLabel = new Label();
            firstXText = new TextBox();
            firstYText = new TextBox();
            secondLabel = new Label();
            secondXText = new TextBox();
            secondYText = new TextBox();
            minimumLabel = new Label();
            minText = new TextBox();
            secondaryMinText = new TextBox();
            maximumLabel = new Label();
            maxText = new TextBox();
            secondaryMaxText = new TextBox();
            incrementLabel = new Label();
            incrementText = new TextBox();
            secondaryIncrementText = new TextBox();
            choicesLabel = new Label();
            choicesText = new TextBox();
            secondaryChoicesText = new TextBox();
            stateLabel = new Label();
            baseStateText = new TextBox();
            flippedStateText = new TextBox();
            alignmentLabel = new Label();
            alignmentChoice = new ComboBox();
            chainLabel = new Label();
            chainChoice = new ComboBox();
            showCheck = new CheckBox();
            gripCheck = new CheckBox();
            buttons = new FlowLayoutPanel();
            cancelButton = new Button();
            okButton = new Button();
            fields.SuspendLayout();
            buttons.SuspendLayout();
            SuspendLayout();
            // 
            // fields
            // 
            fields.AutoScroll = true;
            fields.ColumnCount = 3;
            fields.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute, 160F));
            fields.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 50F));
            fields.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 50F));
            fields.Controls.Add(primaryHeading, 1, 0);
            fields.Controls.Add(secondaryHeading, 2, 0);
            fields.Controls.Add(nameLabel, 0, 1);
            fields.Controls.Add(labelText, 1, 1);
            fields.Controls.Add(secondaryLabelText, 2, 1);
            fields.Controls.Add(descriptionLabel, 0, 2);
            fields.Controls.Add(descriptionText, 1, 2);
            fields.Controls.Add(firstLabel, 0, 3);
            fields.Controls.Add(firstXText, 1, 3);
            fields.Controls.Add(firstYText, 2, 3);
            fields.Controls.Add(secondLabel, 0, 4);
            fields.Controls.Add(secondXText, 1, 4);
            fields.Controls.Add(secondYText, 2, 4);
            fields.Controls.Add(minimumLabel, 0, 5);
            fields.Controls.Add(minText, 1, 5);
            fields.Controls.Add(secondaryMinText, 2, 5);
            fields.Controls.Add(maximumLabel, 0, 6);
            fields.Controls.Add(maxText, 1, 6);
            fields.Controls.Add(secondaryMaxText, 2, 6);
            fields.Controls.Add(incrementLabel, 0, 7);
            fields.Controls.Add(incrementText, 1, 7);
            fields.Controls.Add(secondaryIncrementText, 2, 7);
            fields.Controls.Add(choicesLabel, 0, 8);
            fields.Controls.Add(choicesText, 1, 8);
            fields.Controls.Add(secondaryChoicesText, 2, 8);
            fields.Controls.Add(stateLabel, 0, 9);
            fields.Controls.Add(baseStateText, 1, 9);
            fields.Controls.Add(flippedStateText, 2, 9);
            fields.Controls.Add(alignmentLabel, 0, 10);
            fields.Controls.Add(alignmentChoice, 1, 10);
            fields.Controls.Add(chainLabel, 0, 11);
            fields.Controls.Add(chainChoice, 1, 11);
            fields.Controls.Add(showCheck, 1, 12);
            fields.Controls.Add(gripCheck, 2, 12);
            fields.Dock = DockStyle.Fill;
            fields.Location = new Point(0, 0);
            fields.Name = "fields";
            fields.Padding = new Padding(12);
            fields.RowCount = 13;
            fields.RowStyles.Add(new RowStyle(SizeType.Absolute, 32F));
            fields.RowStyles.Add(new RowStyle(SizeType.Absolute, 38F));
            fields.RowStyles.Add(new RowStyle(SizeType.Absolute, 38F));
            fields.RowStyles.Add(new RowStyle(SizeType.Absolute, 38F));
            fields.RowStyles.Add(new RowStyle(SizeType.Absolute, 38F));
            fields.RowStyles.Add(new RowStyle(SizeType.Absolute, 38F));
            fields.RowStyles.Add(new RowStyle(SizeType.Absolute, 38F));
            fields.RowStyles.Add(new RowStyle(SizeType.Absolute, 38F));
            fields.RowStyles.Add(new RowStyle(SizeType.Absolute, 38F));
            fields.RowStyles.Add(new RowStyle(SizeType.Absolute, 38F));
            fields.RowStyles.Add(new RowStyle(SizeType.Absolute, 38F));
            fields.RowStyles.Add(new RowStyle(SizeType.Absolute, 38F));
            fields.RowStyles.Add(new RowStyle(SizeType.Absolute, 20F));
            fields.Size = new Size(660, 498);
            fields.TabIndex = 0;
            // 
            // primaryHeading
            // 
            primaryHeading.AutoSize = true;
            primaryHeading.Location = new Point(175, 12);
            primaryHeading.Name = "primaryHeading";
            primaryHeading.Size = new Size(84, 15);
            primaryHeading.TabIndex = 0;
            primaryHeading.Text = resources.GetString("primaryHeading.Text");
            // 
            // secondaryHeading
            // 
            secondaryHeading.AutoSize = true;
            secondaryHeading.Location = new Point(413, 12);
            secondaryHeading.Name = "secondaryHeading";
            secondaryHeading.Size = new Size(49, 15);
            secondaryHeading.TabIndex = 1;
            secondaryHeading.Text = resources.GetString("secondaryHeading.Text");
            // 
            // nameLabel
            // 
            nameLabel.Dock = DockStyle.Fill;
            nameLabel.Location = new Point(15, 44);
            nameLabel.Name = "nameLabel";
            nameLabel.Size = new Size(154, 38);
            nameLabel.TabIndex = 2;
            nameLabel.Text = resources.GetString("nameLabel.Text");
            nameLabel.TextAlign = ContentAlignment.MiddleLeft;
            // 
            // labelText
            // 
            labelText.Dock = DockStyle.Fill;
            labelText.Location = new Point(175, 47);
            labelText.Name = "labelText";
            labelText.Size = new Size(232, 23);
            labelText.TabIndex = 3;
            // 
            // secondaryLabelText
            // 
            secondaryLabelText.Dock = DockStyle.Fill;
            secondaryLabelText.Location = new Point(413, 47);
            secondaryLabelText.Name = "secondaryLabelText";
            secondaryLabelText.Size = new Size(232, 23);
            secondaryLabelText.TabIndex = 4;
            // 
            // descriptionLabel
            // 
            descriptionLabel.Dock = DockStyle.Fill;
            descriptionLabel.Location = new Point(15, 82);
            descriptionLabel.Name = "descriptionLabel";
            descriptionLabel.Size = new Size(154, 38);
            descriptionLabel.TabIndex = 5;
            descriptionLabel.Text = resources.GetString("descriptionLabel.Text");
            descriptionLabel.TextAlign = ContentAlignment.MiddleLeft;
            // 
            // descriptionText
            // 
            fields.SetColumnSpan(descriptionText, 2);
            descriptionText.Dock = DockStyle.Fill;
            descriptionText.Location = new Point(175, 85);
            descriptionText.Name = "descriptionText";
            descriptionText.Size = new Size(470, 23);
            descriptionText.TabIndex = 6;
            // 
            // firstLabel
            // 
            firstLabel.Dock = DockStyle.Fill;
            firstLabel.Location = new Point(15, 120);
            firstLabel.Name = "firstLabel";
            firstLabel.Size = new Size(154, 38);
            firstLabel.TabIndex = 7;
            firstLabel.Text = resources.GetString("firstLabel.Text");
            firstLabel.TextAlign = ContentAlignment.MiddleLeft;
            // 
            // firstXText
            // 
            firstXText.Dock = DockStyle.Fill;
            firstXText.Location = new Point(175, 123);
            firstXText.Name = "firstXText";
            firstXText.Size = new Size(232, 23);
            firstXText.TabIndex = 8;
            // 
            // firstYText
            // 
            firstYText.Dock = DockStyle.Fill;
            firstYText.Location = new Point(413, 123);
            firstYText.Name = "firstYText";
            firstYText.Size = new Size(232, 23);
            firstYText.TabIndex = 9;
            // 
            // secondLabel
            // 
            secondLabel.Dock = DockStyle.Fill;
            secondLabel.Location = new Point(15, 158);
            secondLabel.Name = "secondLabel";
            secondLabel.Size = new Size(154, 38);
            secondLabel.TabIndex = 10;
            secondLabel.Text = resources.GetString("secondLabel.Text");
            secondLabel.TextAlign = ContentAlignment.MiddleLeft;
            // 
            // secondXText
            // 
            secondXText.Dock = DockStyle.Fill;
            secondXText.Location = new Point(175, 161);
            secondXText.Name = "secondXText";
            secondXText.Size = new Size(232, 23);
            secondXText.TabIndex = 11;
            // 
            // secondYText
            // 
            secondYText.Dock = DockStyle.Fill;
            secondYText.Location = new Point(413, 161);
            secondYText.Name = "secondYText";
            secondYText.Size = new Size(232, 23);
            secondYText.TabIndex = 12;
            // 
            // minimumLabel
            // 
            minimumLabel.Dock = DockStyle.Fill;
            minimumLabel.Location = new Point(15, 196);
            minimumLabel.Name = "minimumLabel";
            minimumLabel.Size = new Size(154, 38);
            minimumLabel.TabIndex = 13;
            minimumLabel.Text = resources.GetString("minimumLabel.Text");
            minimumLabel.TextAlign = ContentAlignment.MiddleLeft;
            // 
            // minText
            // 
            minText.Dock = DockStyle.Fill;
            minText.Location = new Point(175, 199);
            minText.Name = "minText";
            minText.Size = new Size(232, 23);
            minText.TabIndex = 14;
            // 
            // secondaryMinText
            // 
            secondaryMinText.Dock = DockStyle.Fill;
            secondaryMinText.Location = new Point(413, 199);
            secondaryMinText.Name = "secondaryMinText";
            secondaryMinText.Size = new Size(232, 23);
            secondaryMinText.TabIndex = 15;
            // 
            // maximumLabel
            // 
            maximumLabel.Dock = DockStyle.Fill;
            maximumLabel.Location = new Point(15, 234);
            maximumLabel.Name = "maximumLabel";
            maximumLabel.Size = new Size(154, 38);
            maximumLabel.TabIndex = 16;
            maximumLabel.Text = resources.GetString("maximumLabel.Text");
            maximumLabel.TextAlign = ContentAlignment.MiddleLeft;
            // 
            // maxText
            // 
            maxText.Dock = DockStyle.Fill;
            maxText.Location = new Point(175, 237);
            maxText.Name = "maxText";
            maxText.Size = new Size(232, 23);
            maxText.TabIndex = 17;
            // 
            // secondaryMaxText
            // 
            secondaryMaxText.Dock = DockStyle.Fill;
            secondaryMaxText.Location = new Point(413, 237);
            secondaryMaxText.Name = "secondaryMaxText";
            secondaryMaxText.Size = new Size(232, 23);
            secondaryMaxText.TabIndex = 18;
            // 
            // incrementLabel
            // 
            incrementLabel.Dock = DockStyle.Fill;
            incrementLabel.Location = new Point(15, 272);
            incrementLabel.Name = "incrementLabel";
            incrementLabel.Size = new Size(154, 38);
            incrementLabel.TabIndex = 19;
            incrementLabel.Text = resources.GetString("incrementLabel.Text");
            incrementLabel.TextAlign = ContentAlignment.MiddleLeft;
            // 
            // incrementText
            // 
            incrementText.Dock = DockStyle.Fill;
            incrementText.Location = new Point(175, 275);
            incrementText.Name = "incrementText";
            incrementText.Size = new Size(232, 23);
            incrementText.TabIndex = 20;
            // 
            // secondaryIncrementText
            // 
            secondaryIncrementText.Dock = DockStyle.Fill;
            secondaryIncrementText.Location = new Point(413, 275);
            secondaryIncrementText.Name = "secondaryIncrementText";
            secondaryIncrementText.Size = new Size(232, 23);
            secondaryIncrementText.TabIndex = 21;
            // 
            // choicesLabel
            // 
            choicesLabel.Dock = DockStyle.Fill;
            choicesLabel.Location = new Point(15, 310);
            choicesLabel.Name = "choicesLabel";
            choicesLabel.Size = new Size(154, 38);
            choicesLabel.TabIndex = 22;
            choicesLabel.Text = resources.GetString("choicesLabel.Text");
            choicesLabel.TextAlign = ContentAlignment.MiddleLeft;
            // 
            // choicesText
            // 
            choicesText.Dock = DockStyle.Fill;
            choicesText.Location = new Point(175, 313);
            choicesText.Name = "choicesText";
            choicesText.Size = new Size(232, 23);
            choicesText.TabIndex = 23;
            // 
            // secondaryChoicesText
            // 
            secondaryChoicesText.Dock = DockStyle.Fill;
            secondaryChoicesText.Location = new Point(413, 313);
            secondaryChoicesText.Name = "secondaryChoicesText";
            secondaryChoicesText.Size = new Size(232, 23);
            secondaryChoicesText.TabIndex = 24;
            // 
            // stateLabel
            // 
            stateLabel.Dock = DockStyle.Fill;
            stateLabel.Location = new Point(15, 348);
            stateLabel.Name = "stateLabel";
            stateLabel.Size = new Size(154, 38);
            stateLabel.TabIndex = 25;
            stateLabel.Text = resources.GetString("stateLabel.Text");
            stateLabel.TextAlign = ContentAlignment.MiddleLeft;
            // 
            // baseStateText
            // 
            baseStateText.Dock = DockStyle.Fill;
            baseStateText.Location = new Point(175, 351);
            baseStateText.Name = "baseStateText";
            baseStateText.Size = new Size(232, 23);
            baseStateText.TabIndex = 26;
            // 
            // flippedStateText
            // 
            flippedStateText.Dock = DockStyle.Fill;
            flippedStateText.Location = new Point(413, 351);
            flippedStateText.Name = "flippedStateText";
            flippedStateText.Size = new Size(232, 23);
            flippedStateText.TabIndex = 27;
            // 
            // alignmentLabel
            // 
            alignmentLabel.AutoSize = true;
            alignmentLabel.Location = new Point(15, 386);
            alignmentLabel.Name = "alignmentLabel";
            alignmentLabel.Size = new Size(97, 15);
            alignmentLabel.TabIndex = 28;
            alignmentLabel.Text = resources.GetString("alignmentLabel.Text");
            // 
            // alignmentChoice
            // 
            fields.SetColumnSpan(alignmentChoice, 2);
            alignmentChoice.Dock = DockStyle.Fill;
            alignmentChoice.DropDownStyle = ComboBoxStyle.DropDownList;
            alignmentChoice.Items.AddRange(new object[] { "直角", "接線方向（線分では平行）" });
            alignmentChoice.Location = new Point(175, 389);
            alignmentChoice.Name = "alignmentChoice";
            alignmentChoice.Size = new Size(470, 23);
            alignmentChoice.TabIndex = 29;
            // 
            // chainLabel
            // 
            chainLabel.AutoSize = true;
            chainLabel.Location = new Point(15, 424);
            chainLabel.Name = "chainLabel";
            chainLabel.Size = new Size(84, 15);
            chainLabel.TabIndex = 30;
            chainLabel.Text = resources.GetString("chainLabel.Text");
            // 
            // chainChoice
            // 
            fields.SetColumnSpan(chainChoice, 2);
            chainChoice.Dock = DockStyle.Fill;
            chainChoice.DropDownStyle = ComboBoxStyle.DropDownList;
            chainChoice.Items.AddRange(new object[] { "いいえ", "はい" });
            chainChoice.Location = new Point(175, 427);
            chainChoice.Name = "chainChoice";
            chainChoice.Size = new Size(470, 23);
            chainChoice.TabIndex = 31;
            // 
            // showCheck
            // 
            showCheck.AutoSize = true;
            showCheck.Location = new Point(175, 465);
            showCheck.Name = "showCheck";
            showCheck.Size = new Size(103, 18);
            showCheck.TabIndex = 32;
            showCheck.Text = resources.GetString("showCheck.Text");
            // 
            // gripCheck
            // 
            gripCheck.AutoSize = true;
            gripCheck.Location = new Point(413, 465);
            gripCheck.Name = "gripCheck";
            gripCheck.Size = new Size(93, 18);
            gripCheck.TabIndex = 33;
            gripCheck.Text = resources.GetString("gripCheck.Text");
            // 
            // buttons
            // 
            buttons.Controls.Add(cancelButton);
            buttons.Controls.Add(okButton);
            buttons.Dock = DockStyle.Bottom;
            buttons.FlowDirection = FlowDirection.RightToLeft;
            buttons.Location = new Point(0, 498);
            buttons.Name = "buttons";
            buttons.Size = new Size(660, 44);
            buttons.TabIndex = 1;
            // 
            // cancelButton
            // 
            cancelButton.AutoSize = true;
            cancelButton.DialogResult = DialogResult.Cancel;
            cancelButton.Location = new Point(582, 3);
            cancelButton.Name = "cancelButton";
            cancelButton.Size = new Size(75, 25);
            cancelButton.TabIndex = 0;
            cancelButton.Text = resources.GetString("cancelButton.Text");
            // 
            // okButton
            // 
            okButton.AutoSize = true;
            okButton.Location = new Point(501, 3);
            okButton.Name = "okButton";
            okButton.Size = new Size(75, 25);
            okButton.TabIndex = 1;
            okButton.Text = resources.GetString("okButton.Text");
            okButton.Click += OkButton_Click;
            // 
            // DynamicParameterForm
            // 
            AcceptButton = okButton;
            AutoScaleDimensions = new SizeF(96F, 96F);
            AutoScaleMode = AutoScaleMode.Dpi;
            CancelButton = cancelButton;
            ClientSize = new Size(660, 542);
            Controls.Add(fields);
            Controls.Add(buttons);
            FormBorderStyle = FormBorderStyle.FixedDialog;
            MaximizeBox = false;
            MinimizeBox = false;
            Name = "DynamicParameterForm";
            StartPosition = FormStartPosition.CenterParent;
            Text = resources.GetString("$this.Text");
            fields.ResumeLayout(false);
            fields.PerformLayout();
            buttons.ResumeLayout(false);
            buttons.PerformLayout();
            ResumeLayout(false);
        }
    #endregion
}
