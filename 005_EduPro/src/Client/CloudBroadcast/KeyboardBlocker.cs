using TaltetraCommon;

namespace Client.CloudBroadcast
{
    public class KeyboardBlocker : TaltetraCommon.clsKeyboardHookBase
    {
        protected override KeyboardFilterOp KeyPressFilter(int vkCode, bool keyDown) => KeyboardFilterOp.Block;
    }
}
