/*
 * Packages a mod's content folder into a zip archive, keeps a copy in the created-mods folder,
 * then finds or creates a Steam Workshop item with that title and uploads the archive. CreateItem
 * is the entry point: it sets tempDirectory and saveToFile, which AttemptFindWorkshopItem checks
 * before attaching content, so the two must run in that order. Zip progress arrives through
 * AddProgress and SaveProgress. Steam upload progress flows through ProgressData into
 * ProgressMadeOnAsync. Both paths drive the same label and progress bar. After submitting, the
 * control shows the storage quota and returns to the editor through Form1.get.GoToModEditor.
 */
using Steamworks;
using Steamworks.Ugc;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Forms;
using Ionic.Zip;

namespace ModManager
{
    public partial class UploadingWindow : UserControl
    {
        /// <summary>
        /// Fetched once and shared by every instance; used to strip characters from the title so
        /// the title can serve as a file name.
        /// </summary>
        private static readonly char[] invalidFileNameChars = Path.GetInvalidFileNameChars();
        /// <summary>
        /// Right-aligned status entry, added to the strip just before the Steam query and removed
        /// after the submit finishes.
        /// </summary>
        private ToolStripLabel _ProgressLabel = new ToolStripLabel() { Alignment = ToolStripItemAlignment.Right };
        private ProgressData _ProgressData;
        /// <summary>
        /// Set only in CreateItem and read again in AttemptFindWorkshopItem, so both methods see
        /// the same archive location.
        /// </summary>
        private string tempDirectory ;
        private string saveToFile ;

        public UploadingWindow()
        {
            InitializeComponent();
        }

        private void UploadingWindow_Load(object sender, EventArgs e)
        {

        }

        public enum ModStatus
        {
            Private,
            FriendsOnly,
            Public
        }
        
        /// <summary>
        /// Nothing happens beyond the label message when Steam is not running. If the title or
        /// folder is missing, or the folder does not exist, the method returns without any
        /// feedback.
        /// </summary>
        public async void CreateItem(string title, string description, string imagepath, string contentFolder, string stags, ModStatus visibility = ModStatus.Private)
        {
            if (!Program.IsSteamRunning) label1.Text = "Steam is not running: the mod can't be uploaded.";
            if (Program.IsSteamRunning
            && !String.IsNullOrEmpty(title)
            && !String.IsNullOrEmpty(contentFolder)
            && Directory.Exists(contentFolder))
            {
                // The temp folder is wiped and recreated on every run, so the directory later
                // handed to Steam as content holds only this archive.
                tempDirectory = Path.GetTempPath() + "TempUploading\\" ;
                if (Directory.Exists(tempDirectory))
                {
                    Directory.Delete(tempDirectory, true);
                }
                if (!Directory.Exists(tempDirectory))
                {
                    
                    Directory.CreateDirectory(tempDirectory);
                }

                // Removes characters that are illegal in file names and then trims, e.g. a title
                // of "My: Mod?" becomes "My Mod" and the archive "My Mod.gpmod".
                string sanitisedFileName = new string(title.Where(ch => !invalidFileNameChars.Contains(ch)).ToArray()).Trim();
                saveToFile = tempDirectory + sanitisedFileName + ".gpmod";
                string copyFileToDefaultLocation = Program.myCreatedModsBaseFolder + "\\" + sanitisedFileName + ".gpmod";
                
                // create a zip file to upload via steam
                
                try
                {
                    
                    using (ZipFile zip = new ZipFile())
                    {
                        zip.AddProgress += new EventHandler<AddProgressEventArgs>(this.AddProgress); // used to display file progress
                        // Only the listed extensions are packed. The empty path puts them at the
                        // archive root, and the final true makes the selection recurse into
                        // subfolders.
                        zip.AddSelectedFiles("name = *.json OR name = *.lua OR name = *.jpg OR name = *.png OR name = *.fbx OR name = *.obj OR name = *.mtl OR name = *.txt OR name = *.blend", contentFolder, "", true);
                        zip.SaveProgress += new EventHandler<SaveProgressEventArgs>(this.SaveProgress); // used to display written progress
                        zip.Save(saveToFile);
                    }
                }
                catch (System.Exception ex1)
                {
                    // A zip failure is reported but not rethrown; the later File.Exists checks
                    // decide whether the copy and the upload still go ahead.
                    MessageBox.Show("Error adding file to archive.\n" + ex1.Message);
                }

                statusStrip1.Items.Add(_ProgressLabel);

                _ProgressData = new ProgressData();
                // Subscribed before submitting, so reports from SubmitAsync reach the UI through
                // ProgressMadeOnAsync.
                _ProgressData.Progress += ProgressMadeOnAsync;

                // Limits the search to items the current user published whose text matches the
                // title; the exact title match is checked afterwards.
                Query query = Query.All.WhereUserPublished(SteamClient.SteamId).WhereSearchText(title);

                if (File.Exists(saveToFile))
                {
                    // File.Copy without overwrite throws when the target exists, so any earlier
                    // copy is deleted first.
                    if (File.Exists(copyFileToDefaultLocation))
                    {
                        File.Delete(copyFileToDefaultLocation);
                    }
                    File.Copy(saveToFile, copyFileToDefaultLocation);
                }
                
                // Catches failures from the query or the submit, shows them, and sends the user
                // back to the editor.
                try
                {
                    await AttemptFindWorkshopItem(query, title, description, imagepath, contentFolder, stags, visibility);
                }
                catch (Exception ex)
                {
                    MessageBox.Show("Can't create workshop item!\n\n" + ex.Message, "Error!", MessageBoxButtons.OK, MessageBoxIcon.Error);
                    Form1.get.GoToModEditor();
                }
            }
        }

        /// <summary>
        /// Expects progress between 0 and 1, e.g. 0.427 shows "42.7 / 100" while the bar is floored
        /// to 42.
        /// </summary>
        public void ProgressMadeOnAsync(float progress)
        {
            label1.Text = "Uploading file to steam workshop "+(progress * 100f) +" / 100";
            progressBar1.Value = (int)Math.Floor((decimal)(progress * 100));
        }

        private async Task AttemptFindWorkshopItem(Query query, string title, string description, string imagepath, string contentFolder, string stags, ModStatus visibility = ModStatus.Private)
        {
            // Only the first result page is scanned, so an existing item is found only if it
            // appears there.
            var page = await query.GetPageAsync(1);

            bool found = false;

            var buildModItem = Editor.NewCommunityFile;

            // If several entries share the exact title, the last one on the page is the item that
            // gets updated.
            foreach (var item in page.Value.Entries)
            {
                if (item.Title == title)
                {

                    label1.Text = "Found existing mod " + item.Title;
                    found = true;
                    buildModItem = new Editor(item.Id);
                }
            }

            if (!found) { buildModItem = Editor.NewCommunityFile; }

            buildModItem.WithTitle(title);
            buildModItem.WithDescription(description);

            // The default branch covers values cast into ModStatus that match none of the named
            // members.
            switch (visibility)
            {
                case ModStatus.Private:
                    buildModItem.WithPrivateVisibility();
                    break;
                case ModStatus.FriendsOnly:
                    buildModItem.WithFriendsOnlyVisibility();
                    break;
                case ModStatus.Public:
                    buildModItem.WithPublicVisibility();
                    break;
                default:
                    buildModItem.WithPrivateVisibility();
                    break;
            }

            if (!String.IsNullOrEmpty(imagepath))
            {
                buildModItem.WithPreviewFile(imagepath);
            }

            // The content is the whole temp directory, which holds just the .gpmod archive.
            // Without it, the method shows a message and returns without submitting or leaving the
            // page.
            if (!String.IsNullOrEmpty(tempDirectory) && Directory.Exists(tempDirectory) && File.Exists(saveToFile))
            {
                buildModItem.WithContent(new DirectoryInfo(tempDirectory));
            }
            else
            {
                MessageBox.Show("Upload file not found " + saveToFile, "Error!");
                return;
            }

            // Tags are comma separated, with empty entries dropped and spaces trimmed, e.g. "maps,
            // lua,,tools" gives maps, lua and tools.
            foreach (var tag in stags.Split(new[] { ',' }, StringSplitOptions.RemoveEmptyEntries))
            {
                buildModItem.WithTag(tag.Trim());

            }
           

            await CreateWorkshopItem(buildModItem);
        }

        private async Task CreateWorkshopItem(Editor workshopItem)
        {
            // Progress reports from the submit go to _ProgressData, which forwards only increasing
            // values.
            var result = await workshopItem.SubmitAsync(_ProgressData);
            if (result.Success)
            {
                MessageBox.Show("This workshop item was successfully created!", "Workshop Item Created", MessageBoxButtons.OK, MessageBoxIcon.Information);

                RefreshStorageQuota();

                Form1.get.GoToModEditor();
            } else 
            {
                MessageBox.Show("Can't create workshop item!\n\nPlease try again later.", String.Format("Error: {0}", result.Result), MessageBoxButtons.OK, MessageBoxIcon.Error); 
                Form1.get.GoToModEditor();
            }

            // Runs after both outcomes. On success, RefreshStorageQuota has already cleared the
            // strip, so the label is no longer there.
            statusStrip1.Items.Remove(_ProgressLabel);
        }

        /// <summary>
        /// Clears the status strip on every save event. Both percentages use integer division, e.g.
        /// 512 of 2048 bytes gives 25, and 3 of 4 entries gives 75. When both blocks apply, the
        /// entry count sets the bar last. Application.DoEvents lets the form repaint while the
        /// synchronous Save runs.
        /// </summary>
        private void SaveProgress(Object sender, SaveProgressEventArgs e)
        {
            statusStrip1.Items.Clear();
            if (e.EventType == ZipProgressEventType.Saving_Started)
                label1.Text = "Proccess Started Successfully";

            if (e.EventType == ZipProgressEventType.Saving_AfterSaveTempArchive)
                label1.Text = "Proccess Completed Successfully";

            if (e.BytesTransferred > 0 & e.TotalBytesToTransfer > 0)
            {
                int percent = (int)Math.Floor(decimal.Parse((e.BytesTransferred * 100 / e.TotalBytesToTransfer).ToString()));
                progressBar1.Value = percent;
                label1.Text = System.Convert.ToString(percent) + "%";
                // Appends the current entry's uncompressed size after the "File Name:" text.
                label1.Text += " File Name: " + e.CurrentEntry.UncompressedSize;
                Application.DoEvents();
            }

            if (e.EntriesSaved > 0 && e.EntriesTotal > 0)
            {
                int percent = (int)Math.Floor(decimal.Parse((e.EntriesSaved * 100 / e.EntriesTotal).ToString()));
                progressBar1.Value = percent;
                Application.DoEvents();
                label1.Text = System.Convert.ToString(percent) + "%";
            }
        }

        /// <summary>
        /// All three event types produce the same text. The percentage divides by one percent of
        /// the total, e.g. 300 of 1200 bytes gives 25. A zero total yields infinity or NaN in the
        /// double division rather than an exception.
        /// </summary>
        private void AddProgress(object sender, AddProgressEventArgs e)
        {
            if (e.EventType == ZipProgressEventType.Adding_Started)
            {
                label1.Text = String.Format("   {0}/{1} ({2:N0}%)", e.BytesTransferred, e.TotalBytesToTransfer, e.BytesTransferred / (0.01 * e.TotalBytesToTransfer));
            }
            else if (e.EventType == ZipProgressEventType.Adding_AfterAddEntry)
            {
                label1.Text = String.Format("   {0}/{1} ({2:N0}%)", e.BytesTransferred, e.TotalBytesToTransfer, e.BytesTransferred / (0.01 * e.TotalBytesToTransfer));
            }
            else if (e.EventType == ZipProgressEventType.Adding_Completed)
            {
                label1.Text = String.Format("   {0}/{1} ({2:N0}%)", e.BytesTransferred, e.TotalBytesToTransfer, e.BytesTransferred / (0.01 * e.TotalBytesToTransfer));
            }
        }

        /// <summary>
        /// Percentages are rounded to whole numbers, with available taken as 100 minus used, e.g.
        /// 300 of 1000 bytes shows 30% used and 70% available.
        /// </summary>
        void RefreshStorageQuota()
        {
            if (Program.IsSteamRunning) // Refresh quota Percentage
            {
                statusStrip1.Items.Clear();

                float usedPercent = (float)Math.Round((float)SteamRemoteStorage.QuotaUsedBytes / SteamRemoteStorage.QuotaBytes * 100f, 0, MidpointRounding.AwayFromZero);
                float availablePercent = (float)Math.Round(100f - usedPercent, 0, MidpointRounding.AwayFromZero);
                statusStrip1.Items.Add(new ToolStripLabel(String.Format("Bytes: {0} | Used: {1} ({2}%) | Available: {3} ({4}%)", SteamRemoteStorage.QuotaBytes, SteamRemoteStorage.QuotaUsedBytes, usedPercent, SteamRemoteStorage.QuotaRemainingBytes, availablePercent)));
            }
        }
    }

    /// <summary>
    /// Drops any report not above the last value, e.g. 0.5 followed by 0.3 leaves the bar at 0.5.
    /// Reset sets the value back to 0 and raises the event, so later reports above 0 get through
    /// again.
    /// </summary>
    public class ProgressData : IProgress<float>
    {
        /// <summary>
        /// The empty default handler lets Progress be raised without a null check.
        /// </summary>
        public event Action<float> Progress = delegate { };
        private float _Value;

        public void Report(float value)
        {
            if (_Value >= value) { return; }

            _Value = value;
            Progress(_Value);
        }

        public void Reset()
        {
            _Value = 0;
            Progress(_Value);
        }
    }
}
