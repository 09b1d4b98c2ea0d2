/*
 * Hides the panel with ID "pnltitulo" during Load when the content's title is blank after
 * trimming. The Load handler is attached in the constructor, so no caller has to wire it.
 */
using Microsoft.VisualBasic;
using System;
using System.Data.Common;
using System.Web.UI;
using System.Web.UI.WebControls;

namespace DrataVia.ValdaRex.Compatibility
{
    public class Container : DrataVia.ValdaRex.Controls.Container
    {
        public Container()
        {
            Load += new EventHandler(Page_Load);
        }


        private void Page_Load(object sender, EventArgs e)
        {
            // Both operands of the non-short-circuit & are evaluated, so the title is read even
            // when the panel is absent.
            if ((ContentConfig.Title.Trim() == string.Empty) 
                & FindControl("pnltitulo") != null)
            {
                ((Panel)FindControl("pnltitulo")).Visible = false;
            }
        }
    }

}
