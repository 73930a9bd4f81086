namespace DataAccessLayer.Models.Queries
{
    class WarehousingQueries
    {
        /// <summary>
        /// Please note that the string this returns must be formatted to include the datetimefield and the tablename.
        /// </summary>
        public static string GetDateTimeMinMax { get { return "SELECT MAX({0}) as 'MaxRange', MIN({0}) as 'MinRange' FROM {1}"; } }
    }
}
