namespace TaltetraCommon.Consts
{
    // 006's QuestionEditPanel imports this namespace and uses none of its members; this type only
    // makes the namespace exist.
    internal static class ConstsNamespace
    {
    }
}
