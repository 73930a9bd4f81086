/*
 * Contract for a panel returning an AnswerDetail and exposing its parent CustomUserControl.
 */
using System.Windows.Forms;

using examdata.client.examProperties;

namespace examlib.UserControls
{
	interface IEditPanel
	{
		AnswerDetail getAnswer();
		CustomUserControl ParentCtrl { get; }
	}
}
