/*
 * Mirrors a managed policy as mutable classes shaped for XmlSerializer. ManagedPolicy holds header
 * values and an Items array, and each ManagedPolicyItem holds one rule's terms, description,
 * author, severity, enabled flag, triggers and actions. Every property is a string, array or
 * primitive, so the salt, severity, triggers and actions stay as plain text here. This differs
 * from the typed model in GPS.ManagedPolicies, which decodes the salt from hex and parses triggers
 * into flags.
 */
using System.ComponentModel;
using System;
using System.Xml.Serialization;

namespace WebsocketProxy.DTO
{
    /// <summary>
    /// AnonymousType=true keeps XmlSerializer from giving this class a named type in the schema.
    /// </summary>
    [System.SerializableAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(AnonymousType=true)]
    public class ManagedPolicy {
        
        public string UUID {
            get;
            set;
        }

        public string Name {
            get;
            set;
        }

        /// <summary>
        /// Version is an unsigned 16-bit value, so XML text outside 0 to 65535 cannot be
        /// deserialized into it.
        /// </summary>
        public ushort Version {
            get;
            set;
        }

        /// <summary>
        /// FormatVersion is a single byte and holds only 0 to 255.
        /// </summary>
        public byte FormatVersion {
            get;
            set;
        }

        public System.DateTime Time {
            get;
            set;
        }

        public string Salt {
            get;
            set;
        }

        /// <summary>
        /// Items is written as an Items wrapper whose children are each named Item.
        /// </summary>
        [System.Xml.Serialization.XmlArrayItemAttribute("Item", IsNullable=false)]
        public ManagedPolicyItem[] Items {
            get;
            set;
        }
    }

    [System.SerializableAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(AnonymousType=true)]
    public class ManagedPolicyItem {
        
        public string UUID {
            get;
            set;
        }

        public string TermType {
            get;
            set;
        }

        /// <summary>
        /// The term's words appear as Word children inside a Term wrapper.
        /// </summary>
        [System.Xml.Serialization.XmlArrayItemAttribute("Word", IsNullable=false)]
        public string[] Term {
            get;
            set;
        }

        public string Description {
            get;
            set;
        }

        public string Author {
            get;
            set;
        }

        public string Severity {
            get;
            set;
        }

        public bool Enabled {
            get;
            set;
        }

        /// <summary>
        /// Triggers and Actions keep each entry as raw text in Trigger and Action children, and
        /// nothing here parses them into enum values.
        /// </summary>
        [System.Xml.Serialization.XmlArrayItemAttribute("Trigger", IsNullable=false)]
        public string[] Triggers {
            get;
            set;
        }

        [System.Xml.Serialization.XmlArrayItemAttribute("Action", IsNullable=false)]
        public string[] Actions {
            get;
            set;
        }
    }


}
