/*
 * A web user control that keeps an autocomplete extender behind an overridable property and
 * attaches an empty handler to its Load event, so loading the control runs none of its own code.
 */
using AjaxControlToolkit;
using System.Data.SqlClient;
using System.Data.OleDb;
using System;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using Telerik.Web.UI.Calendar;
using DrataVia.Globalization;
using DrataVia;
using DrataVia.SelbeRa.Structs;
using DrataVia.SelbeRa.Engine;
using DrataVia.SelbeRa.Management;
using System.Net.Http;
using System.Net.Http.Headers;
using WFLibrary = DrataVia.Library;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using WFLogging = DrataVia.Monitoring;

namespace DrataVia.SelbeRa.UI
{
    public class DatePicker : System.Web.UI.UserControl
    {
        private AutoCompleteExtender _txtBox_complete;

        public DatePicker()
        {
            // Attaching the handler in the constructor puts it in place before the page raises
            // Load for this control.
            this.Load += new EventHandler(Page_Load);
        }

        /// <summary>
        /// Virtual, so a derived control can replace the getter or setter; the setter stores any
        /// value passed, null included, without checks.
        /// </summary>
        protected virtual AutoCompleteExtender txtBox_complete
        {
            get
            {
                return _txtBox_complete;
            }
            set
            {
                _txtBox_complete = value;
            }
        }

        protected void Page_Load(object sender, EventArgs e)
        {
        }
}
}
