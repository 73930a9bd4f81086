namespace TaltetraCommon
{
    public class clsUtils
    {
        public delegate void delString(string text);
    }
}
