/*
 * A TabControl subclass whose constructor adds nothing to the base control's setup.
 */
using System.Windows.Forms;

namespace Qualevia.Common.WinForm
{

    internal class WizardPages : TabControl
    {
        public WizardPages()
        {

        }
    }

}
