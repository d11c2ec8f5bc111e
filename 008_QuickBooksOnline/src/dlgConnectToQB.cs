using System;
using System.Windows.Forms;

namespace QuickBooksOnline
{
    /// <summary>
    /// The "Connect" dialog shown before a new sign-in when a stored connection no longer works. The
    /// form itself is the program's (dlgConnectToQuickBooks: Connect = OK, Cancel = Cancel); the
    /// program hands it over by setting CreateForm. With no form handed over, the sign-in goes ahead
    /// as if Connect had been pressed.
    /// </summary>
    public class dlgConnectToQB
    {
        /// <summary>Makes the program's Connect form; the program sets it before it opens an online provider.</summary>
        public static Func<Form> CreateForm;

        public DialogResult ShowDialog()
        {
            if (CreateForm == null)
                return DialogResult.OK;
            using (Form form = CreateForm())
                return form.ShowDialog();
        }
    }
}
