using System;
using System.Drawing;
using System.Data;
using System.Data.SqlClient;
using System.Runtime.InteropServices;
using System.Threading;
using System.Windows.Forms;
using Microsoft.Win32;
using RBSysLibNet82;
using GlacialComponents.Controls;
using System.IO;
using System.Resources;


namespace Restore.UIControls
{
  public partial class RestoreUIControl : System.Windows.Forms.UserControl
  {
  }
}
