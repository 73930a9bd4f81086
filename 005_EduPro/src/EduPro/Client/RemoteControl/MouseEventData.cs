/*
 * Carries a browser mouse event's type and button numbers; ToString is used in the warning logged
 * when no flags match.
 */
namespace EduPro.Client.RemoteControl
{
    public class MouseEventData
    {
        public string Type;
        public int Button;
        public int Buttons;

        public override string ToString() {
            return $"Type: '{Type}', Button: '{Button}', Buttons: '{Buttons};";
        }
    }
}
