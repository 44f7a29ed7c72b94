/*
 * Volume and mute live only in fields. Power is read afresh on each get from the type, online and
 * capacity files of the supply folders, and Load logs both values once. Simulated keys go to the
 * focused control of the open forms through its protected key handlers. When no handler takes the
 * key, a text box gets the edit applied here.
 */
using System;
using System.IO;
using System.Reflection;
using System.Windows.Forms;

namespace Norlanor
{
    /// <summary>
    /// The device's audio, power, taskbar and keyboard. This machine has no taskbar, volume
    /// control or power notifications: those calls keep their values in memory. Power is read
    /// from /sys/class/power_supply (no battery: on mains, 100 %). Keys go to the focused control.
    /// </summary>
    public class DeviceManager : IDisposable
    {
        private const string LOGGER_NAME = "Norlanor.DeviceManager";
        private const string POWER_SUPPLY = "/sys/class/power_supply";

        private int _volumePct = 100;
        private bool _mute;

        public event EventHandler PowerResumed;

        internal DeviceManager()
        {
        }

        public void Configure()
        {
        }

        public void Load()
        {
            LogManager.LogFormat(LogLevel.INFO, LOGGER_NAME, "Power: on mains {0}, battery {1} %", POWER_OnACPower, POWER_BatteryPct);
        }

        public void Dispose()
        {
            PowerResumed = null;
        }

        /// <summary>
        /// There is no taskbar here to hide.
        /// </summary>
        public void TASKBAR_Hide()
        {
        }

        public void TASKBAR_Show()
        {
        }

        public int AUDIO_VolumePct
        {
            get { return _volumePct; }
            // Clamped to 0–100: setting 150 stores 100, and setting -5 stores 0.
            set { _volumePct = Math.Max(0, Math.Min(100, value)); }
        }

        public bool AUDIO_Mute
        {
            get { return _mute; }
            set { _mute = value; }
        }

        /// <summary>
        /// Plays a WAV file unless muted. A bare name is looked for in AppPath\sounds.
        /// </summary>
        public void AUDIO_PlayWav(string file)
        {
            if (_mute || string.IsNullOrEmpty(file))
                return;
            // A path that does not exist is cut to its file name and looked for in the sounds
            // folder, so a missing x/beep.wav becomes AppPath + sounds/beep.wav.
            if (!File.Exists(file))
                file = NorlanorCore.Instance.EnvironmentManager.AppPath + "sounds" + Path.DirectorySeparatorChar + Path.GetFileName(file);
            PInvoke.PlaySound(file, IntPtr.Zero, PInvoke.SND_FILENAME | PInvoke.SND_ASYNC);
        }

        public bool POWER_OnACPower
        {
            get
            {
                // The first Mains supply decides, and its online file must read 1. With no Mains
                // supply, or no power_supply folder, the result is on mains.
                foreach (string supply in PowerSupplies())
                    if (ReadSupply(supply, "type") == "Mains")
                        return ReadSupply(supply, "online") == "1";
                return true;
            }
        }

        public int POWER_BatteryPct
        {
            get
            {
                foreach (string supply in PowerSupplies())
                    if (ReadSupply(supply, "type") == "Battery")
                        return int.Parse(ReadSupply(supply, "capacity"));
                return 100;
            }
        }

        private static string[] PowerSupplies()
        {
            return Directory.Exists(POWER_SUPPLY) ? Directory.GetDirectories(POWER_SUPPLY) : new string[0];
        }

        private static string ReadSupply(string supply, string value)
        {
            string file = Path.Combine(supply, value);
            // Trim drops the newline that sysfs files end with, so "Mains\n" equals Mains. A
            // missing file reads as empty text.
            return File.Exists(file) ? File.ReadAllText(file).Trim() : string.Empty;
        }

        /// <summary>
        /// Sends a virtual key (Enter, Backspace, arrows, punctuation) to the focused control.
        /// </summary>
        public static void KEYBOARD_SendVirtualKey(int vk)
        {
            char c;
            // Codes that have a character map to it, such as 190 to '.'. Others, such as the
            // arrows, get '\0', so they skip the key press and go straight to the text-box edit.
            switch (vk)
            {
                case 13: c = '\r'; break;
                case 8: c = '\b'; break;
                case 190: c = '.'; break;
                case 189: c = '-'; break;
                case 107: c = '+'; break;
                case 111: c = '/'; break;
                case 106: c = '*'; break;
                case 32: c = ' '; break;
                default: c = '\0'; break;
            }
            SendToFocused((Keys)vk, c);
        }

        /// <summary>
        /// Types one character into the focused control.
        /// </summary>
        public static void KEYBOARD_SendKey(char key)
        {
            // Letter key codes equal the upper-case character codes, so 'a' is sent as Keys.A
            // while the character 'a' is kept for the key press.
            SendToFocused((Keys)char.ToUpper(key), key);
        }

        private static void SendToFocused(Keys keyCode, char keyChar)
        {
            Control target = null;
            // The open forms are searched in order and the first one holding a focused control
            // wins. If no control is focused, nothing is sent.
            foreach (Form form in Application.OpenForms)
            {
                target = FindFocused(form);
                if (target != null)
                    break;
            }
            if (target == null)
                return;

            KeyEventArgs down = new KeyEventArgs(keyCode);
            Raise(target, "OnKeyDown", down);
            // A handled KeyDown stops both the key press and the edit. Otherwise the edit follows
            // an unhandled key press, or follows KeyDown alone for keys with no character. KeyUp
            // always comes last.
            if (!down.Handled && keyChar != '\0')
            {
                KeyPressEventArgs press = new KeyPressEventArgs(keyChar);
                Raise(target, "OnKeyPress", press);
                if (!press.Handled && target is TextBoxBase)
                    Edit((TextBoxBase)target, keyCode, keyChar);
            }
            else if (!down.Handled && target is TextBoxBase)
                Edit((TextBoxBase)target, keyCode, keyChar);
            Raise(target, "OnKeyUp", new KeyEventArgs(keyCode));
        }

        private static Control FindFocused(Control parent)
        {
            if (parent.Focused)
                return parent;
            foreach (Control child in parent.Controls)
            {
                Control found = FindFocused(child);
                if (found != null)
                    return found;
            }
            return null;
        }

        private static void Raise(Control target, string method, EventArgs e)
        {
            // Invokes the protected On* methods of Control by reflection, so the control's
            // overrides and attached handlers run as they would for a real key.
            typeof(Control).GetMethod(method, BindingFlags.Instance | BindingFlags.NonPublic).Invoke(target, new object[] { e });
        }

        private static void Edit(TextBoxBase box, Keys keyCode, char keyChar)
        {
            int start = box.SelectionStart;
            if (keyCode == Keys.Left)
                box.SelectionStart = Math.Max(0, start - 1);
            else if (keyCode == Keys.Right)
                box.SelectionStart = Math.Min(box.TextLength, start + 1);
            else if (keyChar == '\b')
            {
                if (box.SelectionLength > 0)
                    box.SelectedText = string.Empty;
                else if (start > 0)
                {
                    // Assigning Text resets the caret, so it is put back one place left: "abc"
                    // with the caret at 2 becomes "ac" with the caret at 1.
                    box.Text = box.Text.Remove(start - 1, 1);
                    box.SelectionStart = start - 1;
                }
            }
            else if (keyChar >= ' ')
                box.SelectedText = keyChar.ToString();
        }
    }
}
