namespace DataAccessLayer.Queries.CommandBuilder.Conditions {
    using System;

    /// <summary>
    /// Represents a parameter object
    /// </summary>
    public class Parameter : IToken {

        /// <summary>
        /// Field name
        /// </summary>
        public string FieldName { get; set; }

        /// <summary>
        /// When converted to query the field name is replaced by this value if present
        /// </summary>
        private string m_FieldParameter;
        public string FieldParameter {
            get {
                return m_FieldParameter.Replace( "@", String.Empty );
            }
            set {
                m_FieldParameter = value;
            }
        }
        
        /// <summary>
        /// Operator to use when testing field and inout
        /// </summary>
        public EqualityOperator Operator { get; set; }

        /// <summary>
        /// Constructor
        /// </summary>
        public Parameter() {
            
        }

        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="field"></param>
        /// <param name="op"></param>
        public Parameter( String field, EqualityOperator op ) {
            FieldName = field;
            Operator = op;
            FieldParameter = field;
        }

        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="field"></param>
        /// <param name="op"></param>
        /// <param name="param"></param>
        public Parameter( String field, EqualityOperator op, String param ) {
            FieldName = field;
            Operator = op;
            FieldParameter = param;
        }

        /// <summary>
        /// Returns the CMD string representation
        /// </summary>
        /// <returns></returns>
        public string ToTokenString() {
            return $"{FieldName} {EqualityToString()} @{FieldParameter}";
        }

        /// <summary>
        /// Converst EqualityOperator to CMD string
        /// </summary>
        /// <returns></returns>
        private string EqualityToString() {
            String output = String.Empty;
            switch ( Operator ) {
                case EqualityOperator.Equals:
                    output = "=";
                    break;
                case EqualityOperator.NotEquals:
                    output = "!=";
                    break;
                case EqualityOperator.Like:
                    output = "LIKE";
                    break;
                case EqualityOperator.LessThan:
                    output = "<";
                    break;
                case EqualityOperator.LessThanOrEqual:
                    output = "<=";
                    break;
                case EqualityOperator.GreaterThan:
                    output = ">";
                    break;
                case EqualityOperator.GreaterThanOrEqual:
                    output = ">=";
                    break;
                case EqualityOperator.IN:
                    output = "IN";
                    break;

            }
            return output;
        }


    }
}
