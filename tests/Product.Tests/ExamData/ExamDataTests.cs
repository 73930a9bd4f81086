using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Text;
using System.Xml;
using examdata.client.examProperties;
using examdata.client.examProperties.answers;
using stores;
using Xunit;

namespace Product.Tests.ExamData
{
    // an in-memory mass store for the exam objects under test
    class MemStore : IExamMassStore
    {
        public readonly Dictionary<uint, Question> Questions = new Dictionary<uint, Question>();
        public readonly Dictionary<uint, GradingScheme> GradeSchemes = new Dictionary<uint, GradingScheme>();
        public readonly Dictionary<uint, ExamDetail> Exams = new Dictionary<uint, ExamDetail>();
        public override IFileStore getFileStore() => null;
        public override GradingScheme AddGradeScheme() => GradeSchemes[(uint)GradeSchemes.Count] = new GradingScheme((uint)GradeSchemes.Count, this);
        public override Question AddQuestion() => Questions[(uint)Questions.Count] = new Question((uint)Questions.Count, this);
        public override ExamDetail AddExam() => Exams[(uint)Exams.Count] = new ExamDetail((uint)Exams.Count, this);
        public override Question getQuestion(uint index) => Questions.TryGetValue(index, out var q) ? q : null;
        public override GradingScheme getGradeScheme(uint index) => GradeSchemes[index];
        public override ExamDetail getExam(uint index) => Exams[index];
        public override Dictionary<uint, string> GetGradingSchemeSummaryList() => GradeSchemes.ToDictionary(p => p.Key, p => p.Value.Name);
        public override void updateQuestion(uint curInd, Question updatedQuestion) => Questions[curInd] = updatedQuestion;
        public override void updateGrade(uint curInd, GradingScheme updatedGrade) => GradeSchemes[curInd] = updatedGrade;
        public override void updateExam(uint curInd, ExamDetail updatedExam) => Exams[curInd] = updatedExam;
    }

    // a store where the user edits each item again while its background save runs
    class EditDuringSaveStore : MemStore
    {
        public override void updateQuestion(uint curInd, Question updatedQuestion) { base.updateQuestion(curInd, updatedQuestion); updatedQuestion.updateMeInStore(); }
        public override void updateGrade(uint curInd, GradingScheme updatedGrade) { base.updateGrade(curInd, updatedGrade); updatedGrade.updateMeInStore(); }
        public override void updateExam(uint curInd, ExamDetail updatedExam) { base.updateExam(curInd, updatedExam); updatedExam.updateMeInStore(); }
    }

    public class ExamDataTests
    {
        internal static Question MultiChoiceQuestion(IExamMassStore s, string text, int correct, int user)
        {
            var q = s.AddQuestion();
            q.questionDetail = new QuestionDetail(s, text, new List<uint>());
            var mc = new MultiChoice(s);
            for (int i = 0; i < 3; i++)
                mc.addAnswer(new Item(s, "choice" + i), i, i == correct);
            if (user >= 0) mc.addUserAnswer(user);
            q.answerDetail = mc;
            return q;
        }

        static ExamDetail ThreeQuestionExam(MemStore s)
        {
            var exam = s.AddExam();
            for (int i = 0; i < 3; i++)
                exam.AddQuestion(MultiChoiceQuestion(s, "question " + i, 0, i == 2 ? -1 : i), i);
            return exam;
        }

        [Fact]
        public void ExamDetail_StraightAndRandomOrder_TimingAndGoingBack()
        {
            var s = new MemStore();
            var exam = ThreeQuestionExam(s);
            Assert.Equal(new[] { "question 0", "question 1", "question 2" }, Enumerable.Range(0, 3).Select(i => exam.GetQuestion(i).questionDetail.text));

            exam.RandomizeOrder();
            List<int> order = exam.getRandomOrder();
            Assert.Equal(new[] { 0, 1, 2 }, order.OrderBy(x => x));
            for (int i = 0; i < 3; i++)
                Assert.Same(exam.GetQuestionByIndexInThisExam(order[i]), exam.GetQuestion(i));
            exam.TeacherDisplayOrder(false);
            Assert.Same(exam.GetQuestionByIndexInThisExam(2), exam.GetQuestion(2));

            Assert.Equal(-1, ExamDetail.getTotalQuestionTimesForExam(exam));
            s.Questions[0].answerDetail.TimeAllowed = 30;
            s.Questions[2].answerDetail.TimeAllowed = 60;
            Assert.Equal(90, ExamDetail.getTotalQuestionTimesForExam(exam));

            exam.setTimeTaken(20);
            exam.IsAllowedToGoBack = false;
            exam.startExam();
            Assert.InRange((DateTime.Now - exam.StartTime).TotalSeconds, 19, 25);
            Assert.NotNull(exam.SetQuestion(2));
            Assert.Throws<NotSupportedException>(() => exam.SetQuestion(1));
            Assert.Throws<IndexOutOfRangeException>(() => exam.SetQuestion(3));
        }

        [Fact]
        public void ExamDetail_ValidateMarkGradeAndXmlRoundTrip()
        {
            var s = new MemStore();
            Assert.Equal(ValidateResult.MissingQuestions, s.AddExam().validate());
            var exam = ThreeQuestionExam(s);
            Assert.Equal(ValidateResult.Good, exam.validate());
            var lost = s.AddExam();
            lost.AddQuestion(new Question(99, s), 0);
            Assert.Equal(ValidateResult.Good, lost.validate());
            Assert.Equal(ValidateResult.MissingQuestionText, new Question(7, s).Validate());
            Assert.Equal(ValidateResult.MissingAnAnswer, new Question(7, s) { questionDetail = new QuestionDetail(s, "t", new List<uint>()) }.Validate());
            ((MultiChoice)s.Questions[1].answerDetail).ClearCorrectAnswers();
            Assert.Equal(ValidateResult.MissingCorrectAnswer, exam.validate());
            s.Questions[1].questionDetail.text = "";
            Assert.Equal(ValidateResult.MissingQuestionText, exam.validate());

            // q0 right (50 marks per item), q1 wrong, q2 unanswered
            s.Questions[0].answerDetail.MarksPerItem = 50;
            ((MultiChoice)s.Questions[1].answerDetail).addCorrectAnswer(0);
            Assert.Equal(50, exam.Mark());

            var scheme = s.AddGradeScheme();
            scheme.Name = "pass/fail";
            Assert.True(scheme.AddGrade(0, 49, "Fail"));
            Assert.False(scheme.AddGrade(10, 60, "Overlap"));
            Assert.True(scheme.AddGrade(50, 100, "Pass"));
            Assert.True(scheme.Validate());
            Assert.False(scheme.AddGrade(20, 30, "Full"));
            exam.gradingToApplyID = scheme.GetID();
            Assert.Equal("Pass", exam.getGradingToApply().getGradeString(exam.Mark()));
            Assert.Equal("Fail", exam.getGradingToApply().getGradeString(49));

            exam.Name = "Algebra";
            exam.TeacherUserName = "teacher";
            exam.TimeAllowed = 600;
            exam.QuestionOrder = ExamDetail.Order.Random;
            exam.IsAllowedToGoBack = false;
            exam.setRandomOrder(new List<int> { 2, 0, 1 });
            var sb = new StringBuilder();
            using (var w = XmlWriter.Create(sb)) exam.XmlSerialize(w);
            var back = new ExamDetail(s, XmlReader.Create(new StringReader(sb.ToString())));
            Assert.Equal(exam.GetID(), back.GetID());
            Assert.Equal("Algebra", back.Name);
            Assert.Equal("teacher", back.TeacherUserName);
            Assert.Equal(600, back.TimeAllowed);
            Assert.Equal(ExamDetail.Order.Random, back.QuestionOrder);
            Assert.False(back.IsAllowedToGoBack);
            Assert.Same(s.Questions[2], back.GetQuestion(0));
            Assert.Equal(scheme.GetID(), back.gradingToApplyID);

            var sb2 = new StringBuilder();
            using (var w = XmlWriter.Create(sb2)) scheme.XmlSerialize(w);
            var scheme2 = new GradingScheme(s, XmlReader.Create(new StringReader(sb2.ToString())));
            Assert.Equal("Pass", scheme2.getGradeString(75));
            Assert.Equal("pass/fail", scheme2.Name);

            exam.IsMarkLater = true;
            Assert.Equal(-2, exam.Mark());
        }

        [Fact]
        public void BackgroundSave_AnEditDuringTheSaveStaysToBeSaved()
        {
            var s = new EditDuringSaveStore();
            var q = MultiChoiceQuestion(s, "q", 0, -1);
            var exam = s.AddExam();
            var scheme = s.AddGradeScheme();
            q.updateMeInStore();
            exam.updateMeInStore();
            scheme.updateMeInStore();
            using (var saved = new System.Threading.CountdownEvent(3))
            {
                q.UpdateQuestionInStoreUIThreadSafe((o, e) => saved.Signal());
                exam.UpdateExamInStoreUIThreadSafe((o, e) => saved.Signal());
                scheme.UpdateGradeInStoreUIThreadSafe((o, e) => saved.Signal());
                Assert.True(saved.Wait(10000));
            }
            Assert.True(q.changed);
            Assert.True(exam.changed);
            Assert.True(scheme.changed);
        }

        static int MarkOf(AnswerDetail a) => a.mark();

        [Fact]
        public void Marking_MultiChoice_AllNeededOrPerItem()
        {
            var s = new MemStore();
            MultiChoice Make(int marksPerItem, params int[] user)
            {
                var mc = new MultiChoice(s) { MarksPerItem = marksPerItem };
                for (int i = 0; i < 4; i++) mc.addAnswer(new Item(s, "c" + i), i, i == 0 || i == 2);
                foreach (int u in user) mc.addUserAnswer(u);
                return mc;
            }
            Assert.Equal(1, MarkOf(Make(0, 0, 2)));
            Assert.Equal(0, MarkOf(Make(0, 0, 1)));
            Assert.Equal(3, MarkOf(Make(3, 2, 3)));
            Assert.Equal(-1, MarkOf(Make(0)));
            Assert.Equal(-2, MarkOf(Make(0, 0, 1, 2)));
        }

        [Fact]
        public void Marking_HotSpot_ByArea_AndUserPointsKeptInStudentXml()
        {
            var s = new MemStore();
            var tri = new[] { new PointF(0, 0), new PointF(10, 0), new PointF(0, 10) };
            var hs = new HotSpot(s) { hotSpotMode = HotspotDrawMode.None };
            hs.addAnswer(new ItemArea(s, tri, Color.Red, "a", uint.MaxValue), 0, false);
            hs.addAnswer(new ItemArea(s, tri, Color.Blue, "b", uint.MaxValue), 1, true);
            hs.addUserAnswer(1);
            hs.addSelectedPoint(new Point(3, 4));
            Assert.Equal(1, MarkOf(hs));

            var q = new Question(0, s) { answerDetail = hs };
            var back = new HotSpot(s);
            back.PopulateFromXmlStudent(XmlReader.Create(new StringReader(AnswerUtils.generateXMLStrForStudent(q))));
            Assert.Equal(new Point(3, 4), back.getSelectedPoint(0));
            Assert.True(back.UserAnswersContains(1));

            var empty = new HotSpot(s);
            empty.addAnswer(new ItemArea(s), 0, true);
            Assert.Equal(ValidateResult.MissingAnAnswer, new Question(1, s) { questionDetail = new QuestionDetail(s, "t", new List<uint>()), answerDetail = empty }.Validate());
        }

        [Fact]
        public void Marking_Match_PairsEitherWayRound()
        {
            var m = new Match(new MemStore());
            Assert.True(m.addCorrectAnswer(0, 3));
            Assert.True(m.addCorrectAnswer(1, 2));
            Assert.False(m.addCorrectAnswer(3, 0));
            Assert.True(m.addUserAnswer(3, 0));
            Assert.True(m.addUserAnswer(1, 2));
            Assert.Equal(1, MarkOf(m));
            for (int i = 0; i < 4; i++) m.addAnswer(new ItemLocation(m.massStore, new Point(0, 30 * i), new Size(20, 20), "side" + i, uint.MaxValue), i);
            var sb = new StringBuilder();
            using (var w = XmlWriter.Create(sb)) m.XmlSerialize(w);
            var back = new Match(new MemStore());
            back.PopulateFromXmlSerializer(XmlReader.Create(new StringReader(sb.ToString())));
            Assert.Equal(new[] { "side0", "side1", "side2", "side3" }, back.Answers.Select(a => a.Text));
            Assert.Equal(2, back.CorrectAnswers.Count);
            var half = new Match(new MemStore()) { MarksPerItem = 2 };
            half.addCorrectAnswer(0, 3);
            half.addCorrectAnswer(1, 2);
            half.addUserAnswer(0, 2);
            half.addUserAnswer(1, 2);
            Assert.Equal(2, MarkOf(half));
        }

        [Fact]
        public void Marking_DragDrop_ByPlaceAndContent()
        {
            var s = new MemStore();
            DragDrop Make(params ItemLocation[] user)
            {
                var dd = new DragDrop(s);
                dd.addCorrectAnswer(new ItemLocation(s, new Point(10, 10), new Size(50, 20), "cat", uint.MaxValue));
                dd.addCorrectAnswer(new ItemLocation(s, new Point(10, 40), new Size(50, 20), "dog", uint.MaxValue));
                foreach (var u in user) dd.addUserAnswer(u);
                return dd;
            }
            ItemLocation At(int y, string text) => new ItemLocation(s, new Point(10, y), new Size(50, 20), text, uint.MaxValue);
            Assert.Equal(1, MarkOf(Make(At(10, "cat"), At(40, "dog"))));
            Assert.Equal(0, MarkOf(Make(At(10, "cat"), At(70, "dog"))));
            Assert.Equal(0, MarkOf(Make(At(10, "dog"), At(40, "cat"))));
            Assert.Equal(-1, MarkOf(Make()));
        }

        [Fact]
        public void Marking_DropDown_PerListAndFormatStringRoundTrip()
        {
            var s = new MemStore();
            var dd = new DropDown(s) { MarksPerItem = 1 };
            dd.UpdateString("The sky is", 0);
            dd.insertString("and grass is", 1);
            dd.insertString(".", 2);
            dd.addListCombo(new List<string> { "red", "blue" });
            dd.addListCombo(new List<string> { "green", "pink" });
            Assert.True(dd.setCorrectAnswer(1, 0));
            Assert.True(dd.setCorrectAnswer(0, 1));
            Assert.Equal(-1, MarkOf(dd));
            Assert.True(dd.setUserAnswer(1, 0));
            Assert.False(dd.setUserAnswer(5, 1));
            Assert.True(dd.setUserAnswer(1, 1));
            Assert.Equal(1, MarkOf(dd));

            var sb = new StringBuilder();
            using (var w = XmlWriter.Create(sb)) dd.XmlSerialize(w);
            var back = new DropDown(s);
            back.PopulateFromXmlSerializer(XmlReader.Create(new StringReader(sb.ToString())));
            Assert.Equal(new[] { "The sky is", "and grass is", "." }, back.Strings);
            Assert.Equal("blue", back.getCorrectAnswer(0));
            Assert.Equal(2, back.getNumOfLists());

            var twoLines = new DropDown(s);
            twoLines.addListCombo(new List<string> { "red", "blue" });
            twoLines.addNewLine(1);
            twoLines.addListCombo(new List<string> { "green", "pink" });
            twoLines.setUserAnswer(0, 0);
            twoLines.setUserAnswer(0, 2);
            Assert.Equal(1, MarkOf(twoLines));
        }

        [Fact]
        public void Marking_Essay_WholeKeywordsOnly()
        {
            Essay Make(string text, int perItem, bool ignoreCase = true)
            {
                var e = new Essay(new MemStore()) { UserText = text, MarksPerItem = perItem, IgnoreCaseInKeywords = ignoreCase };
                e.addCorrectAnswer("photosynthesis");
                e.addCorrectAnswer("light");
                return e;
            }
            Assert.Equal(1, MarkOf(Make("Plants use Light for photosynthesis", 0)));
            Assert.Equal(0, MarkOf(Make("Plants use Light for photosynthesis", 0, false)));
            Assert.Equal(2, MarkOf(Make("photosynthesis needs daylight", 2)));
            Assert.Equal(-2, MarkOf(new Essay(new MemStore()) { MarkLater = true }));

            var coloured = Make("light", 0);
            coloured.BackColor = Color.Navy;
            coloured.ForeColor = Color.Gold;
            var sb = new StringBuilder();
            using (var w = XmlWriter.Create(sb)) coloured.XmlSerialize(w);
            var back = new Essay(new MemStore());
            back.PopulateFromXmlSerializer(XmlReader.Create(new StringReader(sb.ToString())));
            Assert.Equal("light", back.UserText);
            Assert.Equal(Color.Navy.ToArgb(), back.BackColor.ToArgb());
            Assert.Equal(Color.Gold.ToArgb(), back.ForeColor.ToArgb());
        }

        [Fact]
        public void Marking_OrderRank_PositionByPosition()
        {
            var s = new MemStore();
            OrderRank Make(int perItem, params int[] user)
            {
                var o = new OrderRank(s) { MarksPerItem = perItem };
                for (int i = 0; i < 3; i++) o.addAnswer(new Item(s, "step" + i));
                o.setCorrArray(new[] { 2, 0, 1 });
                o.setUserArray(user);
                return o;
            }
            Assert.Equal(1, MarkOf(Make(0, 2, 0, 1)));
            Assert.Equal(0, MarkOf(Make(0, 2, 1, 0)));
            Assert.Equal(5, MarkOf(Make(5, 2, 1, 0)));
            Assert.Equal(-2, MarkOf(Make(0, 2, 0)));
            Assert.Equal(-1, MarkOf(Make(0)));
        }

        [Fact]
        public void Marking_ColourPicAndAttachment_NeedATeacher()
        {
            var s = new MemStore();
            var cp = new ColourPic(s);
            Assert.Equal(-2, MarkOf(cp));
            cp.setMark(7);
            Assert.Equal(7, MarkOf(cp));

            Assert.Equal(-1, MarkOf(new Attachment(s)));
            var handedIn = new Attachment(s) { comment = "see file" };
            Assert.Equal(-2, MarkOf(handedIn));
            handedIn.setMark(4);
            Assert.Equal(4, MarkOf(handedIn));

            handedIn.BackColor = Color.Navy;
            handedIn.ForeColor = Color.Gold;
            var sb = new StringBuilder();
            using (var w = XmlWriter.Create(sb)) handedIn.XmlSerialize(w);
            var back = new Attachment(s);
            back.PopulateFromXmlSerializer(XmlReader.Create(new StringReader(sb.ToString())));
            Assert.Equal("see file", back.comment);
            Assert.Equal(Color.Navy.ToArgb(), back.BackColor.ToArgb());
            Assert.Equal(Color.Gold.ToArgb(), back.ForeColor.ToArgb());
        }

        [Fact]
        public void AttachmentItem_ReadFromFileAndSavedBack()
        {
            string dir = Path.Combine(Path.GetTempPath(), "xunit_attach_" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(dir);
            try
            {
                string png = Path.Combine(dir, "pic.png");
                using (var bmp = new Bitmap(12, 8)) bmp.Save(png, System.Drawing.Imaging.ImageFormat.Png);
                var item = AttachmentItem.GetSoloAttachItem(AttachmentType.IMAGE, png);
                item.SetID(9);
                Assert.Equal("pic.png", item.FileName);
                Assert.Equal(new Size(12, 8), item.size);

                string saved = item.saveRawFileTo(Path.Combine(dir, "out") + Path.DirectorySeparatorChar);
                Assert.Equal(Path.Combine(dir, "out", "pic.png"), saved);
                Assert.Equal(File.ReadAllBytes(png), File.ReadAllBytes(saved));

                var copy = AttachmentItem.CreateFromByteArray(item.GetByteArray());
                Assert.Equal(9u, copy.GetID());
                Assert.Equal("pic.png", copy.FileName);
                Assert.Equal(AttachmentType.IMAGE, copy.AttachType);
                Assert.Equal(new Size(12, 8), copy.size);
                Assert.Equal(item.rawFile, copy.rawFile);
                Assert.Equal(new Size(80, 60), copy.getThumbnailIcon().Size);
            }
            finally
            {
                Directory.Delete(dir, true);
            }
        }
    }
}
