namespace DataAccessLayer.Queries.CommandBuilder.Fields {
    using DataAccessLayer.Queries.CommandBuilder;
    using System;

    /// <summary>
    /// Field CMD Collection
    /// </summary>
    public class FieldCollection : CollectionBase {

        /// <summary>
        /// Adds a column to collection, defaults to no modifier
        /// </summary>
        /// <param name="columnName"></param>
        public void AddField( String columnName, FieldModifier modifier = FieldModifier.None ) {
            AddToken( new Field( columnName, modifier ) );
        }

        /// <summary>
        /// Adds a column with alias to collection, defaults to no modifier
        /// </summary>
        /// <param name="columnName"></param>
        /// <param name="columnAlias"></param>
        public void AddField( String columnName, String columnAlias, FieldModifier modifier = FieldModifier.None ) {
            AddToken( new Field( columnName, modifier, columnAlias ) );
        }

        /// <summary>
        /// Gets the string of the collection
        /// </summary>
        /// <returns></returns>
        public override string ToString() {
            return ToCollectionStringCommaSep();
        }
    }
}
