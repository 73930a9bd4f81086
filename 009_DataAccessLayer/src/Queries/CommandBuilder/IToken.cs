namespace DataAccessLayer.Queries.CommandBuilder
{
    public interface IToken
    {
        /// <summary>
        /// Builds the SQL of the given token, returns as a string object ready to be builds
        /// </summary>
        string ToTokenString();
    }
}
