/*
 * Lets the user choose the sound played on alarm and the sound played on trouble. Each choice is
 * made in a combo box that holds a Browse entry, five system sounds and any wave files picked so
 * far. Both boxes draw their entries from one shared dictionary, which maps the sound string the
 * player understands to its display text, and a box is rebuilt from it when opened or after a file
 * is browsed. The selected key of each box decides whether its play button is enabled, and it is
 * written back to the settings when the control loses focus or Back is clicked.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;

namespace FacpListening
{
    /// <summary>
    /// A user control that allows the user to change program settings and preferences.
    /// </summary>
    public partial class Options : UserControl
    {
        public Options()
        {
            settings = Properties.Settings.Default;

            InitializeComponent();

            // The text is set before the list is filled so that FillSystemSounds finds it and adds
            // a saved file path to the dictionary. Setting it also raises cbo_TextChanged, which
            // updates the play button.
            cboAlarmSound.Text = settings.AlarmSound;

            btnPlayAlarmSound.BackgroundImageLayout = ImageLayout.Zoom;
            btnPlayAlarmSound.BackgroundImage = MelbeLia.IconResources.button_play_green;
            btnPlayAlarmSound.Text = "";
            FillSystemSounds(cboAlarmSound, settings.AlarmSound);
            UpdatePlayButton(cboAlarmSound);

            cboTroubleSound.Text = settings.TroubleSound;
            btnPlayTroubleSound.BackgroundImageLayout = ImageLayout.Zoom;
            btnPlayTroubleSound.BackgroundImage = MelbeLia.IconResources.button_play_green;
            btnPlayTroubleSound.Text = "";
            FillSystemSounds(cboTroubleSound, settings.TroubleSound);
            UpdatePlayButton(cboTroubleSound);
        }

        #region Active sound settings

        /// <summary>
        /// Rebuilds cbo from the shared dictionary, with Browse first and then every pair, and
        /// selects the pair whose key equals selectKey; a null or empty key leaves nothing
        /// selected. Files named by the current text of either box are added to the dictionary
        /// first, so a path saved in the settings appears as an entry showing only its file name.
        /// </summary>
        private void FillSystemSounds(ComboBox cbo, string selectKey)
        {
            if (_sounds == null)
            {
                _sounds = new Dictionary<string, string>();
                _sounds.Add("SystemSounds.Asterisk", "System Asterisk");
                _sounds.Add("SystemSounds.Beep", "System Beep");
                _sounds.Add("SystemSounds.Exclamation", "System Exclamation");
                _sounds.Add("SystemSounds.Hand", "System Hand");
                _sounds.Add("SystemSounds.Question", "System Question");
            }

            cbo.Items.Clear();

            // Set before the items are added, or Mono shows the raw pairs.
            cbo.DisplayMember = "Value";
            cbo.ValueMember = "Key";

            cbo.Items.Add(BROWSE);

            // Make sure the selected item is in the list, even if it is a file.
            string sound;
            foreach (ComboBox c in new ComboBox[] { cboAlarmSound, cboTroubleSound })
            {
                sound = c.Text;
                if (System.IO.File.Exists(sound))
                {
                    System.IO.FileInfo fi = new System.IO.FileInfo(sound);
                    if (!_sounds.ContainsKey(sound))
                        _sounds.Add(sound, fi.Name);
                }
            }

            int itemIndex;
            foreach (KeyValuePair<string, string> s in _sounds)
            {
                itemIndex = cbo.Items.Add(s);

                if (!string.IsNullOrEmpty(selectKey))
                {
                    if (s.Key == selectKey)
                        cbo.SelectedIndex = itemIndex;
                }
            }
        }

        /// <summary>
        /// Reopening the list rebuilds it with the current key still selected, which also brings in
        /// files browsed in the other box.
        /// </summary>
        private void cbo_DropDown(object sender, EventArgs e)
        {
            ComboBox cbo = sender as ComboBox;
            if (cbo == null) return;

            FillSystemSounds(cbo, cbo_GetSelectedKey(cbo));
        }

        private void btnPlayAlarmSound_Click(object sender, EventArgs e)
        {
            cbo_PlaySound(cboAlarmSound);
        }

        private void btnPlayTroubleSound_Click(object sender, EventArgs e)
        {
            cbo_PlaySound(cboTroubleSound);
        }

        /// <summary>
        /// The Browse entry is a plain string, so the cast to a pair fails and the empty catch
        /// swallows that error, as it does any playback error.
        /// </summary>
        private void cbo_PlaySound(ComboBox cbo)
        {
            try
            {
                if (cbo.SelectedItem == null)
                    return;

                string key = ((KeyValuePair<string, string>)cbo.SelectedItem).Key;

                Gui.SoundPlayer.Play(key);
            }
            catch { }
        }

        /// <summary>
        /// Choosing Browse opens a wave file dialog. An accepted file is added to the shared
        /// dictionary under its full path, and the list is rebuilt with that file selected. If the
        /// dialog is cancelled, Browse stays selected and the play button is disabled.
        /// </summary>
        private void cbo_SelectionChangeCommitted(object sender, EventArgs e)
        {
            ComboBox cbo = sender as ComboBox;
            if (cbo == null) return;

            if (cbo.SelectedItem is string && (string)cbo.SelectedItem == BROWSE)
            {
                OpenFileDialog ofd = new OpenFileDialog();
                ofd.Filter = "*.wav Files|*.wav";
                DialogResult result = ofd.ShowDialog();
                if (result == DialogResult.OK)
                {
                    System.IO.FileInfo fi = new System.IO.FileInfo(ofd.FileName);
                    if (!_sounds.ContainsKey(ofd.FileName))
                        _sounds.Add(ofd.FileName, fi.Name);

                    cbo.Text = ofd.FileName;

                    FillSystemSounds(cbo, ofd.FileName);
                }
            }

            UpdatePlayButton(cbo);
        }

        /// <summary>
        /// The button is picked by whether the box's name contains Alarm or Trouble.
        /// </summary>
        private void UpdatePlayButton(ComboBox cbo)
        {
            string key = cbo_GetSelectedKey(cbo);
            Button btn = null;

            if (cbo.Name.Contains("Alarm"))
                btn = btnPlayAlarmSound;
            else if (cbo.Name.Contains("Trouble"))
                btn = btnPlayTroubleSound;

            btn.Enabled = FacpListening.Gui.SoundPlayer.IsPlayable(key);
        }

        /// <summary>
        /// Returns the typed text when nothing is selected, null when Browse is selected, and
        /// otherwise the pair's key; for example, choosing System Beep returns SystemSounds.Beep.
        /// </summary>
        private string cbo_GetSelectedKey(ComboBox cbo)
        {
            string selection = "";
            if (cbo.SelectedItem == null)
                selection = cbo.Text;
            else if (cbo.SelectedItem.ToString() == BROWSE)
                selection = null;
            else
                selection = ((KeyValuePair<string, string>)cbo.SelectedItem).Key;

            return selection;
        }

        #endregion


        private void btnClose_Click(object sender, EventArgs e)
        {
            Options_Leave(sender, e);
            this.Visible = false;
        }

        /// <summary>
        /// Both boxes are saved together, so a Browse selection writes null for that sound.
        /// </summary>
        private void Options_Leave(object sender, EventArgs e)
        {
            settings.AlarmSound = cbo_GetSelectedKey(cboAlarmSound);
            settings.TroubleSound = cbo_GetSelectedKey(cboTroubleSound);

            FacpListener.Program.TrySaveSettings(settings);
        }

        private void cbo_TextChanged(object sender, EventArgs e)
        {
            ComboBox cbo = (ComboBox)sender;
            UpdatePlayButton(cbo);
        }

        private const string BROWSE = "Browse...";

        /// <summary>
        /// Only grows while the control lives, because file entries are added and never removed.
        /// </summary>
        private IDictionary<string, string> _sounds;
        private Properties.Settings settings;
    }
}
