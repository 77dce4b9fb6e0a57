using Microsoft.Office.Tools.Ribbon;
using PowerPoint = Microsoft.Office.Interop.PowerPoint;

namespace OfficeLinkPPT
{
    public partial class ThisAddIn
    {
        /// <summary>
        /// The PowerPoint that started the add-in; the ribbon and the interpreter reach it through
        /// Globals.ThisAddIn.
        /// </summary>
        internal PowerPoint.Application Application;

        public ThisAddIn(PowerPoint.Application application)
        {
            Application = application;
            Globals.ThisAddIn = this;
        }

        /// <summary>
        /// The ribbons that the host shows; it raises their Load once they are created.
        /// </summary>
        public OfficeRibbon[] CreateRibbonObjects()
        {
            return new OfficeRibbon[] { new RbnOfficeLink() };
        }
    }

    internal sealed partial class Globals
    {
        internal static ThisAddIn ThisAddIn;
    }
}
