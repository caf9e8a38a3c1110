using ComponentFactory.Krypton.Toolkit;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.IO;
using System.Windows.Forms;
using System.Drawing;

namespace ModManager
{
    public class CreateOrEditNewMod : UserControl
    {
        public JSONObject fileJson;
        public string edittingPath;

        public string imagePath;

        /// <summary> 
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        private TextBox modNameTextBox;
        private Label label1;
        private Label label2;
        private TextBox modAuthorTextBox;
        private PictureBox ModPreviewImage;
        private KryptonButton SelectImage;
        private Label label3;
        private GroupBox modTagsGroupBox;
        private KryptonCheckBox brushesCB;
        private KryptonCheckBox furnitureCB;
        private KryptonCheckBox npcsCB;
        private KryptonCheckBox itemsCB;
        private KryptonCheckBox questsCB;
        private KryptonCheckBox upgradesCB;
        private KryptonCheckBox animalsCB;
        private KryptonCheckBox clothingCB;
        private KryptonCheckBox craftingCB;
        private KryptonCheckBox otherCB;
        private KryptonRichTextBox DescriptionTextBox;
        private Label label4;
        private TableLayoutPanel mainLayoutPanel;
        private TableLayoutPanel ImageTagsLayoutPanel;
        private TableLayoutPanel tableLayoutPanel5;
        private TableLayoutPanel ModAuthorLayoutPanel;
        private TableLayoutPanel ModNameLayout;
        private TableLayoutPanel DescriptionLayoutTab;
        private TableLayoutPanel ImageTableLayout;
        private TableLayoutPanel tableLayoutPanel1;
        private KryptonButton SaveButton;
        private KryptonButton kryptonButton2;
        private OpenFileDialog openFileDialog1;
        private TableLayoutPanel tableLayoutPanel2;
        private KryptonRadioButton PrivateRadioButton;
        private KryptonRadioButton PublicRadio;
        private KryptonRadioButton FriendsOnlyRadio;

        /// <summary> 
        /// Clean up any resources being used.
        /// </summary>
        /// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Loading and saving mod info

        public CreateOrEditNewMod()
        {
            InitializeComponent();
        }


        public bool LoadTextInto(string path)
        {
            edittingPath = path;

            if(File.Exists(edittingPath))
            {
                string input = File.ReadAllText(edittingPath);

                if(input.Contains(@"\\"))
                {
                    input = input.Replace(@"\\", @"\");
                }

                fileJson = JSONObject.Create(input);

                PopulateInfo();

                return true;
            }

            fileJson = JSONObject.Create();
            return false;
        }


        public void PopulateInfo()
        {
            modNameTextBox.Text = fileJson.GetString("name", String.Empty);
            modAuthorTextBox.Text = fileJson.GetString("author", String.Empty);
            DescriptionTextBox.Text = fileJson.GetString("description", String.Empty);

            string status = fileJson.GetString("state", String.Empty);

            switch(status)
            {
                case("private"):
                {
                    PrivateRadioButton.Checked = true;

                    break;
                }

                case("friends"):
                {
                    FriendsOnlyRadio.Checked = true;

                    break;
                }

                case("public"):
                {
                    PublicRadio.Checked = true;

                    break;
                }

                default:
                {
                    PrivateRadioButton.Checked = true;

                    break;
                }
            }

            string origtags = fileJson.GetString("tags", String.Empty);

            string[] baseTagNames = origtags.Split(',');

            HashSet<string> tags = new HashSet<string>(StringComparer.OrdinalIgnoreCase);

            for(int i = 0; i < baseTagNames.Length; i++)
            {
                if(baseTagNames[i] != null)
                {
                    tags.Add(baseTagNames[i]);
                }
            }

            clothingCB.Checked   = tags.Contains("clothing");
            animalsCB.Checked    = tags.Contains("animals");
            itemsCB.Checked      = tags.Contains("items");
            upgradesCB.Checked   = tags.Contains("upgrades");
            questsCB.Checked     = tags.Contains("quests");
            npcsCB.Checked       = tags.Contains("npcs");
            brushesCB.Checked    = tags.Contains("brushes");
            furnitureCB.Checked  = tags.Contains("furniture");
            craftingCB.Checked   = tags.Contains("crafting");
            otherCB.Checked      = tags.Contains("other");
            
            imagePath = fileJson.GetString("imagepath", String.Empty);

            if(File.Exists(imagePath))
            {
                this.ModPreviewImage.Image = Image.FromFile(imagePath);
            }

            else
            {
                this.ModPreviewImage.Image = null;
            }
        }


        public void SerializeInfo()
        {
            if(fileJson == null)
            {
                fileJson = JSONObject.Create();
            }

            fileJson.SetField("name",        modNameTextBox.Text);
            fileJson.SetField("author",      modAuthorTextBox.Text);
            fileJson.SetField("description", DescriptionTextBox.Text);


            bool privatestate = PrivateRadioButton.Checked;
            bool friendsstate = FriendsOnlyRadio.Checked;
            bool publicstate  = PublicRadio.Checked;

            if(friendsstate)
            {
                fileJson.SetField("state", "friends");
            }

            else if(publicstate)
            {
                fileJson.SetField("state", "public");
            }

            else if(privatestate)
            {
                fileJson.SetField("state", "private");
            }

            else
            {
                fileJson.SetField("state", "private");
            }


            List<string> tagsList = new List<string>();

            if(clothingCB.Checked) {
                tagsList.Add("clothing");
            }

            if(animalsCB.Checked) {
                tagsList.Add("animals");
            }

            if(itemsCB.Checked) {
                tagsList.Add("items");
            }

            if(upgradesCB.Checked) {
                tagsList.Add("upgrades");
            }

            if(questsCB.Checked) {
                tagsList.Add("quests");
            }

            if(npcsCB.Checked) {
                tagsList.Add("npcs");
            }

            if(brushesCB.Checked) {
                tagsList.Add("brushes");
            }

            if(furnitureCB.Checked) {
                tagsList.Add("furniture");
            }

            if(craftingCB.Checked) {
                tagsList.Add("crafting");
            }

            if(otherCB.Checked) {
                tagsList.Add("other");
            }

            string final = String.Empty;

            for(int i = 0; i < tagsList.Count; i++)
            {
                if(i != 0)
                {
                    final += ",";
                }
                
                final += (tagsList[i]);
            }

            fileJson.SetField("tags", final);
            fileJson.SetField("imagepath", this.imagePath);
        }


        public void SaveInfo()
        {
            if(File.Exists(edittingPath))
            {
                File.Delete(edittingPath);
            }

            if (!File.Exists(edittingPath)) 
            {
                // Create a file to write to.
                using (StreamWriter sw = File.CreateText(edittingPath))
                {
                    sw.Write(fileJson.Print(JSONObject.JSONPretty.NotPretty));
                }
            }

            WorkshopUploader.currentConfigFile = fileJson;
        }


        #endregion


        #region Preview image selection

        private void SelectImage_Click(object sender, EventArgs e)
        {
            string filePath = string.Empty;

            using(OpenFileDialog openFileDialog = new OpenFileDialog())
            {
                openFileDialog.InitialDirectory = WorkshopUploader.modManagerSavedInfo;
                openFileDialog.Filter           = "png files (*.png)|*.png|All files (*.*)|*.*";
                openFileDialog.FilterIndex      = 2;
                openFileDialog.RestoreDirectory = true;

                if(openFileDialog.ShowDialog() == DialogResult.OK)
                {
                    filePath                  = openFileDialog.FileName;

                    imagePath                 = filePath;

                    this.ModPreviewImage.Image = Image.FromFile(filePath);
                }
            }
        }

        #endregion

        private void craftingCB_CheckedChanged(object sender, EventArgs e)
        {

        }

        private void label3_Click(object sender, EventArgs e)
        {

        }

        private void mainLayoutPanel_Paint(object sender, PaintEventArgs e)
        {

        }

        private void kryptonButton2_Click(object sender, EventArgs e)
        {
            UploadingWindow.ModStatus status = UploadingWindow.ModStatus.Private;

            if(this.FriendsOnlyRadio.Checked)
            {
                status = UploadingWindow.ModStatus.FriendsOnly;
            }

            if(this.PublicRadio.Checked)
            {
                status = UploadingWindow.ModStatus.Public;
            }

            SerializeInfo();
            string tags = fileJson.GetString("tags", String.Empty);

            Form1.GoUploading(this.modNameTextBox.Text, this.DescriptionTextBox.Text, this.imagePath, WorkshopUploader.currentlyViewingMod, tags, status);
        }

        private void openFileDialog1_FileOk(object sender, System.ComponentModel.CancelEventArgs e)
        {

        }

        private void tableLayoutPanel2_Paint(object sender, PaintEventArgs e)
        {

        }

        private void SaveButton_Click(object sender, EventArgs e)
        {
            SerializeInfo();
            SaveInfo();
        }

        private void InitializeComponent()
        {
            modNameTextBox = new TextBox();
            label1 = new Label();
            label2 = new Label();
            modAuthorTextBox = new TextBox();
            ModPreviewImage = new PictureBox();
            SelectImage = new KryptonButton();
            label3 = new Label();
            modTagsGroupBox = new GroupBox();
            otherCB = new KryptonCheckBox();
            craftingCB = new KryptonCheckBox();
            brushesCB = new KryptonCheckBox();
            furnitureCB = new KryptonCheckBox();
            npcsCB = new KryptonCheckBox();
            itemsCB = new KryptonCheckBox();
            questsCB = new KryptonCheckBox();
            upgradesCB = new KryptonCheckBox();
            animalsCB = new KryptonCheckBox();
            clothingCB = new KryptonCheckBox();
            DescriptionTextBox = new KryptonRichTextBox();
            label4 = new Label();
            mainLayoutPanel = new TableLayoutPanel();
            DescriptionLayoutTab = new TableLayoutPanel();
            tableLayoutPanel1 = new TableLayoutPanel();
            SaveButton = new KryptonButton();
            kryptonButton2 = new KryptonButton();
            ImageTagsLayoutPanel = new TableLayoutPanel();
            ImageTableLayout = new TableLayoutPanel();
            tableLayoutPanel5 = new TableLayoutPanel();
            tableLayoutPanel2 = new TableLayoutPanel();
            PublicRadio = new KryptonRadioButton();
            FriendsOnlyRadio = new KryptonRadioButton();
            PrivateRadioButton = new KryptonRadioButton();
            ModAuthorLayoutPanel = new TableLayoutPanel();
            ModNameLayout = new TableLayoutPanel();
            openFileDialog1 = new OpenFileDialog();
            ((System.ComponentModel.ISupportInitialize)ModPreviewImage).BeginInit();
            modTagsGroupBox.SuspendLayout();
            mainLayoutPanel.SuspendLayout();
            DescriptionLayoutTab.SuspendLayout();
            tableLayoutPanel1.SuspendLayout();
            ImageTagsLayoutPanel.SuspendLayout();
            ImageTableLayout.SuspendLayout();
            tableLayoutPanel5.SuspendLayout();
            tableLayoutPanel2.SuspendLayout();
            ModAuthorLayoutPanel.SuspendLayout();
            ModNameLayout.SuspendLayout();
            this.SuspendLayout();
            // 
            // modNameTextBox
            // 
            modNameTextBox.Anchor = AnchorStyles.Left | AnchorStyles.Right;
            modNameTextBox.Location = new Point(230, 6);
            modNameTextBox.Margin = new Padding(4, 3, 4, 3);
            modNameTextBox.Name = "modNameTextBox";
            modNameTextBox.Size = new Size(748, 23);
            modNameTextBox.TabIndex = 1;
            // 
            // label1
            // 
            label1.Anchor = AnchorStyles.Left | AnchorStyles.Right;
            label1.AutoSize = true;
            label1.Location = new Point(4, 10);
            label1.Margin = new Padding(4, 0, 4, 0);
            label1.Name = "label1";
            label1.Size = new Size(218, 15);
            label1.TabIndex = 0;
            label1.Text = "Mod Name :";
            // 
            // label2
            // 
            label2.Anchor = AnchorStyles.Left | AnchorStyles.Right;
            label2.AutoSize = true;
            label2.Location = new Point(4, 10);
            label2.Margin = new Padding(4, 0, 4, 0);
            label2.Name = "label2";
            label2.Size = new Size(218, 15);
            label2.TabIndex = 0;
            label2.Text = "Mod Author :";
            // 
            // modAuthorTextBox
            // 
            modAuthorTextBox.Anchor = AnchorStyles.Left | AnchorStyles.Right;
            modAuthorTextBox.Location = new Point(230, 6);
            modAuthorTextBox.Margin = new Padding(4, 3, 4, 3);
            modAuthorTextBox.Name = "modAuthorTextBox";
            modAuthorTextBox.Size = new Size(748, 23);
            modAuthorTextBox.TabIndex = 1;
            // 
            // ModPreviewImage
            // 
            ModPreviewImage.BackColor = SystemColors.ControlDark;
            ModPreviewImage.Dock = DockStyle.Fill;
            ModPreviewImage.Location = new Point(4, 3);
            ModPreviewImage.Margin = new Padding(4, 3, 4, 3);
            ModPreviewImage.Name = "ModPreviewImage";
            ModPreviewImage.Size = new Size(327, 107);
            ModPreviewImage.SizeMode = PictureBoxSizeMode.Zoom;
            ModPreviewImage.TabIndex = 4;
            ModPreviewImage.TabStop = false;
            // 
            // SelectImage
            // 
            SelectImage.Dock = DockStyle.Fill;
            SelectImage.Location = new Point(4, 116);
            SelectImage.Margin = new Padding(4, 3, 4, 3);
            SelectImage.Name = "SelectImage";
            SelectImage.Size = new Size(327, 31);
            SelectImage.TabIndex = 0;
            SelectImage.Values.Text = "Select Preview Image";
            SelectImage.Click += new EventHandler(SelectImage_Click);
            // 
            // label3
            // 
            label3.Anchor = AnchorStyles.Left | AnchorStyles.Right;
            label3.AutoSize = true;
            label3.Location = new Point(4, 13);
            label3.Margin = new Padding(4, 0, 4, 0);
            label3.Name = "label3";
            label3.Size = new Size(218, 15);
            label3.TabIndex = 0;
            label3.Text = "Mod State :";
            label3.Click += new EventHandler(label3_Click);
            // 
            // modTagsGroupBox
            // 
            modTagsGroupBox.Anchor = AnchorStyles.Top | AnchorStyles.Bottom | AnchorStyles.Left | AnchorStyles.Right;
            modTagsGroupBox.Controls.Add(otherCB);
            modTagsGroupBox.Controls.Add(craftingCB);
            modTagsGroupBox.Controls.Add(brushesCB);
            modTagsGroupBox.Controls.Add(furnitureCB);
            modTagsGroupBox.Controls.Add(npcsCB);
            modTagsGroupBox.Controls.Add(itemsCB);
            modTagsGroupBox.Controls.Add(questsCB);
            modTagsGroupBox.Controls.Add(upgradesCB);
            modTagsGroupBox.Controls.Add(animalsCB);
            modTagsGroupBox.Controls.Add(clothingCB);
            modTagsGroupBox.Location = new Point(347, 3);
            modTagsGroupBox.Margin = new Padding(4, 3, 4, 3);
            modTagsGroupBox.Name = "modTagsGroupBox";
            modTagsGroupBox.Padding = new Padding(4, 3, 4, 3);
            modTagsGroupBox.Size = new Size(631, 150);
            modTagsGroupBox.TabIndex = 8;
            modTagsGroupBox.TabStop = false;
            modTagsGroupBox.Text = "Tags :";
            // 
            // otherCB
            // 
            otherCB.Location = new Point(14, 107);
            otherCB.Margin = new Padding(4, 3, 4, 3);
            otherCB.Name = "otherCB";
            otherCB.Size = new Size(55, 20);
            otherCB.TabIndex = 9;
            otherCB.Values.Text = "Other";
            // 
            // craftingCB
            // 
            craftingCB.Location = new Point(210, 81);
            craftingCB.Margin = new Padding(4, 3, 4, 3);
            craftingCB.Name = "craftingCB";
            craftingCB.Size = new Size(67, 20);
            craftingCB.TabIndex = 8;
            craftingCB.Values.Text = "Crafting";
            craftingCB.CheckedChanged += new EventHandler(craftingCB_CheckedChanged);
            // 
            // brushesCB
            // 
            brushesCB.Location = new Point(14, 80);
            brushesCB.Margin = new Padding(4, 3, 4, 3);
            brushesCB.Name = "brushesCB";
            brushesCB.Size = new Size(66, 20);
            brushesCB.TabIndex = 6;
            brushesCB.Values.Text = "Brushes";
            // 
            // furnitureCB
            // 
            furnitureCB.Location = new Point(118, 81);
            furnitureCB.Margin = new Padding(4, 3, 4, 3);
            furnitureCB.Name = "furnitureCB";
            furnitureCB.Size = new Size(73, 20);
            furnitureCB.TabIndex = 7;
            furnitureCB.Values.Text = "Furniture";
            // 
            // npcsCB
            // 
            npcsCB.Location = new Point(211, 51);
            npcsCB.Margin = new Padding(4, 3, 4, 3);
            npcsCB.Name = "npcsCB";
            npcsCB.Size = new Size(53, 20);
            npcsCB.TabIndex = 5;
            npcsCB.Values.Text = "NPCs";
            // 
            // itemsCB
            // 
            itemsCB.Location = new Point(211, 23);
            itemsCB.Margin = new Padding(4, 3, 4, 3);
            itemsCB.Name = "itemsCB";
            itemsCB.Size = new Size(53, 20);
            itemsCB.TabIndex = 2;
            itemsCB.Values.Text = "Items";
            // 
            // questsCB
            // 
            questsCB.Location = new Point(118, 51);
            questsCB.Margin = new Padding(4, 3, 4, 3);
            questsCB.Name = "questsCB";
            questsCB.Size = new Size(61, 20);
            questsCB.TabIndex = 4;
            questsCB.Values.Text = "Quests";
            // 
            // upgradesCB
            // 
            upgradesCB.Location = new Point(14, 51);
            upgradesCB.Margin = new Padding(4, 3, 4, 3);
            upgradesCB.Name = "upgradesCB";
            upgradesCB.Size = new Size(76, 20);
            upgradesCB.TabIndex = 3;
            upgradesCB.Values.Text = "Upgrades";
            // 
            // animalsCB
            // 
            animalsCB.Location = new Point(118, 23);
            animalsCB.Margin = new Padding(4, 3, 4, 3);
            animalsCB.Name = "animalsCB";
            animalsCB.Size = new Size(67, 20);
            animalsCB.TabIndex = 1;
            animalsCB.Values.Text = "Animals";
            // 
            // clothingCB
            // 
            clothingCB.Location = new Point(14, 23);
            clothingCB.Margin = new Padding(4, 3, 4, 3);
            clothingCB.Name = "clothingCB";
            clothingCB.Size = new Size(70, 20);
            clothingCB.TabIndex = 0;
            clothingCB.Values.Text = "Clothing";
            // 
            // DescriptionTextBox
            // 
            DescriptionTextBox.Dock = DockStyle.Fill;
            DescriptionTextBox.Location = new Point(4, 33);
            DescriptionTextBox.Margin = new Padding(4, 3, 4, 3);
            DescriptionTextBox.Name = "DescriptionTextBox";
            DescriptionTextBox.Size = new Size(974, 121);
            DescriptionTextBox.TabIndex = 0;
            DescriptionTextBox.Text = "";
            // 
            // label4
            // 
            label4.Anchor = AnchorStyles.Left | AnchorStyles.Right;
            label4.AutoSize = true;
            label4.Location = new Point(4, 7);
            label4.Margin = new Padding(4, 0, 4, 0);
            label4.Name = "label4";
            label4.Size = new Size(974, 15);
            label4.TabIndex = 10;
            label4.Text = "Description";
            // 
            // mainLayoutPanel
            // 
            mainLayoutPanel.ColumnCount = 1;
            mainLayoutPanel.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 100F));
            mainLayoutPanel.Controls.Add(DescriptionLayoutTab, 0, 4);
            mainLayoutPanel.Controls.Add(ImageTagsLayoutPanel, 0, 3);
            mainLayoutPanel.Controls.Add(tableLayoutPanel5, 0, 2);
            mainLayoutPanel.Controls.Add(ModAuthorLayoutPanel, 0, 1);
            mainLayoutPanel.Controls.Add(ModNameLayout, 0, 0);
            mainLayoutPanel.Dock = DockStyle.Fill;
            mainLayoutPanel.Location = new Point(0, 0);
            mainLayoutPanel.Margin = new Padding(4, 3, 4, 3);
            mainLayoutPanel.Name = "mainLayoutPanel";
            mainLayoutPanel.RowCount = 5;
            mainLayoutPanel.RowStyles.Add(new RowStyle(SizeType.Absolute, 42F));
            mainLayoutPanel.RowStyles.Add(new RowStyle(SizeType.Absolute, 42F));
            mainLayoutPanel.RowStyles.Add(new RowStyle(SizeType.Absolute, 48F));
            mainLayoutPanel.RowStyles.Add(new RowStyle(SizeType.Absolute, 162F));
            mainLayoutPanel.RowStyles.Add(new RowStyle(SizeType.Percent, 100F));
            mainLayoutPanel.Size = new Size(990, 501);
            mainLayoutPanel.TabIndex = 0;
            mainLayoutPanel.Paint += new PaintEventHandler(mainLayoutPanel_Paint);
            // 
            // DescriptionLayoutTab
            // 
            DescriptionLayoutTab.BackColor = SystemColors.ControlLight;
            DescriptionLayoutTab.ColumnCount = 1;
            DescriptionLayoutTab.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 100F));
            DescriptionLayoutTab.Controls.Add(label4, 0, 0);
            DescriptionLayoutTab.Controls.Add(DescriptionTextBox, 0, 1);
            DescriptionLayoutTab.Controls.Add(tableLayoutPanel1, 0, 2);
            DescriptionLayoutTab.Dock = DockStyle.Fill;
            DescriptionLayoutTab.Location = new Point(4, 297);
            DescriptionLayoutTab.Margin = new Padding(4, 3, 4, 3);
            DescriptionLayoutTab.Name = "DescriptionLayoutTab";
            DescriptionLayoutTab.RowCount = 3;
            DescriptionLayoutTab.RowStyles.Add(new RowStyle(SizeType.Absolute, 30F));
            DescriptionLayoutTab.RowStyles.Add(new RowStyle(SizeType.Percent, 100F));
            DescriptionLayoutTab.RowStyles.Add(new RowStyle(SizeType.Absolute, 44F));
            DescriptionLayoutTab.Size = new Size(982, 201);
            DescriptionLayoutTab.TabIndex = 12;
            // 
            // tableLayoutPanel1
            // 
            tableLayoutPanel1.ColumnCount = 2;
            tableLayoutPanel1.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 50F));
            tableLayoutPanel1.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 50F));
            tableLayoutPanel1.Controls.Add(SaveButton, 0, 0);
            tableLayoutPanel1.Controls.Add(kryptonButton2, 1, 0);
            tableLayoutPanel1.Dock = DockStyle.Fill;
            tableLayoutPanel1.Location = new Point(4, 160);
            tableLayoutPanel1.Margin = new Padding(4, 3, 4, 3);
            tableLayoutPanel1.Name = "tableLayoutPanel1";
            tableLayoutPanel1.RowCount = 1;
            tableLayoutPanel1.RowStyles.Add(new RowStyle(SizeType.Percent, 50F));
            tableLayoutPanel1.RowStyles.Add(new RowStyle(SizeType.Percent, 50F));
            tableLayoutPanel1.Size = new Size(974, 38);
            tableLayoutPanel1.TabIndex = 11;
            // 
            // SaveButton
            // 
            SaveButton.Dock = DockStyle.Fill;
            SaveButton.Location = new Point(4, 3);
            SaveButton.Margin = new Padding(4, 3, 4, 3);
            SaveButton.Name = "SaveButton";
            SaveButton.Size = new Size(479, 32);
            SaveButton.TabIndex = 0;
            SaveButton.Values.Text = "Save";
            SaveButton.Click += new EventHandler(SaveButton_Click);
            // 
            // kryptonButton2
            // 
            kryptonButton2.Dock = DockStyle.Fill;
            kryptonButton2.Location = new Point(491, 3);
            kryptonButton2.Margin = new Padding(4, 3, 4, 3);
            kryptonButton2.Name = "kryptonButton2";
            kryptonButton2.Size = new Size(479, 32);
            kryptonButton2.TabIndex = 1;
            kryptonButton2.Values.Text = "Upload";
            kryptonButton2.Click += new EventHandler(kryptonButton2_Click);
            // 
            // ImageTagsLayoutPanel
            // 
            ImageTagsLayoutPanel.BackColor = SystemColors.ButtonFace;
            ImageTagsLayoutPanel.ColumnCount = 2;
            ImageTagsLayoutPanel.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 35F));
            ImageTagsLayoutPanel.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 65F));
            ImageTagsLayoutPanel.Controls.Add(ImageTableLayout, 0, 0);
            ImageTagsLayoutPanel.Controls.Add(modTagsGroupBox, 1, 0);
            ImageTagsLayoutPanel.Dock = DockStyle.Fill;
            ImageTagsLayoutPanel.Location = new Point(4, 135);
            ImageTagsLayoutPanel.Margin = new Padding(4, 3, 4, 3);
            ImageTagsLayoutPanel.Name = "ImageTagsLayoutPanel";
            ImageTagsLayoutPanel.RowCount = 1;
            ImageTagsLayoutPanel.RowStyles.Add(new RowStyle(SizeType.Percent, 100F));
            ImageTagsLayoutPanel.Size = new Size(982, 156);
            ImageTagsLayoutPanel.TabIndex = 4;
            // 
            // ImageTableLayout
            // 
            ImageTableLayout.ColumnCount = 1;
            ImageTableLayout.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 100F));
            ImageTableLayout.Controls.Add(ModPreviewImage, 0, 0);
            ImageTableLayout.Controls.Add(SelectImage, 0, 1);
            ImageTableLayout.Dock = DockStyle.Fill;
            ImageTableLayout.Location = new Point(4, 3);
            ImageTableLayout.Margin = new Padding(4, 3, 4, 3);
            ImageTableLayout.Name = "ImageTableLayout";
            ImageTableLayout.RowCount = 2;
            ImageTableLayout.RowStyles.Add(new RowStyle(SizeType.Percent, 100F));
            ImageTableLayout.RowStyles.Add(new RowStyle(SizeType.Absolute, 37F));
            ImageTableLayout.Size = new Size(335, 150);
            ImageTableLayout.TabIndex = 0;
            // 
            // tableLayoutPanel5
            // 
            tableLayoutPanel5.ColumnCount = 2;
            tableLayoutPanel5.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 23.03207F));
            tableLayoutPanel5.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 76.96793F));
            tableLayoutPanel5.Controls.Add(label3, 0, 0);
            tableLayoutPanel5.Controls.Add(tableLayoutPanel2, 1, 0);
            tableLayoutPanel5.Dock = DockStyle.Fill;
            tableLayoutPanel5.Location = new Point(4, 87);
            tableLayoutPanel5.Margin = new Padding(4, 3, 4, 3);
            tableLayoutPanel5.Name = "tableLayoutPanel5";
            tableLayoutPanel5.RowCount = 1;
            tableLayoutPanel5.RowStyles.Add(new RowStyle(SizeType.Percent, 50F));
            tableLayoutPanel5.RowStyles.Add(new RowStyle(SizeType.Absolute, 42F));
            tableLayoutPanel5.Size = new Size(982, 42);
            tableLayoutPanel5.TabIndex = 3;
            // 
            // tableLayoutPanel2
            // 
            tableLayoutPanel2.ColumnCount = 3;
            tableLayoutPanel2.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 33.33333F));
            tableLayoutPanel2.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 33.33333F));
            tableLayoutPanel2.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 33.33333F));
            tableLayoutPanel2.Controls.Add(PublicRadio, 2, 0);
            tableLayoutPanel2.Controls.Add(FriendsOnlyRadio, 1, 0);
            tableLayoutPanel2.Controls.Add(PrivateRadioButton, 0, 0);
            tableLayoutPanel2.Dock = DockStyle.Fill;
            tableLayoutPanel2.Location = new Point(230, 3);
            tableLayoutPanel2.Margin = new Padding(4, 3, 4, 3);
            tableLayoutPanel2.Name = "tableLayoutPanel2";
            tableLayoutPanel2.RowCount = 1;
            tableLayoutPanel2.RowStyles.Add(new RowStyle(SizeType.Percent, 100F));
            tableLayoutPanel2.Size = new Size(748, 36);
            tableLayoutPanel2.TabIndex = 1;
            tableLayoutPanel2.Paint += new PaintEventHandler(tableLayoutPanel2_Paint);
            // 
            // PublicRadio
            // 
            PublicRadio.Anchor = AnchorStyles.Right;
            PublicRadio.Location = new Point(689, 8);
            PublicRadio.Margin = new Padding(4, 3, 4, 3);
            PublicRadio.Name = "PublicRadio";
            PublicRadio.Size = new Size(55, 20);
            PublicRadio.TabIndex = 2;
            PublicRadio.Values.Text = "Public";
            // 
            // FriendsOnlyRadio
            // 
            FriendsOnlyRadio.Anchor = AnchorStyles.Left | AnchorStyles.Right;
            FriendsOnlyRadio.Location = new Point(253, 8);
            FriendsOnlyRadio.Margin = new Padding(4, 3, 4, 3);
            FriendsOnlyRadio.Name = "FriendsOnlyRadio";
            FriendsOnlyRadio.Size = new Size(241, 20);
            FriendsOnlyRadio.TabIndex = 1;
            FriendsOnlyRadio.Values.Text = "Friends Only";
            // 
            // PrivateRadioButton
            // 
            PrivateRadioButton.Anchor = AnchorStyles.Left | AnchorStyles.Right;
            PrivateRadioButton.Location = new Point(4, 8);
            PrivateRadioButton.Margin = new Padding(4, 3, 4, 3);
            PrivateRadioButton.Name = "PrivateRadioButton";
            PrivateRadioButton.Size = new Size(241, 20);
            PrivateRadioButton.TabIndex = 0;
            PrivateRadioButton.Values.Text = "Private";
            // 
            // ModAuthorLayoutPanel
            // 
            ModAuthorLayoutPanel.ColumnCount = 2;
            ModAuthorLayoutPanel.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 23.03207F));
            ModAuthorLayoutPanel.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 76.96793F));
            ModAuthorLayoutPanel.Controls.Add(label2, 0, 0);
            ModAuthorLayoutPanel.Controls.Add(modAuthorTextBox, 1, 0);
            ModAuthorLayoutPanel.Dock = DockStyle.Fill;
            ModAuthorLayoutPanel.Location = new Point(4, 45);
            ModAuthorLayoutPanel.Margin = new Padding(4, 3, 4, 3);
            ModAuthorLayoutPanel.Name = "ModAuthorLayoutPanel";
            ModAuthorLayoutPanel.RowCount = 1;
            ModAuthorLayoutPanel.RowStyles.Add(new RowStyle(SizeType.Percent, 50F));
            ModAuthorLayoutPanel.Size = new Size(982, 36);
            ModAuthorLayoutPanel.TabIndex = 2;
            // 
            // ModNameLayout
            // 
            ModNameLayout.ColumnCount = 2;
            ModNameLayout.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 23.03207F));
            ModNameLayout.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 76.96793F));
            ModNameLayout.Controls.Add(modNameTextBox, 1, 0);
            ModNameLayout.Controls.Add(label1, 0, 0);
            ModNameLayout.Dock = DockStyle.Fill;
            ModNameLayout.Location = new Point(4, 3);
            ModNameLayout.Margin = new Padding(4, 3, 4, 3);
            ModNameLayout.Name = "ModNameLayout";
            ModNameLayout.RowCount = 1;
            ModNameLayout.RowStyles.Add(new RowStyle(SizeType.Percent, 50F));
            ModNameLayout.Size = new Size(982, 36);
            ModNameLayout.TabIndex = 1;
            // 
            // openFileDialog1
            // 
            openFileDialog1.FileName = "openFileDialog1";
            openFileDialog1.FileOk += new System.ComponentModel.CancelEventHandler(openFileDialog1_FileOk);
            // 
            // CreateOrEditNewMod
            // 
            this.AutoScaleDimensions = new SizeF(7F, 15F);
            this.AutoScaleMode = AutoScaleMode.Font;
            this.BackColor = SystemColors.ControlLight;
            this.Controls.Add(mainLayoutPanel);
            this.Margin = new Padding(4, 3, 4, 3);
            this.Name = "CreateOrEditNewMod";
            this.Size = new Size(990, 501);
            ((System.ComponentModel.ISupportInitialize)ModPreviewImage).EndInit();
            modTagsGroupBox.ResumeLayout(false);
            modTagsGroupBox.PerformLayout();
            mainLayoutPanel.ResumeLayout(false);
            DescriptionLayoutTab.ResumeLayout(false);
            DescriptionLayoutTab.PerformLayout();
            tableLayoutPanel1.ResumeLayout(false);
            ImageTagsLayoutPanel.ResumeLayout(false);
            ImageTableLayout.ResumeLayout(false);
            tableLayoutPanel5.ResumeLayout(false);
            tableLayoutPanel5.PerformLayout();
            tableLayoutPanel2.ResumeLayout(false);
            tableLayoutPanel2.PerformLayout();
            ModAuthorLayoutPanel.ResumeLayout(false);
            ModAuthorLayoutPanel.PerformLayout();
            ModNameLayout.ResumeLayout(false);
            ModNameLayout.PerformLayout();
            this.ResumeLayout(false);
        }
    }
}
