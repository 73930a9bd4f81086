/*
 * Contract for an object that supplies its array of SuperEditPanel edit panels.
 */
using System.Windows.Forms;

using examdata.client.examProperties;

namespace examlib.UserControls
{
	interface IEditMode
	{
		ClientExam.QuestionWizard.SuperEditPanel[] GetEditPanels();
	}
}
