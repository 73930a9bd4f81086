namespace DataAccessLayer.Queries.CommandBuilder.Fields {
    using System;

    /// <summary>
    /// Field trype to hold field data, and allow it to be converted where other fields are expected
    /// </summary>
    public class Field : IToken {

        /// <summary>
        /// Raw field name, such as field index or 1
        /// </summary>
        public String ColumnName { get; set; }

        /// <summary>
        /// Allows a field name modifier can be used to perform functions such as AVERAGE on the field
        /// </summary>
        public FieldModifier Modifier { get; set; }

        /// <summary>
        /// Field alias name
        /// </summary>
        public String AliasName { get; set; }
        
        /// <summary>
        /// Default constructor
        /// </summary>
        public Field() {
            Modifier = FieldModifier.None;
        }

        /// <summary>
        /// Allows definition of field without an alias
        /// </summary>
        /// <param name="field"></param>
        /// <param name="mod"></param>
        public Field( String field, FieldModifier mod ) {
            ColumnName = field;
            Modifier = mod;
        }

        /// <summary>
        /// Allows a field to be defined as a specific type with a modifier and alias name
        /// </summary>
        /// <param name="field"></param>
        /// <param name="mod"></param>
        /// <param name="fieldAlias"></param>
        public Field( String field, FieldModifier mod, String fieldAlias ) {
            ColumnName = field;
            Modifier = mod;
            AliasName = fieldAlias;
        }

        /// <summary>
        /// Returns the CMD string
        /// </summary>
        /// <returns></returns>
        public string ToTokenString() {
            return FieldToString();
        }

        /// <summary>
        /// Converts a Field type to a CMD string
        /// </summary>
        /// <returns></returns>
        private String FieldToString() {
            String output = ColumnName;
            switch ( Modifier ) {
                case FieldModifier.Average:
                    output = $"AVG({ColumnName})";
                    break;
                case FieldModifier.Sum:
                    output = $"SUM({ColumnName})";
                    break;
                case FieldModifier.Max:
                    output = $"MAX({ColumnName})";
                    break;
                case FieldModifier.Min:
                    output = $"MIN({ColumnName})";
                    break;
                case FieldModifier.Distinct:
                    output = $"DISTINCT({ColumnName})";
                    break;
                case FieldModifier.Count:
                    output = $"COUNT({ColumnName})";
                    break;
                case FieldModifier.CountDistinct:
                    output = $"COUNT(DISTINCT {ColumnName})";
                    break;
                default:
                    break;
            }

            if ( !String.IsNullOrEmpty( AliasName ) ) {
                output += $" as '{AliasName}'";
            }

            return output;
        }
    }
}
