/*
 * A RichTextBox that carries a set of settable fonts for titles, three heading levels, normal text
 * and two small sizes. It also keeps a flag for the first size event.
 */
using System.Drawing;
using System.Windows.Forms;

namespace Qualevia.Common.WinForm
{

    internal class WizardText : RichTextBox
    {
        private bool _FirstSizeEvent;

        public Font FontH1 { get; set; }
        public Font FontTitle { get; set; }
        public Font FontH2 { get; set; }
        public Font FontVerySmall { get; set; }
        public Font FontNormal { get; set; }
        public Font FontH3 { get; set; }
        public Font FontSmall { get; set; }
    }

}
