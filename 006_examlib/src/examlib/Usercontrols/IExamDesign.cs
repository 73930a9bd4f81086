/*
 * Contract for stepping through questions, jumping to an index, appending, deleting and reading
 * the current one.
 */
using System.Windows.Forms;

namespace examlib.UserControls
{
	using examdata.client.examProperties;

	interface IExamDesign
	{
		void Next();
		void Previous();
		void SetQuestion(int i);
        void AppendQuestion(Question q);
        void DeleteQuestion(int iPos);
        Question getCurQuestion();
	}
}
