namespace ServerApp.Clever
{
    public class SisImportSourceOption
    {
        public string Text {get; set;}
        public SisImportOption Option {get; set;}

        public override bool Equals(object obj)
        {
            var temp = obj as SisImportSourceOption;
            return temp != null &&
                   temp.Option == Option && 
                   temp.Text == Text;
        }

        public override int GetHashCode()
        {
            return base.GetHashCode();
        }
    }
}
