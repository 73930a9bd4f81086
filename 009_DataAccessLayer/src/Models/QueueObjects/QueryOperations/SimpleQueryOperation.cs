using System;
using DataAccessLayer.Queries.CommandBuilder.Conditions;
using DataAccessLayer.Queries.CommandBuilder.Fields;
using DataAccessLayer.Queries.CommandBuilder.Grouping;
using DataAccessLayer.Queries.CommandBuilder.Joining;
using DataAccessLayer.Queries.CommandBuilder.Ordering;

namespace DataAccessLayer.Models.QueueObjects.QueryOperations
{
    /// <summary>
    /// Simple query serves as a container for the parts that would automatically compile
    /// into a SQL statement.
    /// </summary>
    public class SimpleQueryOperation : RawQueryOperation
    {
        public string Table { get; set; }

        public FieldCollection Fields { get; private set; }
        public FieldCollection Outputs { get; private set; }

        public ParameterCollection Conditions { get; private set; }

        public OrderingCollection Ordering { get; private set; }

        public GroupingCollection Grouping { get; private set; }

        public JoiningCollection Joining { get; private set; }

        /// <summary>
        /// The DISTINCT expression a caller selects first (the same text as its DISTINCT field)
        /// </summary>
        public string DistinctParams { get; set; }

        public SimpleQueryOperation()
        {
            EnableStatReporting = false;
            Conditions = new ParameterCollection();
            Fields = new FieldCollection();
            Outputs = new FieldCollection();
            Ordering = new OrderingCollection();
            Grouping = new GroupingCollection();
            Joining = new JoiningCollection();
        }

        public SimpleQueryOperation(string table)
        {
            this.Table = table;
            EnableStatReporting = false;
            Conditions = new ParameterCollection();
            Fields = new FieldCollection();
            Outputs = new FieldCollection();
            Ordering = new OrderingCollection();
            Grouping = new GroupingCollection();
            Joining = new JoiningCollection();
        }

        /// <summary>
        /// Builds the final part of the SQL statement that will be passed to SQLite, and assembles all the parts needed
        /// for the query to execute.
        /// </summary>
        public void CompileToSQL()
        {
            if(Outputs.ToString() != "")
            {
                CompileToSQLForLogViewer();
                return;
            }


            string fields = Fields.ToString();
            string conditions = Conditions.ToString();
            if (!String.IsNullOrEmpty(conditions)) conditions = "WHERE " + conditions;

            string groups = Grouping.ToString();
            if (!String.IsNullOrEmpty(groups)) groups = "GROUP BY " + groups;

            string ordering = Ordering.ToString();
            if (!string.IsNullOrEmpty(ordering)) ordering = "ORDER BY " + ordering;

            string limit = string.Empty;
            if (Limit > 0) limit = "LIMIT " + Limit;

            string joins = Joining.ToString();

            this.Command = string.Format("SELECT {0} FROM {1} {2} {3} {4} {5} {6}", new object[] { fields, Table, joins, conditions, groups, ordering, limit} );
        }

        private void CompileToSQLForLogViewer()
        {
            string condition = Conditions.ToString();
            string groupIdConclidtion = "";

            //Splits condition on GroupId, because to query a group the query involes a sub table.
            if(condition.Contains("GroupId"))
            {
                //From GroupId Onwards aka this.Group
                groupIdConclidtion = condition.Substring(condition.IndexOf("GroupId"));
                //Until Group
                condition = condition.Substring(0, condition.IndexOf("GroupId"));
                if(condition.EndsWith("AND "))
                {
                    //Trim the and off,  So that we only have the rest of the query.
                    condition = condition.Substring(0, condition.Length - 5);
                }
            }

            /* The first <Outputs> fields refer to the Alias names of the second paramatr (the query) */
            Command = "SELECT " + Outputs.ToString() + " FROM ";

            /* This gets all the values relating to a specifc criterion */
            Command += "(SELECT " + Fields.ToString() + ", CommonID ";
            Command += "FROM " + Table;
            if (!String.IsNullOrWhiteSpace(condition)) Command += " WHERE " + condition;
            Command += ")";

            //If there is a group condition to query.
            if (groupIdConclidtion != "")
            {
                Command += " WHERE CommonID IN (SELECT CommonID FROM GroupToCommonID WHERE " + groupIdConclidtion + ")";
            }
        }
    }
}
