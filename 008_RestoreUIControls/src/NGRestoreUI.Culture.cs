/*
 * Holds shared static colour, font and text slots for the restore controls, plus a small INI
 * wrapper bound to one file path that writes through NGRestoreUI and reads through
 * RestoreUIControl.
 */
using System.Drawing;

namespace Restore.UIControls
{
    // The colours, fonts and texts that NGRestoreUI gives its controls, and its INI writer. NGRestoreUI has no host, so
    // they are only what its pieces need to compile.
    public static class Colors
    {
        /// <summary>
        /// None of these fields has an initializer, so each Color starts as the default value and
        /// each Font or string as null until assigned.
        /// </summary>
        public static Color BACK_COLOR_RGB, BACK_COLOR_WHITE, PANEL_BACK_COLOR_RGB, FORE_COLOR_BLACK, FORE_COLOR_WHITE, GRID_COLOR,
            GRID_BACKGROUNDCOLOR, GRID_ALT_RDFS_BACKCOLOR, GRID_COLHEAD_BACKCOLOR, GRID_COLHEAD_DCS_SELECTION_BKCOLOR,
            GRID_COLHEAD_DCS_SELECTION_FCOLOR, GRID_ROWHEAD_BACKCOLOR, GRID_ROWHEAD_DCS_SELECTION_BKCOLOR,
            GRID_ROWHEAD_DCS_SELECTION_FCOLOR, GRID_ROW_DCS_BACKCOLOR, GRID_SELECTION_BACKCOLOR, GRID_SELECTION_FORECOLOR;
        public static Font FONT_LABEL, FONT_LABEL_HEADER, FONT_INPUT_CONTROLS;
    }

    public static class CultureText
    {
        public static string sConnecting, sConnected, s_NotConnected, s_Unabletoconnect, sLoad, sLoad_Folders, sFileIndex,
            sFileindex_Reset, sFileindex_Update, s_Restoreinprogress, sCompleteStatus, s_CompletedStatus, s_SysstateRestore,
            s_SysstateRestoreTitle;
    }

    public class IniFile
    {
        /// <summary>
        /// Set once in the constructor, so every read and write on this instance targets the same
        /// file.
        /// </summary>
        private readonly string path;

        public IniFile(string INIPath)
        {
            path = INIPath;
        }

        public void IniWriteValue(string Section, string Key, string Value) => NGRestoreUI.WritePrivateProfileString(Section, Key, Value, path);

        /// <summary>
        /// The helpers take the path in different positions: last for the write, first for the
        /// read.
        /// </summary>
        public string IniReadValue(string Section, string Key) => RestoreUIControl.GetIniFileString(path, Section, Key, "");
    }
}
