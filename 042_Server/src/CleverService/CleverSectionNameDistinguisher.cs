/*
 * Makes section names unique within one group. When a group holds more than one section, each is
 * copied with a 1-based suffix, so two "Math" sections become "Math(1)" and "Math(2)".
 */
using System.Collections.Generic;
using System.Linq;
using Clever;

namespace Server.CleverService
{
    public class CleverSectionNameDistinguisher
    {
        public static IEnumerable<Section> DistinguishGroupNames(IGrouping<string, Section> sections)
        {
            if (sections.Count() > 1)
            {
                return sections.Select(CreateDistinguishedSection).ToList();
            }

            return sections.Select(i => i);
        }

        private static Section CreateDistinguishedSection(Section value, int index)
        {
            // Only Id and Name are copied onto the new section.
            return new Section {Id = value.Id, Name = $"{value.Name}({(index + 1)})"};
        }
    }
}
