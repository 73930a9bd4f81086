/*
 * Describes a policy action by its ActionType and converts it to and from an Action XML element
 * whose text is the enum name.
 */
using System;
using System.Xml.Linq;

namespace PolicyEngine
{
    public enum ActionType
    {
        RecordScreen,
        TakeScreenShot,
        EmailAlert
    }

    public class Action
    {
        public Action(ActionType type)
        {
            Type = type;
        }

        public ActionType Type { get; private set; }

        public XElement Serialise()
        {
            return new XElement("Action", Type.ToString());
        }

        /// <summary>
        /// Throws ArgumentException for any other element name; text that is not an ActionType name
        /// fails inside Enum.Parse instead.
        /// </summary>
        public static Action Deserialise(XElement xmlElement)
        {
            if (xmlElement.Name != "Action")
            {
                throw new ArgumentException(string.Format("Invalid element type '{0}', expected 'Action'", xmlElement.Name),
                    "xmlElement");
            }

            return new Action(xmlElement.ReadValueAsEnum<ActionType>());
        }
    }
}
