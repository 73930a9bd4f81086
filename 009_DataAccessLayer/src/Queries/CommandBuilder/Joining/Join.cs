namespace DataAccessLayer.Queries.CommandBuilder.Joining {
    using System;
    using System.Linq;

    /// <summary>
    /// Creates a cmd query join
    /// </summary>
    public class Join : IToken {

        /// <summary>
        /// Table to join on
        /// </summary>
        public string TableName { get; set; }

        /// <summary>
        /// The type of join (left,right etc)
        /// </summary>
        public JoinType JoiningType { get; set; }

        /// <summary>
        /// Left condition
        /// </summary>
        public string LeftCondition { get; set; }

        /// <summary>
        /// Right condition
        /// </summary>
        public string RightCondition { get; set; }

        /// <summary>
        /// Constructor
        /// </summary>
        public Join() {
            JoiningType = JoinType.Innerjoin;
        }

        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="tableName"></param>
        /// <param name="joiningType"></param>
        /// <param name="leftCondition"></param>
        /// <param name="rightConition"></param>
        public Join( String tableName, JoinType joiningType, String leftCondition, String rightConition ) {
            TableName = tableName;
            JoiningType = joiningType;
            LeftCondition = leftCondition;
            RightCondition = rightConition;
        }

        /// <summary>
        /// Creates CMD string from join object
        /// </summary>
        /// <returns></returns>
        public string ToTokenString() {
            return $"{JoinTypeToString()} {TableName} on {LeftCondition} = {RightCondition} ";
        }

        /// <summary>
        /// Converts join type to CMD string
        /// </summary>
        /// <returns></returns>
        private string JoinTypeToString() {
            string output = string.Empty;
            switch ( JoiningType ) {
                case JoinType.Innerjoin:
                    output = "inner join";
                    break;
                case JoinType.Leftjoin:
                    output = "left join";
                    break;
                case JoinType.Rightjoin:
                    output = "right join";
                    break;
                case JoinType.Fulljoin:
                    output = "full outer join";
                    break;
            }
            return output;
        }
    }
}
