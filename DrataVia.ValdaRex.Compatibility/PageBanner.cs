/*
 * Fills a page header user control with portal data, then rewrites the HTML it renders. The
 * constructor attaches Page_Init and Page_Load. On Load, each header control that is present gets
 * a link, text or visibility from Settings, and any control that is null is skipped. At render
 * time the control's whole markup is captured into a string and passed through
 * PortalCore.Render.ReplaceEnvironment. Only the string that call returns is written to the
 * response.
 */
using Microsoft.VisualBasic;
using System;
using System.Data.Common;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.IO;
using System.Runtime.CompilerServices;
using DrataVia.ValdaRex.PortalCore;
using DrataVia.ValdaRex.Management;
using System.Web.UI.HtmlControls;

namespace DrataVia.ValdaRex.Compatibility
{
    [Serializable()]
    public abstract class PageBanner : UserControl
    {

        /// <summary>
        /// Each backing field is read and written only through the protected property named in its
        /// attribute, so a derived class can override that property.
        /// </summary>
        [AccessedThroughProperty("lnkhome")]
        private HyperLink _lnkhome;
        [AccessedThroughProperty("lnkuser")]
        private HyperLink _lnkuser;
        [AccessedThroughProperty("lblNomeSite")]
        private Label _lblNomeSite;
        [AccessedThroughProperty("lblDataHora")]
        private Label _lblDataHora;
        [AccessedThroughProperty("nomePortal")]
        private Label _nomePortal;
        [AccessedThroughProperty("cabecalho")]
        private Panel _cabecalho;
        [AccessedThroughProperty("pnlmenu")]
        private Panel _pnlmenu;
        [AccessedThroughProperty("pnlmenuitem")]
        private Panel _pnlmenuitem;
        [AccessedThroughProperty("btnLogin")]
        private HtmlInputButton _btnLogin;
        [AccessedThroughProperty("btnLogoff")]
        private HtmlInputButton _btnLogoff;
        [AccessedThroughProperty("btnAdmin")]
        private HtmlInputButton _btnAdmin;
        [AccessedThroughProperty("btnEdit")]
        private HtmlInputButton _btnEdit;

        /// <summary>
        /// The property is virtual so a derived control can replace the accessor. The synchronized
        /// setter locks on this instance for each assignment, and every control property below
        /// follows the same pattern.
        /// </summary>
        protected virtual HyperLink lnkhome
        {
            get
            {
                return _lnkhome;
            }
            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                _lnkhome = value;
            }
        }

        protected virtual HyperLink lnkuser
        {
            get
            {
                return _lnkuser;
            }
            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                _lnkuser = value;
            }
        }

        protected virtual Label lblNomeSite
        {
            get
            {
                return _lblNomeSite;
            }
            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                _lblNomeSite = value;
            }
        }

        protected virtual Label lblDataHora
        {
            get
            {
                return _lblDataHora;
            }
            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                _lblDataHora = value;
            }
        }

        protected virtual Label nomePortal
        {
            get
            {
                return _nomePortal;
            }
            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                _nomePortal = value;
            }
        }

        protected virtual Panel cabecalho
        {
            get
            {
                return _cabecalho;
            }
            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                _cabecalho = value;
            }
        }

        protected virtual Panel pnlmenu
        {
            get
            {
                return _pnlmenu;
            }
            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                _pnlmenu = value;
            }
        }

        protected virtual Panel pnlmenuitem
        {
            get
            {
                return _pnlmenuitem;
            }
            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                _pnlmenuitem = value;
            }
        }

        protected virtual HtmlInputButton btnLogin
        {
            get
            {
                return _btnLogin;
            }
            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                _btnLogin = value;
            }
        }

        protected virtual HtmlInputButton btnLogoff
        {
            get
            {
                return _btnLogoff;
            }
            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                _btnLogoff = value;
            }
        }

        protected virtual HtmlInputButton btnAdmin
        {
            get
            {
                return _btnAdmin;
            }
            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                _btnAdmin = value;
            }
        }

        protected virtual HtmlInputButton btnEdit
        {
            get
            {
                return _btnEdit;
            }
            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                _btnEdit = value;
            }
        }

        /// <summary>
        /// Init runs InitializeComponent and Load fills the header, and both happen before Render
        /// rewrites the output.
        /// </summary>
        protected PageBanner(): base()
        {
            Init += new EventHandler(Page_Init);
            Load += new EventHandler(Page_Load);
        }

        private void Page_Init(object sender, EventArgs e)
        {
            // InitializeComponent has an empty body, so Init does nothing beyond this call.
            InitializeComponent();
        }

        [System.Diagnostics.DebuggerStepThrough()]

        private void InitializeComponent()
        {
        }

        #region Eventos da Página

        private void Page_Load(object sender, EventArgs e)
        {
            //Set the value for controls in the Page Header
            //*********************************************

            if(lnkhome != null)
            {
                // Every control is null-checked because a derived markup need not declare it. The
                // home link is the root path with default.ashx appended directly, so a root of
                // "/portal/" gives "/portal/default.ashx".
                lnkhome.NavigateUrl = Settings.AppSettings.Paths.Root + "default.ashx";
            }

            if(lnkuser != null)
            {
                // The user link appears only when a current user exists and that user's full name
                // is not blank after trimming. Otherwise the link is hidden, so a visitor with no
                // user gets no user link.
                if (Settings.CurrentUser != null && Settings.CurrentUser.FullName.Trim() != string.Empty)
                {
                    lnkuser.Text = Settings.CurrentUser.FullName;
                    // The link text is the untrimmed full name, and the link targets
                    // Registration.aspx under the same root.
                    lnkuser.NavigateUrl = Settings.AppSettings.Paths.Root + "Registration.aspx";
                    lnkuser.Visible = true;
                }
                else
                {
                    lnkuser.Visible = false;
                }
                
            }

            if(lblNomeSite != null)
            {    
                // lblNomeSite and nomePortal below both show the same site title.
                lblNomeSite.Text = Settings.AppSettings.SiteTitle;
            }

            if(lblDataHora != null)
            {    
                // The date and the time come from two separate reads of Now, each in the current
                // culture's short format, joined by a single space.
                lblDataHora.Text = DateAndTime.Now.ToShortDateString() + " " + DateAndTime.Now.ToShortTimeString();
            }

            if(nomePortal != null)
            {    
                nomePortal.Text = Settings.AppSettings.SiteTitle;
            }


            // The three panels are only ever made visible here, and none of them is hidden by this
            // code.
            if(cabecalho != null)
                cabecalho.Visible = true;

            if(pnlmenu != null)
                pnlmenu.Visible = true;

            if(pnlmenuitem != null)
                pnlmenuitem.Visible = true;

        }

        #endregion


        protected override void Render(HtmlTextWriter writer)
        {

            // The buffer collects the control's full markup so that it can be changed before
            // anything reaches the client.
            StringWriter tempWriter = new StringWriter();

            // The base render writes into the buffer rather than the response, so nothing is sent
            // until the rewritten string is written below.
            base.Render(new HtmlTextWriter(tempWriter));
            
            string tempString = tempWriter.ToString();
            
            // The whole buffered markup goes through ReplaceEnvironment, and the string it returns
            // replaces the buffer's contents before output.
            tempString = DrataVia.ValdaRex.PortalCore.Render.ReplaceEnvironment(tempString);

            //Write the HTML back to the browser.
            writer.Write(tempString);


        }


    }

}
