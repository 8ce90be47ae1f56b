/*
 * Web Forms page class that attaches its own Load handler in the constructor and exposes the
 * page's form control through an overridable property backed by a private field.
 */
using System;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;

namespace LorroZa
{
    public class EntityManagementService : System.Web.UI.Page
    {
        private HtmlForm _form1;

        public EntityManagementService()
        {
            // Subscribed once per page instance, so Page_Load runs whenever this instance raises
            // Load.
            this.Load += new EventHandler(Page_Load);
        }

        protected virtual HtmlForm form1
        {
            get { return _form1; }
            set { _form1 = value; }
        }

        protected void Page_Load(object sender, EventArgs e)
        {

        }
    }
}
