/*
 * Holds Clever sections, students and teachers together as three public enumerable fields.
 */
using System.Collections.Generic;
using Clever;

namespace Server.CleverService
{
    public class SchoolBus
    {
        public IEnumerable<Section> Sections;
        public IEnumerable<Student> Students;
        public IEnumerable<Teacher> Teachers;
    }
}
