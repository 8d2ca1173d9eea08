using System.Collections;
using System.Windows.Forms;

namespace TorsaVo {
    /// <summary>
    /// Orders list items by the text of one column, ascending or descending.
    /// </summary>
    public class ListViewComparer : IComparer {
        private readonly int _column;
        private readonly SortOrder _order;

        public ListViewComparer(int column, SortOrder order) {
            _column = column;
            _order = order;
        }

        public int Compare(object x, object y) {
            int result = string.Compare(Text((ListViewItem)x), Text((ListViewItem)y));
            return _order == SortOrder.Descending ? -result : result;
        }

        private string Text(ListViewItem item) {
            return _column < item.SubItems.Count ? item.SubItems[_column].Text : string.Empty;
        }
    }
}
