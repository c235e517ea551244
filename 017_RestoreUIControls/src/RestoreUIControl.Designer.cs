using System;
using System.ComponentModel;
using System.Data.OleDb;
using System.Data.SqlClient;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using Dart.PowerTCP.Ftp;
using GlacialComponents.Controls;

namespace Restore.UIControls
{
	public partial class RestoreUIControl : UserControl
	{

		private SplitContainer VersplitContainer;

		private TableLayoutPanel tableLayoutLeft;

		private TableLayoutPanel tableLayoutRight;

		private TableLayoutPanel tableLayoutRightBottom;

		private TableLayoutPanel tableLayoutLeftBottom;

		private Label lblDBytesSelected2;

		private Label lblBytesSelected2;

		private CheckEventHandler onCheck;

		private SearchEventHandler onSearch;

		private RestoreEventHandler onRestore;

		private EventHandler onEvent;

		private FileInfoEventHandler onFileInfo;

		private FileRestoreDoneEventHandler onFileRestoreDone;

		private RestoreDoneEventHandler onRestoreDone;
	}
}
