/*
 * Defines trigger flags and converts them between a combined flag value, a list of Trigger XML
 * elements, and a class with one boolean per flag.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;

namespace PolicyEngine
{
    [Flags]
    public enum Triggers
    {
        Content = 0x0001,
        Word = 0x0002,
        Caption = 0x0004,
        Url = 0x0008,
        /// <summary>
        /// All is the union of the four flags, 0x000F.
        /// </summary>
        All = Content | Word | Caption | Url
    }

    public static class TriggerExtensions
    {

        public static XElement Serialise(this Triggers triggers)
        {
            //get all of the individual triggers
            return new XElement("Triggers",
                 from t in GetTriggers(triggers)
                  select new XElement("Trigger", t)
                 );
        }

        /// <summary>
        /// Yields every single flag fully present in the value, leaving out the composite All.
        /// Example: Content|Url gives Content and Url, and All gives all four.
        /// </summary>
        private static IEnumerable<Triggers> GetTriggers(Triggers triggers)
        {
            return from tt in Enum.GetValues(typeof(Triggers)).Cast<Triggers>()
                where (tt & triggers) == tt
                where tt != Triggers.All
                select tt;
        }

        public static Triggers Deserialise(XElement xmlElement)
        {
            if (xmlElement == null)
            {
                throw new ArgumentException("Triggers element missing", "xmlElement");
            }

            if (xmlElement.Name != "Triggers")
            {
                throw new ArgumentException(string.Format("Invalid element type '{0}', expected 'Triggers'", xmlElement.Name),
                    "xmlElement");
            }
            
            // Parses each Trigger element's text as an enum name and ORs them together; no Trigger
            // children gives 0, and an unknown name throws from Enum.Parse.
            return xmlElement.Elements("Trigger").Select(e => Enum.Parse(typeof(Triggers), e.Value)).Cast<Triggers>().Aggregate(default(Triggers), (s,t) => s | t);
        }

    }

    public class LegacyTrigger
    {
        public bool Content { get; set; }
        public bool Word { get; set; }
        public bool Caption { get; set; }
        public bool Url { get; set; }

        /// <summary>
        /// Each boolean is true only when its own flag bit is set.
        /// </summary>
        public static LegacyTrigger FromTrigger(Triggers triggers)
        {
            return new LegacyTrigger()
            {
               Content = (triggers & Triggers.Content) == Triggers.Content,
               Caption = (triggers & Triggers.Caption) == Triggers.Caption,
               Url = (triggers & Triggers.Url) == Triggers.Url,
               Word = (triggers & Triggers.Word) == Triggers.Word
            };
        } 

        public Triggers ToTrigger()
        {
            // Starts from 0 and sets one bit per true property, so FromTrigger followed by
            // ToTrigger returns the same four bits.
            var triggers = default(Triggers);
            if (Content)
            {
                triggers |= Triggers.Content;
            }
            if (Word)
            {
                triggers |= Triggers.Word;
            }
            if (Caption)
            {
                triggers |= Triggers.Caption;
            }
            if (Url)
            {
                triggers |= Triggers.Url;
            }
            return triggers;
        } 
    }
}
