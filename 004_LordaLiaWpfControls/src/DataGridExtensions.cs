using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Input;
using System.Windows.Media;

namespace LordaLia.Wpf.Controls
{
    /// <summary>
    /// Row and cell lookups on a DataGrid
    /// </summary>
    public static class DataGridExtensions
    {
        /// <summary>
        /// Row under the mouse, or for other input (e.g. a key) the row holding the element that
        /// raised it. Null when there is none; cell is then null as well, and it is also null
        /// when the point is on the row but not on a cell.
        /// </summary>
        public static DataGridRow GetClickedRow(this DataGrid grid, InputEventArgs e, out DataGridCell cell)
        {
            DependencyObject dep = e.OriginalSource as DependencyObject;
            MouseEventArgs mouseArgs = e as MouseEventArgs;
            if (mouseArgs != null)
            {
                HitTestResult hit = VisualTreeHelper.HitTest(grid, mouseArgs.GetPosition(grid));
                dep = (hit != null) ? hit.VisualHit : null;
            }

            cell = null;
            while (dep != null && !(dep is DataGridRow))
            {
                if (cell == null)
                    cell = dep as DataGridCell;
                dep = (dep is Visual) ? VisualTreeHelper.GetParent(dep) : LogicalTreeHelper.GetParent(dep);
            }
            if (dep == null)
                cell = null;
            return dep as DataGridRow;
        }

        /// <summary>
        /// Row of the item at index, scrolling it into view when it has not been generated yet
        /// </summary>
        public static DataGridRow GetRow(this DataGrid grid, int index)
        {
            DataGridRow row = (DataGridRow)grid.ItemContainerGenerator.ContainerFromIndex(index);
            if (row == null)
            {
                grid.UpdateLayout();
                grid.ScrollIntoView(grid.Items[index]);
                row = (DataGridRow)grid.ItemContainerGenerator.ContainerFromIndex(index);
            }
            return row;
        }

        /// <summary>
        /// Cell of the row in the column at index column, or null when the row is null
        /// </summary>
        public static DataGridCell GetCell(this DataGrid grid, DataGridRow row, int column)
        {
            if (row == null)
                return null;

            DataGridCellsPresenter presenter = row.GetVisualChild<DataGridCellsPresenter>();
            if (presenter == null)
            {
                grid.ScrollIntoView(row.Item, grid.Columns[column]);
                presenter = row.GetVisualChild<DataGridCellsPresenter>();
            }
            if (presenter == null)
                return null;

            DataGridCell cell = (DataGridCell)presenter.ItemContainerGenerator.ContainerFromIndex(column);
            if (cell == null)
            {
                grid.ScrollIntoView(row.Item, grid.Columns[column]);
                cell = (DataGridCell)presenter.ItemContainerGenerator.ContainerFromIndex(column);
            }
            return cell;
        }

        /// <summary>
        /// First descendant of type T, searched depth first, or null
        /// </summary>
        public static T GetVisualChild<T>(this Visual parent) where T : Visual
        {
            T child = null;
            int count = VisualTreeHelper.GetChildrenCount(parent);
            for (int i = 0; i < count && child == null; i++)
            {
                Visual visual = VisualTreeHelper.GetChild(parent, i) as Visual;
                if (visual == null)
                    continue;
                child = visual as T;
                if (child == null)
                    child = GetVisualChild<T>(visual);
            }
            return child;
        }
    }
}
