using System;
using System.Data;
using System.Windows.Forms;

namespace Restore.UIControls
{
	/// <summary>
	/// The file grid of the restore screen: a DataGridView that shows a table one page of PageSize rows at a
	/// time, the page chosen through a BindingNavigator.
	/// </summary>
	public class SuperGrid : DataGridView
	{
		public BindingSource bs = new BindingSource();
		private DataTable source;

		public int PageSize { get; set; } = 1000;

		/// <summary>Shows table page by page; navigator steps through the pages.</summary>
		public void SetPagedDataSource(DataTable table, BindingNavigator navigator)
		{
			source = table;
			bs.CurrentChanged -= bs_CurrentChanged;
			int pages = table == null || table.Rows.Count == 0 ? 1 : (table.Rows.Count + PageSize - 1) / PageSize;
			var pageList = new System.ComponentModel.BindingList<int>();
			for (int i = 0; i < pages; i++)
			{
				pageList.Add(i);
			}
			bs.DataSource = pageList;
			bs.CurrentChanged += bs_CurrentChanged;
			if (navigator != null)
			{
				navigator.BindingSource = bs;
			}
			ShowPage(0);
		}

		/// <summary>Drops the pages, so the grid shows nothing until the next SetPagedDataSource.</summary>
		public void Clear_BindingList()
		{
			bs.CurrentChanged -= bs_CurrentChanged;
			bs.DataSource = new System.ComponentModel.BindingList<int>();
			source = null;
		}

		private void bs_CurrentChanged(object sender, EventArgs e)
		{
			if (bs.Position >= 0)
			{
				ShowPage(bs.Position);
			}
		}

		private void ShowPage(int page)
		{
			if (source == null)
			{
				DataSource = null;
				return;
			}
			DataTable pageTable = source.Clone();
			int last = Math.Min(source.Rows.Count, (page + 1) * PageSize);
			for (int i = page * PageSize; i < last; i++)
			{
				pageTable.ImportRow(source.Rows[i]);
			}
			DataSource = pageTable;
		}
	}
}
