/*
 * A single Execute call with no arguments and no result, so a caller can run any action without
 * knowing its concrete type.
 */
namespace EduPro.Client
{
    public interface IActionCommand
    {
        void Execute();
    }
}
