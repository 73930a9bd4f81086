using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;

namespace ServerApp.Models
{
    public static class ListViewItemCollectionExtensions
    {
        public static IEnumerable<ListViewItem> Filter(this ListView.ListViewItemCollection items, Func<ListViewItem, bool> predicate)
        {
            return items.Cast<ListViewItem>().Where(predicate);
        }

        public static IEnumerable<T> Transform<T>(this ListView.ListViewItemCollection items, Func<ListViewItem, T> selector)
        {
            return items.Cast<ListViewItem>().Select(selector);
        }
    }
}
