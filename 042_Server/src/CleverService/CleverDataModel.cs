using System;
using System.Collections.Generic;
using System.Linq;
using System.Net.Mail;
using Clever;
using log4net;

namespace Server.CleverService
{
    public class CleverDataModel
    {
        private static readonly ILog Log = LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType);

        public IEnumerable<DuplicateUser> DuplicateUsers { get; private set; }

        public readonly List<Section> Sections;

        public List<Student> Students;
        public List<Teacher> Teachers;
        public IEnumerable<Student> UnknownStudents;
        public IEnumerable<Teacher> UnknownTeachers;

        public readonly IEnumerable<Class> Classes;

        private Dictionary<string, string> _teacherIdToName;

        private readonly UsernameCalculator _usernameCalculator;

        /// <summary>
        /// Class that holds a data that is in the format of EdPro server model for the CSV files
        /// https://github.com/CleverInc/clever-csv-format#cross-file-relations
        /// Reflects an object/data graph that is implied by what is written in a .zip package manually - by humans.
        /// </summary>
        /// <param name="sections"></param>
        /// <param name="students"></param>
        /// <param name="teachers"></param>
        /// <param name="options"></param>
        public CleverDataModel(IEnumerable<Section> sections, IEnumerable<Student> students, IEnumerable<Teacher> teachers, CleverDataOptions options)
        {
            _usernameCalculator = new UsernameCalculator(options);
            Sections = sections.ToList();
            ProcessStudents(students);
            ProcessTeachers(teachers);
            Classes = BuildClassList();
        }

        private void ProcessTeachers(IEnumerable<Teacher> teachers)
        {
            var intermediaryTeachers = new List<Teacher>();
            foreach (var teacher in teachers.ToList())
            {
                // if intermediaryTeachers doesn't contain teacher with given Id, --> Add()
                if (!intermediaryTeachers.Any(t => t.Id == teacher.Id))
                {
                    intermediaryTeachers.Add(teacher);
                }
            }

            // remove duplicate username teachers
            List<Teacher> duplicateUsernameTeachers = intermediaryTeachers.Select(r => new
                                                    {
                                                        teacher = r,
                                                        name = GetTeacherName(r),
                                                    }).GroupBy(t => t.name).Where(g => g.Count() != 1).SelectMany(r => r).Select(x => x.teacher).ToList();
            
            UnknownTeachers = intermediaryTeachers.Where(HasNoUsernameOrValidEmail).ToList();
            if (UnknownTeachers.Any())
            {
                Log.InfoFormat("Teachers with no username or valid email: {0}", string.Join(",", UnknownTeachers.Select(e => $"Id:'{e.Id}' name:'{e.Name}'")));
            }

            DuplicateUsers = duplicateUsernameTeachers.Select(u => new DuplicateUser() { Id = u.Id, UserName = GetTeacherName(u) });

            // Teachers no longer contains teachers with duplicate usernames
            Teachers = intermediaryTeachers.Except(UnknownTeachers).Except(duplicateUsernameTeachers).ToList();
            _teacherIdToName = Teachers.ToDictionary(k => k.Id, GetTeacherName);
        }

        /// <summary>
        /// Separate students into known and unknown
        /// </summary>
        /// <param name="students"></param>
        private void ProcessStudents(IEnumerable<Student> students)
        {                        
            var studentsList = students.ToList();
            UnknownStudents = studentsList.Where(HasNoUsernameOrValidEmail).ToList();
            if (UnknownStudents.Any())
            {
                Log.InfoFormat("Students with no username or valid email: {0}", string.Join(",", UnknownStudents.Select(e => $"Id:'{e.Id}' name:'{e.Name}'")));
            }

            Students = studentsList.Except(UnknownStudents).ToList();
        }

        private static bool HasNoUsernameOrValidEmail(Student student)
        {
            return string.IsNullOrEmpty(student.Credentials?.DistrictUsername) &&
                   (string.IsNullOrEmpty(student.Email) || !IsValidEmail(student.Email));
        }

        private static bool HasNoUsernameOrValidEmail(Teacher teacher)
        {
            return string.IsNullOrEmpty(teacher.Credentials?.DistrictUsername) &&
                   (string.IsNullOrEmpty(teacher.Email) || !IsValidEmail(teacher.Email));
        }

        private static bool IsValidEmail(string email)
        {
            try
            {
                new MailAddress(email);
            }
            catch (Exception)
            {
                return false;
            }

            return true;
        }

        public class Class
        {
            public IEnumerable<string> Teachers { get; set; }
            public IEnumerable<string> Students { get; set; }
            public string GroupName { get; set; }
            public string Id { get; set; }
        }

        private IEnumerable<Class> BuildClassList()
        {
            var classList = (from s in Sections
                             select new Class
                             {
                                 Teachers = (s.Teacher == null ? new List<string>() : new List<string> { s.Teacher }).Concat(s.Teachers ?? new List<string>()).Distinct(),
                                 Students = s.Students,
                                 GroupName = s.Name,
                                 Id = s.Id
                             }).GroupBy(cl => cl.GroupName, StringComparer.InvariantCultureIgnoreCase).ToList();
            LogAnyCaseInsensitiveDuplicates(classList);
           
            return classList.SelectMany(DistinguishGroupNames).ToList();
        }

        private static void LogAnyCaseInsensitiveDuplicates(IEnumerable<IGrouping<string, Class>> groupedClasses)
        {
            var duplicates = groupedClasses.Where(group => group.GroupBy(c => c.GroupName, StringComparer.InvariantCulture).Count() > 1).ToList();
            if (
                duplicates.Any()
                )
            {
                Log.Warn($"Case-insensitve duplicates found. EdPro is case-insensitive w.r.t group names. Following groups will be considered duplicates:\n\t{string.Join(", ", duplicates.Select(g => $"[{ string.Join(", ", g.Select(c => $"'{c.GroupName}'"))}]"))}");
            }
        }

        /// <summary>
        /// Will distinguish classes with the same name by adding class traversal index, starting from 1.
        /// Example:
        /// Fifth Grade(1)
        /// Fifth Grade(2)
        /// </summary>
        /// <param name="classes"></param>
        private static IGrouping<string, Class> DistinguishGroupNames(IGrouping<string, Class> classes)
        {
            if (classes.Count() > 1)
            {
                classes
                    .Select((value, index) => new { value, index })
                    .ToList()
                    .ForEach(cl =>
                    cl.value.GroupName = $"{cl.value.GroupName}({cl.index + 1})"); // we start with 1
            }
            return classes;
        }

        /// <summary>
        /// Returns the username calculated for the teacher, or the teacher's Id
        /// if no username could be found.
        /// It asserts that given teacher is not null otherwise, throws an argument null exception.
        /// </summary>
        /// <param name="t">teacher</param>
        /// <returns>teacher's name or Id</returns>
        /// <exception cref="ArgumentNullException">Throws an exception if teacher is null</exception>
        private string GetTeacherName(Teacher t)
        {
            if (t == null)
                throw new ArgumentNullException(nameof(t));

            var username = _usernameCalculator.ExtractUsername(t.Credentials, t.Email);
            return username == "" ? t.Id : username;
        }

        public string ExtractStudentNameFromId(string studentId)
        {
            return Students.Where(s => s.Id == studentId).Select(GetStudentUsername).FirstOrDefault();
        }

        /// <summary>
        /// Returns the username calculated for the student, or the student's Id
        /// if no username could be found.
        /// It asserts that given student is not null otherwise, throws an argument null exception.
        /// </summary>
        /// <param name="s">student</param>
        /// <returns>student's name or Id</returns>
        /// <exception cref="ArgumentNullException">Throws an exception if student is null</exception>
        private string GetStudentUsername(Student s)
        {
            if (s == null)
                throw new ArgumentNullException(nameof(s));

            var username = _usernameCalculator.ExtractUsername(s.Credentials, s.Email);
            return username == "" ? s.Id : username;
        }

        public string GetTeacherNameFromId(string teacherId)
        {
            _teacherIdToName.TryGetValue(teacherId, out var username);
            return username;
        }
    }
}
