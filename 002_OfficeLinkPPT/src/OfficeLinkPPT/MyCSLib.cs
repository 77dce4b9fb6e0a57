/*
 * Gives the program one debug message window, shared by all MyCSLib instances through a static
 * form. OpenWindow creates it on first use and shows it; Visible and WriteLine use that form, so
 * OpenWindow must run before them.
 */
namespace OfficeLinkPPT
{
    class MyCSLib
    {
         private static FrmMessage mFrmMessage;
        public MyDebug Debug = new MyDebug();

        // Debug
        public class MyDebug
        {
            public void OpenWindow()
            {
                if (mFrmMessage == null)
                {
                    mFrmMessage = new FrmMessage();
                }
                mFrmMessage.Show();
            }

            public bool Visible
            {
                get
                {
                    return mFrmMessage.Visible;
                }
                set
                {
                    mFrmMessage.Visible = value;
                }
            }

            public void WriteLine(string str)
            {
                mFrmMessage.WriteLine(str);
            }

        }
    }
}
