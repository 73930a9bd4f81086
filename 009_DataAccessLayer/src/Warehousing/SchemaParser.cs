/*
 * Builds a Schema by reflecting over ITableObject instances. Each object's class becomes a Table,
 * its public properties become columns typed by ParseType, and attributes on the class and its
 * properties add a table name, foreign keys, primary keys and indexes. Every parsed table
 * accumulates in the same Schema until Clear replaces it. ParseSingleTable uses a throwaway parser
 * to get one Table on its own.
 */
using DataAccessLayer.Attributes;
using DataAccessLayer.Models.Schema;
using DataAccessLayer.Models.SchemaParser;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;

namespace DataAccessLayer.Warehousing
{
    public class SchemaParser
    {
        public Schema Schema { get; private set; }

        public SchemaParser()
        {
            Schema = new Schema();
        }

        /// <summary>
        /// Table attributes are read before any property, so a NameAttribute rename is already in
        /// place when column constraints are named. For an IIDTable whose table has no primary key
        /// in the schema yet, a PrimaryAuto key on ID is added; for a class Order that key is named
        /// PK_Order_ID. The table itself is added last.
        /// </summary>
        public void ParseTable(ITableObject tableObj)
        {
            Table table = new Table(tableObj.GetType().Name);
            foreach (Attribute tableAttr in tableObj.GetType().GetCustomAttributes(true))
            {
                ParseTableAttributes(tableAttr, ref table);
            }
            foreach (PropertyInfo propInfo in tableObj.GetType().GetProperties())
            {
                // The column name is always the property name, since no attribute handled here
                // renames a column.
                string columnName = propInfo.Name;
                ParseColumnDefintion(propInfo, ref table);
                foreach (Attribute columnAttr in propInfo.GetCustomAttributes(true))
                {
                    ParseColumnAttributes(columnAttr, ref table, columnName);
                }
            }
            if (tableObj is IIDTable && Schema.GetPrimaryKeyForTable(table.Name) == null)
            {
                Schema.AddIndex(new Index(GenerateConstraintName(table.Name, "ID", "PK"), table.Name, "ID", Index.IndexType.PrimaryAuto));
            }
            Schema.AddTable(table);
        }

        /// <summary>
        /// Tables are parsed and added in the order given, all into the same Schema.
        /// </summary>
        public void ParseTables(IEnumerable<ITableObject> tableObjs)
        {
            foreach(ITableObject tableObj in tableObjs)
            {
                ParseTable(tableObj);
            }
        }

        public void Clear()
        {
            Schema = new Schema();
        }

        /// <summary>
        /// Returns a Table object reprenseting the table layout for the specified ITableObject
        /// </summary>
        public static Table ParseSingleTable(ITableObject tableObj)
        {
            SchemaParser parser = new SchemaParser();
            parser.ParseTable(tableObj);
            // The fresh parser holds only the table just parsed, so the first table is that one.
            return parser.Schema.Tables.Values.FirstOrDefault();
        }

        private void ParseColumnDefintion(PropertyInfo prop, ref Table table)
        {
            table.AddColumn(prop.Name, ParseType(prop));
        }

        /// <summary>
        /// Only exact types match. int and bool become Integer, long becomes LongInteger, DateTime
        /// becomes Datetime, float becomes Float and object becomes Binary. Everything else,
        /// including string, double, decimal and nullable types such as int?, falls back to Text.
        /// </summary>
        private SQLDatatypes ParseType(PropertyInfo prop)
        {
            Type type = prop.PropertyType;
            if(type == typeof(int) || type == typeof(bool))
            {
                return SQLDatatypes.Integer;
            }
            else if(type == typeof(Int64) || type == typeof(long))
            {
                return SQLDatatypes.LongInteger;
            }
            else if (type == typeof(DateTime))
            {
                return SQLDatatypes.Datetime;
            }
            else if (type == typeof(float))
            {
                return SQLDatatypes.Float;
            }
            else if(type == typeof(object))
            {
                return SQLDatatypes.Binary;
            }
            return SQLDatatypes.Text;
        }

        private void ParseTableAttributes(Attribute attr, ref Table table)
        {
            NameAttribute nameAttribute = (attr as NameAttribute);
            if(nameAttribute != null)
            {
                table.Name = nameAttribute.Name;
            }
        }

        /// <summary>
        /// Each attribute is tested as a foreign key, then as a primary key, then as an index, and
        /// any other attribute type is ignored. A blank Name falls back to a generated one; for
        /// example, an unnamed unique index on Email in table Users becomes IX_Users_Email with
        /// type UniqueIndex.
        /// </summary>
        private void ParseColumnAttributes(Attribute attr, ref Table table, string columnName)
        {
            ForeignKeyAttribute foreignKeyAttr = (attr as ForeignKeyAttribute);
            PrimaryKeyAttribute primaryKeyAttr;
            IndexAttribute indexAttr;
            if (foreignKeyAttr != null)
            {
                string fkName;
                if(string.IsNullOrEmpty(foreignKeyAttr.Name))
                {
                    fkName = GenerateConstraintName(table.Name, columnName, "FK");
                }
                else
                {
                    fkName = foreignKeyAttr.Name;
                }
                Schema.AddForeignKey(table.Name, columnName, foreignKeyAttr.RelatedTable, foreignKeyAttr.RelatedColumn, fkName);
            }
            else if((primaryKeyAttr = (attr as PrimaryKeyAttribute)) != null)
            {
                string pkName;
                if (string.IsNullOrEmpty(primaryKeyAttr.Name))
                {
                    pkName = GenerateConstraintName(table.Name, columnName, "PK");
                }
                else
                {
                    pkName = primaryKeyAttr.Name;
                }
                Index.IndexType indexType;
                if(primaryKeyAttr.AutoIncrement)
                {
                    indexType = Index.IndexType.PrimaryAuto;
                }
                else
                {
                    indexType = Index.IndexType.Primary;
                }
                Index index = new Index(pkName, table.Name, columnName);
                index.ConstraintType = indexType;
                Schema.AddIndex(index);
            }
            else if((indexAttr = (attr as IndexAttribute)) != null)
            {
                string ixName;
                if (string.IsNullOrEmpty(indexAttr.Name))
                {
                    ixName = GenerateConstraintName(table.Name, columnName, "IX");
                }
                else
                {
                    ixName = indexAttr.Name;
                }
                Index.IndexType indexType;
                if (indexAttr.IsUnique)
                {
                    indexType = Index.IndexType.UniqueIndex;
                }
                else
                {
                    indexType = Index.IndexType.NonUniqueIndex;
                }
                Index index = new Index(ixName, table.Name, columnName, indexType);
                Schema.AddIndex(index);
            }
        }

        /// <summary>
        /// The name has the form prefix_table_column, so the table Orders, the column CustomerId
        /// and the prefix FK give FK_Orders_CustomerId.
        /// </summary>
        private string GenerateConstraintName(string tableName, string columnName, string prefix)
        {
            return String.Format("{0}_{1}_{2}", prefix, tableName, columnName);
        }
    }
}
