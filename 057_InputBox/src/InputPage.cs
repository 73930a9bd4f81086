namespace InputBox
{
    // The text-entry page's constants that 015 ExamData uses (no file of the tree defines the InputBox namespace).
    public class InputPage
    {
        // marks a break in the entered text (e.g. where a drop-down list stands); not a regex metacharacter
        public const char BREAK_CHAR = (char)31;
    }
}
