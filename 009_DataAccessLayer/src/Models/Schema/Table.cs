/*
 * Models a named table as an ordered list of columns, with lookup, add, replace and remove by
 * name, and value equality over the name plus the column sequence.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace DataAccessLayer.Models.Schema
{
    public class Table : IEquatable<Table>
    {
        public string Name { get; set; }
        public List<Column> Columns { get; set; }

        /// <summary>
        /// True when any column's name matches exactly, using an ordinal, case-sensitive
        /// comparison.
        /// </summary>
        public bool ContainsColumn(string colName)
        {
            return Columns.Where(x => x.Name == colName).FirstOrDefault() != null;
        }

        public Table()
        {
            Columns = new List<Column>();
        }

        public Table(string name)
        {
            this.Name = name;
            this.Columns = new List<Column>();
        }

        public void AddColumn(string name, SQLDatatypes type)
        {
            Columns.Add(Column.CreateColumn(name, type));
        }

        /// <summary>
        /// Does nothing when no column has this name. Otherwise the old column is removed and the
        /// new one appended, so [Id, Msg, Ts] with Msg replaced becomes [Id, Ts, Msg].
        /// </summary>
        public void ReplaceColumn(Column newColumn)
        {
            var oldColumn = GetColumnByName(newColumn.Name);

            if ( oldColumn != null )
            {
                Columns.Remove(oldColumn);
                Columns.Add(newColumn);
            }
        }

        /// <summary>
        /// Removes only the first column with a matching name and ignores an unknown name.
        /// </summary>
        public void RemoveColumn(string name)
        {
            Column col = null;

            foreach (var c in Columns)
            {
                if (c.Name == name)
                {
                    col = c;
                    break;
                }
            }

            if (col != null)
                Columns.Remove(col);
        }

        public Column GetColumnByName(string name)
        {
            Column col = null;

            foreach (var c in Columns)
            {
                if (c.Name == name)
                {
                    col = c;
                    break;
                }
            }

            return col;
        }

        public bool Equals(Table other)
        {
            if (other == null)
                return false;

            // Columns must match pairwise in order through Column's own Equals, so the same
            // columns in another order are unequal.
            return Name == other.Name && Columns.SequenceEqual(other.Columns);
        }

        public override bool Equals(object obj)
        {
            return Equals(obj as Table);
        }

        public override int GetHashCode()
        {
            return Columns.Count ^ Name.GetHashCode();
        }
    }
}
