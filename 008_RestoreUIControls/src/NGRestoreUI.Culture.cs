using System.Drawing;
using System.Windows.Forms;

namespace Restore.UIControls
{
	/// <summary>The colours and fonts NGRestoreUI gives its labels, inputs, panels and grid.</summary>
	public static class Colors
	{
		public static readonly Color BACK_COLOR_RGB = Color.FromArgb(240, 240, 240);
		public static readonly Color BACK_COLOR_WHITE = Color.White;
		public static readonly Color PANEL_BACK_COLOR_RGB = Color.FromArgb(240, 240, 240);
		public static readonly Color FORE_COLOR_BLACK = Color.Black;
		public static readonly Color FORE_COLOR_WHITE = Color.White;
		public static readonly Font FONT_LABEL = new Font("Microsoft Sans Serif", 8.25F);
		public static readonly Font FONT_LABEL_HEADER = new Font("Microsoft Sans Serif", 8.25F, FontStyle.Bold);
		public static readonly Font FONT_INPUT_CONTROLS = new Font("Microsoft Sans Serif", 8.25F);
		public static readonly Color GRID_COLOR = SystemColors.ControlDark;
		public static readonly Color GRID_BACKGROUNDCOLOR = Color.White;
		public static readonly Color GRID_ALT_RDFS_BACKCOLOR = Color.FromArgb(245, 245, 245);
		public static readonly Color GRID_COLHEAD_BACKCOLOR = SystemColors.Control;
		public static readonly Color GRID_COLHEAD_DCS_SELECTION_BKCOLOR = SystemColors.Control;
		public static readonly Color GRID_COLHEAD_DCS_SELECTION_FCOLOR = SystemColors.ControlText;
		public static readonly Color GRID_ROWHEAD_BACKCOLOR = SystemColors.Control;
		public static readonly Color GRID_ROWHEAD_DCS_SELECTION_BKCOLOR = SystemColors.Highlight;
		public static readonly Color GRID_ROWHEAD_DCS_SELECTION_FCOLOR = SystemColors.HighlightText;
		public static readonly Color GRID_ROW_DCS_BACKCOLOR = Color.White;
		public static readonly Color GRID_SELECTION_BACKCOLOR = SystemColors.Highlight;
		public static readonly Color GRID_SELECTION_FORECOLOR = SystemColors.HighlightText;
	}

	/// <summary>The status and message texts NGRestoreUI shows once a language file is loaded (bLoadCustom).</summary>
	public static class CultureText
	{
		public static string sConnecting = "Connecting to server...";
		public static string sConnected = "Connected to server.";
		public static string s_NotConnected = "Not connected to server.";
		public static string s_Unabletoconnect = "Unable to connect to server..";
		public static string sLoad = "Loading files, please wait...";
		public static string sLoad_Folders = "Loading folders, please wait...";
		public static string sFileIndex = "Updating catalog file index...";
		public static string sFileindex_Reset = "Resetting catalog file index...";
		public static string sFileindex_Update = "Updating catalog file index...";
		public static string s_Restoreinprogress = "Restore in progress...";
		public static string sCompleteStatus = "Restore Complete.";
		public static string s_CompletedStatus = "Restore Complete.";
		public static string s_SysstateRestore = "The Machine has to be restarted for the System State Restore to take effect.";
		public static string s_SysstateRestoreTitle = "System State Restore";
	}

	/// <summary>Reads and writes keys of an INI file (the client's config and BackupSetUp.ini).</summary>
	public class IniFile
	{
		private readonly string path;

		public IniFile(string INIPath)
		{
			path = INIPath;
		}

		public void IniWriteValue(string Section, string Key, string Value)
		{
			NGRestoreUI.WritePrivateProfileString(Section, Key, Value, path);
		}

		public string IniReadValue(string Section, string Key)
		{
			string sTemp = new string(' ', 1024);
			int i = NGRestoreUI.GetPrivateProfileString(Section, Key, "", sTemp, 1024, path);
			return sTemp.Substring(0, i);
		}
	}

	public partial class NGRestoreUI : UserControl
	{
		/// <summary>A key of a section of a language or settings INI file, or the default text.</summary>
		private string GetIniFileString(string iniFile, string category, string key, string defaultValue)
		{
			try
			{
				string sTemp = new string(' ', 1024);
				GetPrivateProfileString(category, key, defaultValue, sTemp, 1024, iniFile);
				return sTemp.Split('\0')[0];
			}
			catch (System.Exception)
			{
				return defaultValue;
			}
		}

		/// <summary>The text of a key in the language file, or the English default.</summary>
		private string getcultureText(string iniFile, string category, string key, string defaultValue)
		{
			return string.IsNullOrEmpty(iniFile) ? defaultValue : GetIniFileString(iniFile, category, key, defaultValue);
		}
	}
}
