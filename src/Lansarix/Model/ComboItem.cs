/*
 * Bindable id-and-name pair for list controls, created from a data row, from given values or
 * empty. Each setter raises change notification, and equality compares both fields.
 */
using System.Collections.ObjectModel;
using System.Data;
using Lansarix.Extensions;
using Lansarix.Ui.Wpf.MVVM;

namespace Lansarix.Model
{
    public class ComboItem : BindableBase, IComboItem
    {
        private int _id;
        private string _name;

        public int Id
        {
            get => _id;
            set
            {
                _id = value;
                OnPropertyChanged();
            }
        }

        public string Name
        {
            get => _name;
            set
            {
                _name = value;
                OnPropertyChanged();
            }
        }

        /// <summary>
        /// Expects columns named "id" and "name"; the id goes through FromAdo&lt;int&gt; and the
        /// name through ToString.
        /// </summary>
        public ComboItem(DataRow row)
        {
            _id = row["id"].FromAdo<int>();
            _name = row["name"].ToString();
        }

        public ComboItem(int id, string name)
        {
            _id = id;
            _name = name;
        }

        public ComboItem()
        {
        }

        /// <summary>
        /// Creates one item per table row, in row order.
        /// </summary>
        public static ObservableCollection<ComboItem> FromAdo(DataTable table)
        {
            return table.AsEnumerable().Select(r => new ComboItem(r)).ToObservableCollection();
        }

        public override bool Equals(object obj)
        {
            if (!(obj is ComboItem comboItem))
            {
                return false;
            }

            // Two items are equal only when both Id and Name match; the Name comparison is
            // ordinal.
            return comboItem.Id == Id && comboItem.Name == Name;
        }

        public override int GetHashCode()
        {
            // Hashes the concatenation, so (1, "2") and (12, "") hash alike. That is allowed,
            // since only equal items must share a hash.
            return (Id + Name).GetHashCode();
        }
    }
}
