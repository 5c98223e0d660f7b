using System;
using System.Runtime.InteropServices;
using System.Windows.Input;

namespace cyrevan.wpf
{
    public static class WindowUtils
    {
        /// <summary>The custom hotkeys get the ids after this one.</summary>
        public const int HOTKEY_MAGIC_ID = 0x7A00;

        /// <summary>How many custom hotkeys have been registered.</summary>
        public static int HOTKEY_MAGIC_ID_CUSTOM_COUNT = 0;

        [DllImport("user32.dll", SetLastError = true)]
        private static extern bool RegisterHotKey(IntPtr hWnd, int id, uint fsModifiers, uint vk);

        /// <summary>
        /// Registers modifiers+key as a system-wide hotkey whose WM_HOTKEY goes to hWnd. The
        /// ModifierKeys bits are the MOD_ bits RegisterHotKey takes. False if the key is taken.
        /// </summary>
        public static bool SetCustomHotKey(IntPtr hWnd, ModifierKeys modifiers, System.Windows.Forms.Keys key)
        {
            if (!RegisterHotKey(hWnd, HOTKEY_MAGIC_ID + HOTKEY_MAGIC_ID_CUSTOM_COUNT + 1, (uint)modifiers, (uint)key)) return false;
            HOTKEY_MAGIC_ID_CUSTOM_COUNT++;
            return true;
        }
    }
}
