using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Windows.Forms;
using System.Runtime.InteropServices;
using System.Net.NetworkInformation;
using System.Threading;
using Microsoft.Win32;
using System.IO;
using Microsoft.VisualBasic;


namespace Restore.UIControls
{
	public partial class RestoreUIControl : UserControl
	{


	}
}
